/*
 * Draws one curve of a CGraphPresentation into a rectangle with GDI+. draw can rescale Y from the
 * active points, then reserves margins from the font height and the measured label widths. It
 * draws the title, curve name, ticks, grid lines and axis names, and then the polyline clipped to
 * the plot area, where an inactive point breaks the line. Values map linearly onto pixels from
 * each axis's min and width, with Y inverted.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace IXRIRIO.DTMCommonTools
{
    /// <summary>
    /// Draws one CGraphPresentation into a rectangle: title, axes with ticks, labels and grid as the
    /// presentation's flags ask, and the curve through its active points (an inactive point breaks
    /// the line).
    /// </summary>
    public class CGraphView
    {
        private CGraphPresentation m_Presentation;
        private TGraphViewFlags m_Flags = TGraphViewFlags.None;
        private string m_strName = "";

        public CGraphView(CGraphPresentation a_Presentation)
        {
            m_Presentation = a_Presentation;
        }

        public TGraphViewFlags flags
        {
            get { return m_Flags; }
            set { m_Flags = value; }
        }

        public string name
        {
            get { return m_strName; }
            set { m_strName = value; }
        }

        public void draw(Graphics a_graphics, Rectangle a_rect)
        {
            CGraphPresentation p = m_Presentation;
            CAxe X = p.XAxe;
            CAxe Y = p.YAxe;
            p.processOffsets();

            // The Y axis takes the min and max of the active points, converted first when the data
            // are relative. Example: 2, 5, 3 give 2..5. Empty or flat data (fMax not above fMin)
            // leave the axis unchanged.
            if (p.autoScaleY)
            {
                double fMin = Double.MaxValue, fMax = Double.MinValue;
                foreach (CGraphPoint pt in p.graphData)
                {
                    if (!pt.bActive)
                        continue;
                    double fY = p.dataIsRelativ ? Y.convertRelativData(pt.Y) : pt.Y;
                    fMin = Math.Min(fMin, fY);
                    fMax = Math.Max(fMax, fY);
                }
                if (fMax > fMin)
                {
                    Y.setRealMin(fMin);
                    Y.setRealMax(fMax);
                }
            }

            // The border width also scales the curve pen and the point markers, so printed output
            // keeps its proportions.
            int nBorder = CManagedControlPaint.getBorderWith(a_graphics);
            Font font = new Font("Arial", 8.0f, FontStyle.Regular);
            Brush textBrush = new SolidBrush(SystemColors.ControlText);
            if ((m_Flags & TGraphViewFlags.showBackground) != 0)
            {
                a_graphics.FillRectangle(Brushes.White, a_rect);
                CManagedControlPaint.DrawBorder3DSunken(a_graphics, a_rect.X, a_rect.Y, a_rect.Width, a_rect.Height, nBorder);
            }

            // Room for the title and the Y axis name above, the X labels and name below and the
            // widest Y label on the left.
            int nLine = font.Height;
            int nLabelWidth = 0;
            for (int i = 0; i < Y.scales.Length; i++)
                nLabelWidth = Math.Max(nLabelWidth, (int)a_graphics.MeasureString(Y.formatScaleIndex(i), font).Width);
            // The top margin holds two text lines (the title, then the curve and Y names). The
            // bottom holds the tick labels and X name, and the right margin holds half of the
            // centred last X label. Example: nLine 14, widest Y label 30, last X label 20 in a
            // 300×200 rectangle at 0,0 gives a plot of 38, 34, 246, 132.
            Rectangle plot = new Rectangle(a_rect.X + nLabelWidth + 8, a_rect.Y + 2 * nLine + 6,
                a_rect.Width - nLabelWidth - 8 - (int)a_graphics.MeasureString(X.formatScaleIndex(X.scales.Length - 1), font).Width / 2 - 6,
                a_rect.Height - 4 * nLine - 12);
            // A rectangle too small for the margins draws nothing beyond the optional background.
            if (plot.Width <= 0 || plot.Height <= 0)
                return;

            StringFormat center = new StringFormat();
            center.Alignment = StringAlignment.Center;
            a_graphics.DrawString(m_strName, font, textBrush, new RectangleF(a_rect.X, a_rect.Y + 3, a_rect.Width, nLine), center);
            using (Brush curveBrush = new SolidBrush(p.color))
            {
                StringFormat right = new StringFormat();
                right.Alignment = StringAlignment.Far;
                a_graphics.DrawString(p.name, font, curveBrush, new RectangleF(plot.X, a_rect.Y + 3 + nLine, plot.Width, nLine), right);
            }

            using (Pen gridPen = new Pen(Color.LightGray))
            {
                gridPen.DashStyle = DashStyle.Dot;
                for (int i = 0; i < X.scales.Length; i++)
                {
                    int nX = mapX(X, plot, X.scales[i]);
                    if (p.showGridX)
                        a_graphics.DrawLine(gridPen, nX, plot.Top, nX, plot.Bottom);
                    if (p.showAxis)
                    {
                        a_graphics.DrawLine(Pens.Black, nX, plot.Bottom, nX, plot.Bottom + 3);
                        // Tick labels are centred on the tick in an 80-pixel-wide box.
                        a_graphics.DrawString(X.formatScaleIndex(i), font, textBrush, new RectangleF(nX - 40, plot.Bottom + 4, 80, nLine), center);
                    }
                }
                for (int i = 0; i < Y.scales.Length; i++)
                {
                    int nY = mapY(Y, plot, Y.scales[i]);
                    if (p.showGridY)
                        a_graphics.DrawLine(gridPen, plot.Left, nY, plot.Right, nY);
                    if (p.showAxis)
                    {
                        a_graphics.DrawLine(Pens.Black, plot.Left - 3, nY, plot.Left, nY);
                        SizeF size = a_graphics.MeasureString(Y.formatScaleIndex(i), font);
                        a_graphics.DrawString(Y.formatScaleIndex(i), font, textBrush, plot.Left - 4 - size.Width, nY - size.Height / 2);
                    }
                }
            }
            if (p.showAxis)
            {
                a_graphics.DrawLine(Pens.Black, plot.Left, plot.Top, plot.Left, plot.Bottom);
                a_graphics.DrawLine(Pens.Black, plot.Left, plot.Bottom, plot.Right, plot.Bottom);
                a_graphics.DrawString(axeName(Y), font, textBrush, a_rect.X + 3, a_rect.Y + 3 + nLine);
                a_graphics.DrawString(axeName(X), font, textBrush, new RectangleF(plot.X, plot.Bottom + 4 + nLine, plot.Width, nLine), center);
            }

            Region oldClip = a_graphics.Clip;
            // The clip is three pixels wider than the plot, so markers on the edge are not cut
            // off.
            a_graphics.SetClip(Rectangle.Inflate(plot, 3, 3));
            SmoothingMode oldMode = a_graphics.SmoothingMode;
            a_graphics.SmoothingMode = SmoothingMode.AntiAlias;
            using (Pen curvePen = new Pen(p.color, nBorder))
            using (Brush pointBrush = new SolidBrush(p.color))
            {
                bool bHasLast = false;
                Point last = Point.Empty;
                foreach (CGraphPoint pt in p.graphData)
                {
                    if (!pt.bActive)
                    {
                        bHasLast = false;
                        continue;
                    }
                    double fX = p.dataIsRelativ ? X.convertRelativData(pt.X) : pt.X;
                    double fY = p.dataIsRelativ ? Y.convertRelativData(pt.Y) : pt.Y;
                    Point cur = new Point(mapX(X, plot, fX), mapY(Y, plot, fY));
                    if (bHasLast)
                        a_graphics.DrawLine(curvePen, last, cur);
                    if (p.showPoints)
                        a_graphics.FillRectangle(pointBrush, cur.X - 2 * nBorder, cur.Y - 2 * nBorder, 4 * nBorder + 1, 4 * nBorder + 1);
                    last = cur;
                    bHasLast = true;
                }
            }
            // Clip and smoothing mode are restored because the Graphics belongs to the caller.
            a_graphics.SmoothingMode = oldMode;
            a_graphics.Clip = oldClip;
            textBrush.Dispose();
            font.Dispose();
        }

        private static string axeName(CAxe a_axe)
        {
            // With a unit the result is, for example, "t[s]"; without one it is the short name
            // alone.
            return a_axe.unit == "" ? a_axe.shortName : a_axe.shortName + "[" + a_axe.unit + "]";
        }

        private static int mapX(CAxe a_axe, Rectangle a_plot, double a_fValue)
        {
            // Example: axis min 0 and width 20 mapped onto a plot at left 40 that is 200 wide puts
            // the value 5 at pixel 90.
            return a_plot.Left + (int)Math.Round((a_fValue - a_axe.min) / a_axe.width * a_plot.Width);
        }

        private static int mapY(CAxe a_axe, Rectangle a_plot, double a_fValue)
        {
            // Pixel Y grows downward, so values are measured up from the plot's bottom edge.
            return a_plot.Bottom - (int)Math.Round((a_fValue - a_axe.min) / a_axe.width * a_plot.Height);
        }
    }
}
