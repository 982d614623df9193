/*
 * Page code-behind with no output of its own. The constructor attaches Page_Load and Page_Init to
 * the page events, and Page_Init calls an empty InitializeComponent.
 */
using System;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace VBNet 
{
	/// <summary>
	///		Index 的摘要说明。
	/// </summary>
	public class Index : System.Web.UI.Page
	{
		public Index()
		{
			// Handlers are attached in the constructor so they are in place before ASP.NET raises
			// Init and Load.
			this.Load += new System.EventHandler(this.Page_Load);
			this.Init += new System.EventHandler(this.Page_Init);
		}
		private void Page_Init(object sender, System.EventArgs e)
		{
			// 在此处放置用户代码以初始化页面
			InitializeComponent();
		}
		#region Web 窗体设计器生成的代码
		private void InitializeComponent()
		{
		}
		#endregion
		//使用组件前必须在菜单“项目->添加引用”中由COM选项卡添加ibqsImage组件
		private void Page_Load(object sender, System.EventArgs e)
		{
		}
	}
}
