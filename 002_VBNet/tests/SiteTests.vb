Imports System.Diagnostics
Imports System.IO.Compression

<Collection("VBNet site")>
Public Class SiteTests
    Implements IDisposable

    Private ReadOnly site As SiteHost

    ''' <summary>
    ''' Calling Dispose here clears any Free, User and User.zip left behind by an earlier run that
    ''' stopped. xUnit makes a new instance per test and disposes it afterwards, so each test also
    ''' ends clean.
    ''' </summary>
    Public Sub New(ByVal site As SiteHost)
        Me.site = site
        Dispose()
    End Sub

    Private Shared Function Named(ByVal name As String) As String
        Return Path.Combine(SiteHost.Site, name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each folder In {"Free", "User"}
            If Directory.Exists(Named(folder)) Then Directory.Delete(Named(folder), True)
        Next
        ' File.Delete does nothing when the file is missing.
        File.Delete(Named("User.zip"))
    End Sub

    <Fact>
    Public Sub IndexAnswersItsPage()
        Assert.Contains("<p>Index</p>", site.GetText("/Index.aspx"))
    End Sub

    <Fact>
    Public Sub ZipPacksWhatItsCodeListsAndUnZipRestoresIt()
        Directory.CreateDirectory(Named("Free/sub"))
        For Each f In {"Free/a.dll", "Free/b.txt", "Free/sub/c.dll"}
            File.WriteAllText(Named(f), f)
        Next

        Dim page = site.GetText("/Zip.aspx")

        Assert.StartsWith("压缩文件成功!点击<a href='User.zip'>", page)
        Assert.Contains("<br>软件名称：", page)
        ' Only the .dll files under Free, including Free/sub, are expected, so b.txt must be left
        ' out; everything in bin goes in too. Both lists are sorted, so entry order does not
        ' matter.
        Dim expected = {"Index.aspx", "Zip.aspx.vb", "UnZip.aspx.vb", "Free/a.dll", "Free/sub/c.dll"}.Concat(
            Directory.GetFiles(Named("bin")).Select(Function(f) "bin/" & Path.GetFileName(f))).OrderBy(Function(n) n).ToList()
        Using zip = ZipFile.OpenRead(Named("User.zip"))
            Assert.Equal(expected, zip.Entries.Select(Function(e) e.FullName).OrderBy(Function(n) n))
        End Using

        Assert.StartsWith("文件解压缩成功!", site.GetText("/UnZip.aspx"))
        For Each name In expected
            ' The unzipped copy under User must match each original byte for byte.
            Assert.Equal(File.ReadAllBytes(Named(name)), File.ReadAllBytes(Named("User/" & name)))
        Next
    End Sub

    <Fact>
    Public Sub UnZipWithoutTheArchiveAnswersTheFailureAndItsReason()
        ' The constructor removed User.zip, so the archive is sure to be absent.
        Dim page = site.GetText("/UnZip.aspx")

        Assert.StartsWith("文件解压缩失败!<br>错误信息:", page)
        Assert.Contains("User.zip", page)
    End Sub
End Class

Public Class SieveTests
    <Fact>
    Public Sub CountsThePrimesUpTo50000()
        Dim sieve = Process.Start(New ProcessStartInfo("mono", Path.Combine(SiteHost.Root, "002_VBNet", "Sieve", "bin", "Sieve.exe")) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        Assert.Equal(" 50000 iterations", sieve.StandardOutput.ReadLine())
        ' 5133 is the count of primes up to 50000; " ?" allows one or two spaces before the time.
        Assert.Matches("^ 5133 primes in  ?\d+ ms\.$", sieve.StandardOutput.ReadLine())
        ' Closing standard input gives any read of the console end of input. WaitForExit then
        ' fails the test if Sieve is still running after 10 seconds.
        sieve.StandardInput.Close()
        Assert.True(sieve.WaitForExit(10000))
    End Sub
End Class
