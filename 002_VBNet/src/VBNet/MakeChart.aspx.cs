/*
 * Builds a bar chart image through the HSky XChart component and sends it as the page's JPEG
 * response. On Load the page creates the component by name and clears it. It then sets title,
 * footer, size, axis, grid, font, legend, frame and mark styles, adds one series and five labelled
 * values, and writes the JPEG bytes. Close is called in a finally block so the component is
 * released even when a setter or the write throws. Colors are passed as six hex digit strings
 * without a leading '#'.
 */
using System;
using HSky;

namespace VBNet
{
    /// <summary>
    /// MakeChart 的摘要说明。
    /// </summary>
    public class MakeChart : System.Web.UI.Page
    {
        #region Web 窗体设计器生成的代码
        public MakeChart()
        {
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
            // Declared outside the try so the finally block can reach it. Creation happens before
            // the try, so a failed CreateObject never reaches Close.
            XChart os_XImage;
            // Created through CreateObject, so the component must be found (here in bin) under
            // this name or the page fails here.
            os_XImage = (XChart)Microsoft.VisualBasic.Interaction.CreateObject("HSky.XChart");
            try
            {
            //清空
            os_XImage.Clear();

            //标题、页脚
            os_XImage.Title = "HSkyXChart演示统计图 V2.8";
            os_XImage.Foot = "作者：张三";
            os_XImage.TitleAlign = 2;       //标题：居中
            os_XImage.FootAlign = 2;        //页脚：居中

            //统计图大小
            os_XImage.Width = 500;
            os_XImage.Height = 300;

            //2D样式
            os_XImage.ViewAxis = true;      //显示横轴、纵轴
            // The horizontal axis text is a single space rather than an empty string.
            os_XImage.HText = " ";          //横轴文字与纵轴文字
            os_XImage.VText = "销售量";
            os_XImage.BgColor = "FF9933";   //背景色
            os_XImage.SetGradientColor(1, "E28E32", "EBDA7C");      //统计图背景色 0、1
            os_XImage.View3D = false;       //2D样式

            //3D样式
            os_XImage.Percent3D = 30;       //3D效果
            os_XImage.SetHWallColor("FFCC66");      //横轴墙壁颜色
            os_XImage.SetVWallColor("FFCC66");      //纵轴墙壁颜色

            //坐标轴样式
            os_XImage.SetHAxisStyle(1, "2449A2");   //横轴样式
            os_XImage.SetVAxisStyle(1, "2449A2");   //纵轴样式
            os_XImage.SetHGridStyle(1, "717171");   //横轴网格样式
            os_XImage.SetVGridStyle(1, "717171");   //纵轴网格样式

            //分页刻度
            os_XImage.SetHLabelStyle(1, true);      //横轴分页刻度
            os_XImage.SetVLabelStyle(3, true);      //纵轴分页刻度

            //文字字体
            os_XImage.SetTitleFont(16, "宋体", 1, "FFFFCC");        //标题字体
            os_XImage.SetFootFont(10, "宋体", 0, "000066");         //页脚字体
            os_XImage.SetHLabelFont(9, "宋体", 0, "000066");        //横轴刻度字体
            os_XImage.SetVLabelFont(9, "宋体", 0, "000066");        //纵轴刻度字体
            os_XImage.SetHTextFont(9, "宋体", 0, "000066");         //横轴文字字体
            os_XImage.SetVTextFont(9, "宋体", 0, "000066");         //纵轴文字字体

            //图例
            os_XImage.ViewLegend = true;            //显示图例
            os_XImage.LegendAlign = 3;              //显示图例的位置
            os_XImage.LegendStyle = 1;              //显示系列名称
            os_XImage.SetLegendFont(9, "宋体", 0, "000066");        //图例字体
            os_XImage.SetLegendColor("FFFFCC");                     //图例颜色
            os_XImage.SetLegendShadow(2, "0066FF");         //图例阴影

            //背影框样式
            os_XImage.SetFrameStyle(0, "2449A2");

            //系列属性
            os_XImage.SetSeriesColorEach(false);                    //不同系列色
            os_XImage.SetValueColorEach(false);                     //不同点色
            // The series is added before any AddValue call. The five values that follow (200, 120,
            // 250, 180, 300) are added in this order, each with its own label and color.
            os_XImage.AddSeries(1, "2001年产品销售量", "000066");   //系列数与系列名

            //标注属性
            os_XImage.ViewMarks = false;                    //显示标注
            os_XImage.ViewClipped = false;                  //标注改变大小
            os_XImage.MarksLength = 20;                     //数值标签长度设置
            os_XImage.SetBorderStyle(1, 1, "E7BC10");       //每个数值块的边界
            os_XImage.SetMarksBorderStyle(1, "E7BC10");     //数值块带箭头的框边界
            os_XImage.SetBarStyle(5, 1, "2C672D");          //每个数值块样式
            os_XImage.SetMarksFont(10, "宋体", 0, "000066", "F8E69E");      //标注字体
            os_XImage.SetMarksStyle(6, false);      //数值块显示在统计图中或是显示在图外边

            //添加数值
            os_XImage.AddValue(200, "打印机", "8000FF");
            os_XImage.AddValue(120, "扫描仪", "511B65");
            os_XImage.AddValue(250, "刻录机", "06507B");
            os_XImage.AddValue(180, "传真机", "FF3333");
            os_XImage.AddValue(300, "摄影头", "4D891F");

            // Set before the bytes are written so the client reads the body as a JPEG image
            // instead of HTML.
            Response.ContentType = "image/jpeg";

            // The returned object is cast to byte[]. If it holds anything else the cast throws,
            // and the finally block still closes the component before the error propagates.
            Response.BinaryWrite((byte[])os_XImage.get_JpgImage(100));
            }
            finally
            {
                //关闭
                os_XImage.Close();
            }
            // Runs only when the try block finished without an exception, and it just drops the
            // local reference.
            os_XImage = null;
        }
    }
}
