/*
 * Application class for the site, whose handlers ASP.NET calls by name. The constructor only runs
 * an empty InitializeComponent, and each handler body is empty, so no application or session state
 * is set up here.
 */
using System;
using System.Web;
using System.Web.SessionState;

namespace VBNet
{
	/// <summary>
	/// Global 的摘要说明。
	/// </summary>
	public class Global : System.Web.HttpApplication
	{
		public Global()
		{
			InitializeComponent();
		}	
		
		public void Application_Start(Object sender, EventArgs e)
		{

		}
	
		public void Session_Start(Object sender, EventArgs e)
		{

		}

		public void Application_BeginRequest(Object sender, EventArgs e)
		{

		}

		public void Application_AuthenticateRequest(Object sender, EventArgs e)
		{

		}

		public void Application_Error(Object sender, EventArgs e)
		{

		}

		public void Session_End(Object sender, EventArgs e)
		{

		}

		public void Application_End(Object sender, EventArgs e)
		{

		}		
		#region Web 窗体设计器生成的代码
		private void InitializeComponent()
		{    
		}
		#endregion
	}
}
