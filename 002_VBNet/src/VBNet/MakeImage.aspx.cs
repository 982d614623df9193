/*
 * Builds a 400 by 300 picture with the ibqsImage COM component and writes it to the response as a
 * GIF on each request. Page_Load creates the component through its ProgID, then sets the size, the
 * background, a loaded image and a gradient. It then queues rectangles, ellipses, lines and text,
 * applies colour adjustments, and saves last. The finally block closes the component whether or
 * not a call throws.
 */
using System;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using ibqsImage;

namespace VBNet 
{
	/// <summary>
	///		MakeImage 的摘要说明。
	/// </summary>
	public class MakeImage : System.Web.UI.Page
	{
		public MakeImage()
		{
			// Attaching handlers here makes Page_Load run on each request, and Page_Load is where
			// the image is produced.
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
		private void Page_Load(object sender, System.EventArgs e)
		{
			// CreateObject looks up the COM class by ProgID, so the component must be registered
			// on the server. Creation sits outside the try, so Close runs only once an object
			// exists.
			ibqsImageObject ibqs;
			//创建对象
			ibqs = (ibqsImageObject)Microsoft.VisualBasic.Interaction.CreateObject("ibqsImage.ibqsImageObject");
			try
			{
				// Width and Height are set first, before any drawing call, and every coordinate
				// below falls within this 400 by 300 area.
				ibqs.Width = 400;
				ibqs.Height = 300;
				ibqs.SetBgStyle("94B7EB", 5, "1A62B9");
				// The background image is read from a fixed path on the server's disk.
				ibqs.SetLoadImage("C:\\bg.jpg", 2);
				ibqs.SetGradientStyle(2, "BAC4E7", "5166BD");
				ibqs.SetDrawRectangle(20, 20, 300, 50, "94B7EB", 1, "000066");
				ibqs.SetDrawRectangle(20, 200, 300, 230, "94B7EB", 1, "000066");
				ibqs.SetDrawEllipse(20, 50, 40, 200, "94B7EB", 1, "000066");
				ibqs.SetDrawEllipse(280, 50, 300, 200, "94B7EB", 1, "000066");
				ibqs.SetDrawLine(160, 50, 160, 200, 1, "000066");
				ibqs.SetDrawLine(40, 125, 280, 125, 1, "000066");
				ibqs.SetDrawEllipse(40, 125, 160, 50, "94B7EB", 1, "000066");
				ibqs.SetDrawEllipse(160, 50, 280, 125, "94B7EB", 1, "000066");
				ibqs.SetDrawEllipse(40, 125, 160, 200, "94B7EB", 1, "000066");
				ibqs.SetDrawEllipse(160, 125, 280, 200, "94B7EB", 1, "000066");
				ibqs.SetDrawText(40, 26, "ibqsImage 图像处理组件 v2.4", 12, "宋体", 1, "CC0000", "", 0);
				ibqs.SetDrawText(40, 207, "作者:示例作者       网站:www.sample.example", 10, "宋体", 0, "CC0000", "", 0);
				ibqs.SetDrawText(70, 80, "性能稳定", 12, "宋体", 0, "CC0000", "", 0);
				ibqs.SetDrawText(190, 80, "安全可靠", 12, "宋体", 0, "CC0000", "", 0);
				ibqs.SetDrawText(70, 155, "高速高效", 12, "宋体", 0, "CC0000", "", 0);
				ibqs.SetDrawText(190, 155, "方便快捷", 12, "宋体", 0, "CC0000", "", 0);
				ibqs.SetDrawText(380, 20, "ibqsImage图像处理组件", 12, "宋体", 1, "000080", "", 270);
				ibqs.SetDrawText(340, 220, "ibqsImage图像处理组件", 12, "宋体", 1, "000080", "", 90);
				ibqs.SetDrawText(20, 280, "ibqsImage", 12, "宋体", 1, "000080", "", 30);
				ibqs.SetDrawText(60, 280, "ibqsImage", 12, "宋体", 1, "000080", "", 30);
				ibqs.SetDrawText(100, 280, "ibqsImage", 12, "宋体", 1, "000080", "", 30);
				ibqs.SetDrawText(140, 280, "ibqsImage", 12, "宋体", 1, "000080", "", 30);
				ibqs.SetDrawText(180, 280, "ibqsImage", 12, "宋体", 1, "000080", "", 30);
				ibqs.SetDrawText(220, 280, "ibqsImage", 12, "宋体", 1, "000080", "", 30);
				ibqs.SetDrawText(260, 280, "ibqsImage", 12, "宋体", 1, "000080", "", 30);
				ibqs.SetDrawText(300, 280, "ibqsImage", 12, "宋体", 1, "000080", "", 30);
				ibqs.SetHue(0);
				ibqs.SetSaturation(0);
				ibqs.SetContrast(0);
				ibqs.SetBrightness(0);
				//输出GIF图片
				ibqs.SaveGifToPage();
			}
			finally
			{
				//释放对象
				ibqs.Close();
			}
			ibqs = null;
		}
	}
}
