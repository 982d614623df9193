/*
 * On each page load, creates the zip component by late binding and makes the page's physical
 * folder its root. It builds a list of three named files plus recursive matches from the bin and
 * Free folders, then packs them into User.zip, the archive the UnZip page extracts. The list is
 * cleared first so that only these entries are added before ZipTo is called.
 */
using System;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using ibqsZip;

namespace CSharp
{
	public class Zip : System.Web.UI.Page
	{
		private void Page_Load(object sender, System.EventArgs e)
		{
			ibqsZipObject ibqszip = (ibqsZipObject)Microsoft.VisualBasic.Interaction.CreateObject("ibqsZip.ibqsZipObject");//创建一个实例
			
			string sRoot = Server.MapPath(".")+"\\";

			ibqszip.RootDir = sRoot;//设置压缩根目录
			ibqszip.IsKeepPaths = true;//压缩时保存路径

			ibqszip.ClearFilesList();//开始添加之前，先清空压缩列表
			ibqszip.AddFile(sRoot + "Index.aspx");//添加index.aspx到压缩文件里
			ibqszip.AddFile(sRoot + "Zip.aspx.cs");//添加Zip.aspx.cs到压缩文件里
			ibqszip.AddFile(sRoot + "UnZip.aspx.cs");//添加UnZip.aspx.cs到压缩文件里
			ibqszip.AddDir(sRoot + "bin","*.*",true);//添加BIN目录下所有文件(包含子目录)
			ibqszip.AddDir(sRoot + "Free","*.dll",true);//添加Free目录下所有dll文件(包含子目录)


			string sPackFile = sRoot + "User.zip";//你要打包压缩的文件
			ibqszip.Password = "";
			// The archive is written into the page's own folder, so the relative link in the
			// success message points at it.
			if((bool)ibqszip.get_ZipTo(sPackFile))
				Response.Write("压缩文件成功!点击<a href='User.zip'>这里</a>打开压缩文件.") ;
			else
				Response.Write("压缩文件失败!<br>错误信息:" + ibqszip.Message);
			

			Response.Write("<br>");
			Response.Write("<br>");
			Response.Write("<br>软件名称：" + ibqszip.Software);
			Response.Write("<br>软件作者：" + ibqszip.Author);
			Response.Write("<br>软件版本：" + ibqszip.Version);
			Response.Write("<br>公司网站：" + ibqszip.Website);
			
			ibqszip.Close();
			ibqszip = null;
		}

		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}
		
		private void InitializeComponent()
		{    
			this.Load += new System.EventHandler(this.Page_Load);
		}
	}
}
