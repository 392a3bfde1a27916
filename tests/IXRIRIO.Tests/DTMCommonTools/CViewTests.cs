using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using IXRIRIO.DTMCommonTools;
using MIDETRA.DTM.PrivateFunctions;
using Xunit;

namespace IXRIRIO.Tests.DTMCommonTools
{
    public class CViewTests
    {
        /// <summary>Paints the view into a bitmap as the host's window would and counts pixels of one colour.</summary>
        private static int paint(IExternGUIControl a_ctl, Color a_color, string a_strSaveAs = null)
        {
            using (Bitmap bmp = new Bitmap(a_ctl.ExternControl.Width, a_ctl.ExternControl.Height))
            {
                a_ctl.ExternControl.DrawToBitmap(bmp, new Rectangle(Point.Empty, bmp.Size));
                if (a_strSaveAs != null)
                    bmp.Save(a_strSaveAs, ImageFormat.Png);
                int n = 0;
                for (int x = 0; x < bmp.Width; x++)
                    for (int y = 0; y < bmp.Height; y++)
                        if (bmp.GetPixel(x, y).ToArgb() == a_color.ToArgb())
                            n++;
                return n;
            }
        }

        [Fact]
        public void DrawGraphXYDrawsCurveOnBackground()
        {
            // view flags, name, presentation flags, curve name, X and Y axis texts, formats, ranges, 3 points
            CArg[] args = CArg.of("showBackground", "Travel", "ShowAxis|ShowGridX|ShowGridY|ShowPoints", "curve", "x", "mm", "",
                "y", "%", "%.1f", "", 0, 100, 0, 50, 3, 0, 0, 50, 40, 100, 10);
            IExternGUIControl ctl = CView.DrawGraph_XY(args, new CEnv());
            Assert.True(paint(ctl, Color.White) > 10000);
            Assert.True(paint(ctl, Color.Black) > 300);
        }

        [Fact]
        public void ViewImageScalesResourceImage()
        {
            string strFile = "dtmct_test.png";
            string strPath = CCommon.getResourcePath("TestModule") + strFile;
            using (Bitmap img = new Bitmap(4, 2))
            {
                using (Graphics g = Graphics.FromImage(img))
                    g.Clear(Color.Blue);
                img.Save(strPath, ImageFormat.Png);
            }
            IExternGUIControl ctl = CView.ViewImage(CArg.of(strFile), new CEnv());
            // 600x300 view, 2:1 image: the view is filled blue (the edges blend where the scaler smooths)
            Assert.True(paint(ctl, Color.Blue) > 600 * 300 / 3);
            File.Delete(strPath);
        }

        [Fact]
        public void DrawBarGraphDrawsBarPerGraph()
        {
            // count, then per bar: name, short name, unit, format, allowed min/max, colours, base, bar min/max, markers, value
            CArg[] args = CArg.of(2,
                "Supply pressure", "ps", "bar", "", 0, 6, "Lime", "Green", 0, 0, 8, 1, 5, 7,
                "Travel", "x", "%", "%.0f", 0, 100, "Lime", "Green", 0, 0, 100, 0, "n/a");
            IExternGUIControl ctl = CView.DrawBarGraph(args, new CEnv());
            Assert.True(paint(ctl, Color.Lime) > 1000);
        }
    }
}
