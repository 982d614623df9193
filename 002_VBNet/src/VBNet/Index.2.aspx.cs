/*
 * Defines a page with no behavior of its own: Init runs the empty InitializeComponent and Load
 * does nothing.
 */
using System;

namespace VBNet
{
    /// <summary>
    /// Index 的摘要说明。
    /// </summary>
    public class Index : System.Web.UI.Page
    {
        #region Web 窗体设计器生成的代码

        public Index()
        {
            // Handlers are attached in the constructor so they are in place before the page raises
            // Init and then Load.
            Page.Load += new System.EventHandler(Page_Load);
            Page.Init += new System.EventHandler(Page_Init);
        }

        private void InitializeComponent()
        {
        }

        private void Page_Init(object sender, System.EventArgs e)
        {
            //
            // CODEGEN: 该调用是 ASP.NET Web 窗体设计器所必需的。
            //
            InitializeComponent();
        }

        #endregion

        private void Page_Load(object sender, System.EventArgs e)
        {
        }
    }
}
