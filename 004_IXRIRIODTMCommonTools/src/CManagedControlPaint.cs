using System;
using System.Drawing;
using IXRIRIO.CommonTools2;

namespace IXRIRIO.DTMCommonTools
{
    /// <summary>
    /// 3D borders and lines like ControlPaint's, drawn with GDI+ at any border width, so they scale
    /// with the resolution of the target (screen or printer).
    /// </summary>
    public class CManagedControlPaint
    {
        /// <summary>
        /// Border width in pixels for the target: 1 at 96 dpi, growing with the resolution.
        /// </summary>
        public static int getBorderWith(Graphics a_graphics)
        {
            return Math.Max(1, (int)Math.Round(a_graphics.DpiX / 96.0f));
        }

        public static void DrawBorder3DRaised(Graphics a_graphics, int a_nX, int a_nY, int a_nWidth, int a_nHeight, int a_nBorder)
        {
            drawFrame(a_graphics, a_nX, a_nY, a_nWidth, a_nHeight, a_nBorder, SystemColors.ControlLightLight, SystemColors.ControlDark);
        }

        public static void DrawBorder3DSunken(Graphics a_graphics, int a_nX, int a_nY, int a_nWidth, int a_nHeight, int a_nBorder)
        {
            drawFrame(a_graphics, a_nX, a_nY, a_nWidth, a_nHeight, a_nBorder, SystemColors.ControlDark, SystemColors.ControlLightLight);
        }

        /// <summary>
        /// An outer sunken and an inner raised frame, each half the border wide (at least 1 pixel).
        /// </summary>
        public static void DrawBorder3DEtched(Graphics a_graphics, int a_nX, int a_nY, int a_nWidth, int a_nHeight, int a_nBorder)
        {
            int nHalf = Math.Max(1, a_nBorder / 2);
            drawFrame(a_graphics, a_nX, a_nY, a_nWidth, a_nHeight, nHalf, SystemColors.ControlDark, SystemColors.ControlLightLight);
            drawFrame(a_graphics, a_nX + nHalf, a_nY + nHalf, a_nWidth - 2 * nHalf, a_nHeight - 2 * nHalf, nHalf, SystemColors.ControlLightLight, SystemColors.ControlDark);
        }

        /// <summary>
        /// An etched line starting at x/y: a dark half and a light half of the border width side by side.
        /// </summary>
        public static void Draw3DLineEtched(Graphics a_graphics, int a_nX, int a_nY, int a_nLength, int a_nBorder, TLineDirection a_direction)
        {
            int nHalf = Math.Max(1, a_nBorder / 2);
            using (Brush dark = new SolidBrush(SystemColors.ControlDark), light = new SolidBrush(SystemColors.ControlLightLight))
            {
                if (a_direction == TLineDirection.Vertikal)
                {
                    a_graphics.FillRectangle(dark, a_nX, a_nY, nHalf, a_nLength);
                    a_graphics.FillRectangle(light, a_nX + nHalf, a_nY, nHalf, a_nLength);
                }
                else
                {
                    a_graphics.FillRectangle(dark, a_nX, a_nY, a_nLength, nHalf);
                    a_graphics.FillRectangle(light, a_nX, a_nY + nHalf, a_nLength, nHalf);
                }
            }
        }

        /// <summary>
        /// A frame a_nBorder wide inside the rectangle: top and left in one colour, bottom and right
        /// in the other, mitred at the corners.
        /// </summary>
        private static void drawFrame(Graphics a_graphics, int x, int y, int w, int h, int b, Color a_topLeft, Color a_bottomRight)
        {
            if (w <= 0 || h <= 0 || b <= 0)
                return;
            using (Brush tl = new SolidBrush(a_topLeft), br = new SolidBrush(a_bottomRight))
            {
                a_graphics.FillPolygon(tl, new Point[] { new Point(x, y), new Point(x + w, y), new Point(x + w - b, y + b),
                    new Point(x + b, y + b), new Point(x + b, y + h - b), new Point(x, y + h) });
                a_graphics.FillPolygon(br, new Point[] { new Point(x + w, y + h), new Point(x, y + h), new Point(x + b, y + h - b),
                    new Point(x + w - b, y + h - b), new Point(x + w - b, y + b), new Point(x + w, y) });
            }
        }
    }
}
