/*
 * Integration tests run the site folder under the project's host.sh and check what the Zip and
 * UnZip pages answer and leave on disk. SiteHost is a class fixture shared by the ZipPagesTests
 * tests: its constructor starts the server and tries Index.aspx until it answers, and its Dispose
 * stops the process. Each test begins and ends by deleting Free, User and User.zip.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Threading;
using Xunit;

namespace CSharp.Tests
{
    /// <summary>Serves 001_CSharp/src with the project's host.sh while the tests run.</summary>
    public class SiteHost : IDisposable
    {
        /// <summary>
        /// Three levels up from the test binaries' folder.
        /// </summary>
        public static readonly string Root = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../.."));
        public static readonly string Site = Path.Combine(Root, "001_CSharp/src");
        const int Port = 8091;
        readonly Process host;

        public SiteHost()
        {
            host = Process.Start(new ProcessStartInfo("bash", $"\"{Root}/host.sh\" \"{Site}\" {Port}") { UseShellExecute = false });
            for (var i = 0; i < 60; i++)
            {
                // Up to 60 tries, 500 ms apart; only a WebException counts as the server not being
                // up yet.
                try { Get("/Index.aspx"); return; } catch (WebException) { Thread.Sleep(500); }
            }
        }

        public string Get(string path) => new WebClient { Encoding = System.Text.Encoding.UTF8 }.DownloadString($"http://127.0.0.1:{Port}{path}");

        public void Dispose()
        {
            // kill sends its default termination signal to the bash process, and the wait below
            // returns once it has ended.
            Process.Start("kill", host.Id.ToString()).WaitForExit();
            host.WaitForExit();
        }
    }

    public class ZipPagesTests : IClassFixture<SiteHost>, IDisposable
    {
        readonly SiteHost site;
        string Path(string name) => System.IO.Path.Combine(SiteHost.Site, name);

        public ZipPagesTests(SiteHost site)
        {
            this.site = site;
            // xUnit builds a new instance per test and disposes it afterwards, so this clears
            // leftovers before the test as well as after it.
            Dispose();
        }

        public void Dispose()
        {
            foreach (var dir in new[] { "Free", "User" })
                if (Directory.Exists(Path(dir))) Directory.Delete(Path(dir), true);
            File.Delete(Path("User.zip"));
        }

        [Fact]
        public void ZipPacksWhatItsCodeListsAndUnZipRestoresIt()
        {
            Directory.CreateDirectory(Path("Free/sub"));
            foreach (var f in new[] { "Free/a.dll", "Free/b.txt", "Free/sub/c.dll" }) File.WriteAllText(Path(f), f);

            var page = site.Get("/Zip.aspx");

            Assert.StartsWith("压缩文件成功!点击<a href='User.zip'>", page);
            Assert.Contains("<br>软件名称：", page);
            // Only the .dll files under Free, including its subfolder, are expected, so b.txt must
            // be left out; every file in bin is expected too.
            var expected = new[] { "Index.aspx", "Zip.aspx.cs", "UnZip.aspx.cs", "Free/a.dll", "Free/sub/c.dll" }
                .Concat(Directory.GetFiles(Path("bin")).Select(f => "bin/" + System.IO.Path.GetFileName(f))).OrderBy(n => n);
            using (var zip = ZipFile.OpenRead(Path("User.zip")))
                Assert.Equal(expected, zip.Entries.Select(e => e.FullName).OrderBy(n => n));

            Assert.StartsWith("文件解压缩成功!", site.Get("/UnZip.aspx"));
            // Byte equality shows each entry came back under User at the same relative path.
            foreach (var name in expected)
                Assert.Equal(File.ReadAllBytes(Path(name)), File.ReadAllBytes(Path("User/" + name)));
        }

        [Fact]
        public void UnZipWithoutTheArchiveAnswersTheFailureAndItsReason()
        {
            // User.zip is absent here because the constructor removed it.
            var page = site.Get("/UnZip.aspx");

            Assert.StartsWith("解压缩文件失败!<br>错误信息:", page);
            Assert.Contains("User.zip", page);
        }
    }
}
