/*
 * On each page load, creates the zip component by late binding and extracts User.zip from the
 * page's physical folder into its User subfolder, keeping stored paths. It then writes a success
 * or error message, prints the component's descriptive properties and closes it.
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
	public class UnZip : System.Web.UI.Page 
	{
		private void Page_Load(object sender, System.EventArgs e)
		{
			ibqsZipObject ibqszip = (ibqsZipObject)Microsoft.VisualBasic.Interaction.CreateObject("ibqsZip.ibqsZipObject");//创建一个实例
			
			// MapPath of "." is the page's physical folder; the trailing backslash lets file names
			// be appended directly.
			string sRoot = Server.MapPath(".") +"\\";
			
			ibqszip.IsKeepPaths = true;//解压缩保存路径

			string sFile = sRoot + "User.zip";//你要解压缩的文件
			string sStorePath = sRoot + "User\\";//你要解压缩文件放的文件夹

			ibqszip.Password = "";
			if((bool)ibqszip.get_UnZipTo(sFile,sStorePath))//解压缩
				Response.Write("文件解压缩成功!") ;
			else
				Response.Write("解压缩文件失败!<br>错误信息:" + ibqszip.Message);
			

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
