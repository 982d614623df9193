/*
 * Defines the web application class. Its constructor runs InitializeComponent, and the start,
 * request, authentication, error and end handlers for the application and session all have empty
 * bodies, so these events do no custom work.
 */
using System;

namespace VBNet
{
    /// <summary>
    /// Global 的摘要说明。
    /// </summary>
    public partial class Global : System.Web.HttpApplication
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
    }
}
