/*
 * Draws a horizontal bar indicator into a Graphics at a given location. The indicator is a raised
 * panel with a name, short name and unit around a sunken graph area, with labelled ticks from
 * CScale above it and a bar running from the base value to the current value. Callers set Size
 * first, which lays out the graph rectangle, then set the range, value, colours and texts, and
 * call draw on each repaint. Parts of the bar beyond the allowed minimum or maximum are drawn in a
 * darker shade, and a non-empty valueText replaces the bar with centred text. The instance owns
 * its font and text brush and releases them in Dispose.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using IXRIRIO.CommonTools2;

namespace IXRIRIO.DTMCommonTools
{
    public class CBarGraph : IDisposable
    {
        /// <summary>
        /// GetDeviceCaps index for the number of bits per pixel.
        /// </summary>
        const int BITSPIXEL = 12;

        [DllImport("gdi32.dll")]
        static extern int GetDeviceCaps(IntPtr hdc, int nIndex);


        private Size m_Size;

        /// <summary>
        /// Area of the bar itself inside the panel; the Size setter computes it and every drawing
        /// step uses it, so calling draw before Size is set works with an empty rectangle.
        /// </summary>
        private Rectangle m_graphRect;

        private readonly Font m_Font;
        private readonly Brush m_TextBrush;

        private Point m_Location;

        private Color m_BarColor;
        private Color m_BarColor2;
        private Color m_MarkerColor;

        /// <summary>
        /// Range the tick scale is computed from, exposed as minBar and maxBar.
        /// </summary>
        private double m_fMinValue;
        private double m_fMaxValue;

        /// <summary>
        /// Allowed range, exposed as min and max; the base value is clamped to it and bar parts
        /// beyond it are shaded darker.
        /// </summary>
        private double m_fMinAllowedValue;
        private double m_fMaxAllowedValue;

        private double[] m_fMarkers;

        private double m_fValue;
        private double m_fBaseValue;

        private string m_strText;
        private string m_strShortText;
        private string m_strUnit;
        private string m_strFormatString;
        private string m_strValueText;

        /// <summary>
        /// Text, markers and value text start empty, markers in the text colour.
        /// </summary>
        public CBarGraph()
        {
            m_Font = new Font("Arial", 8.0f, FontStyle.Regular);
            m_TextBrush = new SolidBrush(SystemColors.ControlText);
            m_MarkerColor = SystemColors.ControlText;
            m_fMarkers = new double[0];
            m_strText = m_strShortText = m_strUnit = m_strFormatString = m_strValueText = "";
        }

        /// <summary>
        /// Setting the size lays out the bar: the name and short name on the left, the unit on the
        /// right, the tick labels and ticks in the upper half and the bar below them.
        /// </summary>
        public Size Size
        {
            get { return m_Size; }
            set
            {
                m_Size = value;
                // For a 500 x 80 panel this gives X = 100, Y = 45, width = 500 - 100 - 62 = 338
                // and height = 20.
                m_graphRect = new Rectangle(value.Width / 5, value.Height * 9 / 16, value.Width - value.Width / 5 - value.Width / 8, value.Height / 4);
            }
        }

        public string name
        {
            set { m_strText = value; }
            get { return m_strText; }
        }

        public string valueText
        {
            set { m_strValueText = value; }
            get { return m_strValueText; }
        }

        public string shortName
        {
            set { m_strShortText = value; }
            get { return m_strShortText; }
        }

        public string formatString
        {
            set { m_strFormatString = value; }
            get { return m_strFormatString; }
        }

        public string unit
        {
            set { m_strUnit = value; }
            get { return m_strUnit; }
        }

        public double Value
        {
            set { m_fValue = value; }
            get { return m_fValue; }
        }

        public double min
        {
            get { return m_fMinAllowedValue; }
            set { m_fMinAllowedValue = value; }
        }

        public double max
        {
            get { return m_fMaxAllowedValue; }
            set { m_fMaxAllowedValue = value; }
        }

        public double minBar
        {
            get { return m_fMinValue; }
            set { m_fMinValue = value; }
        }

        public double maxBar
        {
            get { return m_fMaxValue; }
            set { m_fMaxValue = value; }
        }

        public double baseValue
        {
            get { return m_fBaseValue; }
            set { m_fBaseValue = value; }
        }

        public Color barColor
        {
            set { m_BarColor = value; }
            get { return m_BarColor; }
        }

        public Color barColor2
        {
            set { m_BarColor2 = value; }
            get { return m_BarColor2; }
        }

        public double[] markers
        {
            set { m_fMarkers = value; }
            get { return m_fMarkers; }
        }

        public Color markerColor
        {
            set { m_MarkerColor = value; }
            get { return m_MarkerColor; }
        }

        public Point location
        {
            set { m_Location = value; }
            get { return m_Location; }
        }

        public void draw(Graphics a_graphics)
        {
            // The device context is released right after the colour depth is read, since the
            // Graphics cannot draw while its HDC is held.
            IntPtr hDC = a_graphics.GetHdc();
            // gdi32 exists only on Windows; elsewhere the screen's colour depth stands in.
            int nBitsPerPixel = Environment.OSVersion.Platform == PlatformID.Unix ? System.Windows.Forms.Screen.PrimaryScreen.BitsPerPixel : GetDeviceCaps(hDC, BITSPIXEL);
            // One bit per pixel is treated as a two-colour display, and the graph area is then
            // filled white instead of the dark control colour.
            bool bIsBonchrome = nBitsPerPixel == 1;
            a_graphics.ReleaseHdc(hDC);
            Brush backBrush = new SolidBrush(SystemColors.Control);
            Brush backGraphBrush = new SolidBrush(SystemColors.ControlDark);

            int nBorderWith = CManagedControlPaint.getBorderWith(a_graphics);
            // Clamping writes back into the field, so baseValue returns the clamped value after
            // the first draw.
            if (m_fBaseValue < m_fMinAllowedValue)
                m_fBaseValue = m_fMinAllowedValue;
            if (m_fBaseValue > m_fMaxAllowedValue)
                m_fBaseValue = m_fMaxAllowedValue;

            // All following coordinates are relative to the panel's location.
            a_graphics.TranslateTransform(m_Location.X, m_Location.Y);

            a_graphics.FillRectangle(backBrush, 0, 0, m_Size.Width, m_Size.Height);
            if (bIsBonchrome)
            {
                a_graphics.FillRectangle(Brushes.White, m_graphRect);
            }
            else
            {
                a_graphics.FillRectangle(backGraphBrush, m_graphRect);
            }
            CManagedControlPaint.DrawBorder3DRaised(a_graphics, 0, 0, m_Size.Width, m_Size.Height, nBorderWith);
            CManagedControlPaint.DrawBorder3DSunken(a_graphics, m_graphRect.Left - nBorderWith, m_graphRect.Top - nBorderWith, m_graphRect.Width + 2 * nBorderWith, m_graphRect.Height + 2 * nBorderWith, nBorderWith);


            string strFormat;
            // Ticks for the bar range, with eight requested and a step list of its own; strFormat
            // receives the suggested label format.
            double[] fScales = CScale.calculateScale(m_fMinValue, m_fMaxValue, 8, 0.0000000001, new double[] { 0.1, 0.125, 0.2, 0.25, 0.5, 1.0 }, out strFormat);

            double fW = fScales[fScales.Length - 1] - fScales[0];
            // Pixels per value unit: for ticks 0..100 in a 338-pixel-wide area fScale is 3.38, so
            // the value 50 lands 169 pixels from the left edge.
            double fScale = m_graphRect.Width / fW;

            // Width of each label box, which is centred on its tick.
            int nStep = m_graphRect.Width / fScales.Length;

            for (int i = 0; i < fScales.Length; i++)
            {
                int nX = (int)(fScale * (fScales[i] - fScales[0]));
                CManagedControlPaint.Draw3DLineEtched(a_graphics, m_graphRect.X + nX - nBorderWith / 2, m_graphRect.Y - m_Size.Height / 6 - nBorderWith, m_Size.Height / 6, nBorderWith, TLineDirection.Vertikal);
                StringFormat frm = new StringFormat(StringFormatFlags.NoWrap);
                frm.Alignment = StringAlignment.Center;
                Rectangle TextRect = new Rectangle(m_graphRect.X + nX - nStep / 2, m_graphRect.Y - m_Size.Height / 2, nStep, m_Size.Height / 4);
                // Without a format string the suggested .NET format is used; otherwise the format
                // string goes through CAnsiCFormatProvider inside a composite {0:...} placeholder.
                if (m_strFormatString == "")
                    a_graphics.DrawString(fScales[i].ToString(strFormat), m_Font, m_TextBrush, TextRect, frm);
                else
                    a_graphics.DrawString(String.Format(new CAnsiCFormatProvider(), "{0:" + m_strFormatString + "}",
                        fScales[i]), m_Font, m_TextBrush, TextRect, frm);
            }
            // Shorter ticks midway between the major ticks, using the first step as the spacing
            // for all of them.
            for (int i = 0; i < fScales.Length - 1; i++)
            {
                int nX = (int)(fScale * (fScales[i] - fScales[0] + (fScales[1] - fScales[0]) / 2.0d));
                CManagedControlPaint.Draw3DLineEtched(a_graphics, m_graphRect.X + nX - nBorderWith / 2, m_graphRect.Y - m_Size.Height / 10 - nBorderWith, m_Size.Height / 10, nBorderWith, TLineDirection.Vertikal);
            }

            // The bar is drawn only when no value text is set.
            if (m_strValueText == "")
            {
                double fBMin = m_fBaseValue;
                double fBMax = m_fValue;
                bool bPositiv = true;
                // For a value below the base, the bar runs from the value up to the base, and
                // bPositiv then selects left-pointing arrows.
                if (m_fValue < m_fBaseValue)
                {
                    bPositiv = false;
                    fBMax = m_fBaseValue;
                    fBMin = m_fValue;
                }
                double outMin = 0.0;
                // Parts outside the allowed range are cut off here, and their lengths are kept in
                // outMin and outMax for the darker extensions drawn below. With allowed 0..100,
                // base 0 and value 120, the bar covers 0..100 and outMax is 20.
                if (fBMin < m_fMinAllowedValue)
                {
                    outMin = m_fMinAllowedValue - fBMin;
                    fBMin = m_fMinAllowedValue;
                }
                double outMax = 0.0;
                if (fBMax > m_fMaxAllowedValue)
                {
                    outMax = fBMax - m_fMaxAllowedValue;
                    fBMax = m_fMaxAllowedValue;
                }

                // Pixel start and width of the in-range part; a zero-length bar still gets the
                // border width so it stays visible.
                int x = (int)(fScale * (fBMin - fScales[0]));
                int Width = (int)(fScale * (fBMax - fScales[0])) - x;

                if (Width < nBorderWith)
                    Width = nBorderWith;

                Brush barBrush = new SolidBrush(m_BarColor);
                Pen pen = new Pen(m_BarColor2, (float)nBorderWith);

                System.Drawing.Drawing2D.SmoothingMode a = a_graphics.SmoothingMode;
                a_graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
                if (bPositiv)
                {
                    // The fill is shifted left by half a border width and widened by the same
                    // amount, matching the offset used for the tick lines above.
                    a_graphics.FillRectangle(barBrush, x + m_graphRect.X - nBorderWith / 2, m_graphRect.Y, Width + nBorderWith / 2, m_graphRect.Height);
                    // Arrows start at the bar's left edge and point right.
                    drawArrows(a_graphics, pen, x + m_graphRect.X - nBorderWith / 2, m_graphRect.Y, Width + nBorderWith / 2, m_graphRect.Height, true, x + m_graphRect.X - nBorderWith / 2);
                }
                else
                {
                    a_graphics.FillRectangle(barBrush, x + m_graphRect.X - nBorderWith / 2, m_graphRect.Y, Width + nBorderWith / 2, m_graphRect.Height);
                    // Arrows start at the bar's right edge and point left.
                    drawArrows(a_graphics, pen, x + m_graphRect.X - nBorderWith / 2, m_graphRect.Y, Width + nBorderWith / 2, m_graphRect.Height, false, x + m_graphRect.X - nBorderWith / 2 + Width + nBorderWith / 2);

                }
                barBrush.Dispose();
                pen.Dispose();

                // Darker shade for out-of-range parts, with each channel divided by 1.3 (red 200
                // becomes 153). The alpha channel is not carried over, so the shade is opaque.
                Color barColor = Color.FromArgb((int)(m_BarColor.R / 1.3), (int)(m_BarColor.G / 1.3), (int)(m_BarColor.B / 1.3));
                Color barColor2 = Color.FromArgb((int)(m_BarColor2.R / 1.3), (int)(m_BarColor2.G / 1.3), (int)(m_BarColor2.B / 1.3));

                barBrush = new SolidBrush(barColor);
                pen = new Pen(barColor2, (float)nBorderWith);

                if (outMax > 0.0)
                {
                    // Width is the smaller of the overflow and the room between the allowed
                    // maximum and the last tick; the extension is drawn right of the in-range bar.
                    int Width2 = (int)Math.Min(fScale * outMax, fScale * (fScales[fScales.Length - 1] - m_fMaxAllowedValue));
                    a_graphics.FillRectangle(barBrush, x + Width + this.m_graphRect.X, m_graphRect.Y, Width2, m_graphRect.Height);
                    drawArrows(a_graphics, pen, x + Width + this.m_graphRect.X, m_graphRect.Y, Width2, m_graphRect.Height, true, x + m_graphRect.X - nBorderWith / 2);
                }
                if (outMin > 0.0)
                {
                    // Same for underflow, limited by the room between the first tick and the
                    // allowed minimum; this extension is drawn left of x.
                    int Width2 = (int)Math.Min(fScale * outMin, fScale * (m_fMinAllowedValue - fScales[0]));
                    a_graphics.FillRectangle(barBrush, x - Width2 + this.m_graphRect.X, m_graphRect.Y, Width2, m_graphRect.Height);
                    drawArrows(a_graphics, pen, x - Width2 + this.m_graphRect.X, m_graphRect.Y, Width2, m_graphRect.Height, false, x + m_graphRect.X - nBorderWith / 2 + Width + nBorderWith / 2);

                }
                barBrush.Dispose();
                pen.Dispose();
                // Restores the caller's smoothing mode saved above.
                a_graphics.SmoothingMode = a;
            }


            string strIndicatText = m_strText;

            // Name box at the upper left, ending a quarter label width before the graph area and
            // above its top border.
            Rectangle textRect = new Rectangle(m_Size.Width / 100,
                m_Size.Height / 8,
                m_graphRect.X - nStep / 4 - m_Size.Width / 60,
                m_graphRect.Top - nBorderWith - (m_Size.Height / 8));

            a_graphics.DrawString(strIndicatText, m_Font, m_TextBrush, textRect);

            // Short name box at the left, level with the graph area.
            Rectangle shortTextRect = new Rectangle(m_Size.Width / 100,
                m_graphRect.Top,
                m_graphRect.X - m_Size.Width / 150 - m_Size.Width / 100,
                m_graphRect.Height);
            a_graphics.DrawString(m_strShortText, m_Font, m_TextBrush, shortTextRect);

            // Unit box to the right of the graph area, with a small margin on each side.
            Rectangle unitTextRect = new Rectangle(m_graphRect.Right + m_Size.Width / 150,
                m_graphRect.Top,
                m_Size.Width - m_Size.Width / 150 - (m_Size.Width / 75) - m_graphRect.Right,
                m_graphRect.Height);
            a_graphics.DrawString(m_strUnit, m_Font, m_TextBrush, unitTextRect);

            Pen markerPen = new Pen(m_MarkerColor);
            // Marker triangles are one percent of the panel width across.
            int nSize = m_Size.Width / 100;
            Brush markerBrush = new SolidBrush(m_MarkerColor);
            foreach (double m in m_fMarkers)
            {
                double fMarker = (double)m;

                int nX;
                nX = (int)(fScale * (fMarker - fScales[0]));

                // Markers outside the first and last tick are skipped.
                if (fMarker >= fScales[0] && fMarker <= fScales[fScales.Length - 1])
                {
                    // Filled triangle pointing down onto the top edge of the graph area, outlined
                    // on its two slanted sides.
                    a_graphics.FillPolygon(markerBrush, new Point[] {
                        new Point(m_graphRect.X+nX-nSize/2,m_graphRect.Top-nSize-nBorderWith),
                        new Point(m_graphRect.X+nX,m_graphRect.Top-nBorderWith),
                        new Point(m_graphRect.X+nX+nSize/2,m_graphRect.Top-nSize-nBorderWith)});

                    a_graphics.DrawLine(markerPen, m_graphRect.X + nX - nSize / 2, m_graphRect.Top - nSize - nBorderWith,
                                                   m_graphRect.X + nX, m_graphRect.Top - nBorderWith);
                    a_graphics.DrawLine(markerPen, m_graphRect.X + nX + nSize / 2, m_graphRect.Top - nSize - nBorderWith,
                                                   m_graphRect.X + nX, m_graphRect.Top - nBorderWith);
                }
            }

            // The value text is centred in the graph area, where the bar would otherwise be.
            if (m_strValueText.Length != 0)
            {
                StringFormat frm = new StringFormat();
                frm.Alignment = StringAlignment.Center;
                frm.LineAlignment = StringAlignment.Center;
                a_graphics.DrawString(m_strValueText, m_Font, m_TextBrush, m_graphRect, frm);
            }

            markerBrush.Dispose();
            markerPen.Dispose();


            // Resets the whole world transform to identity, which undoes the translation applied
            // at the start.
            a_graphics.ResetTransform();
            backBrush.Dispose();
            backGraphBrush.Dispose();
        }

        /// <summary>
        /// Draws chevrons clipped to the given rectangle, spaced one height apart, starting at
        /// a_nXBasis and stepping right or left. a_nXBasis may lie outside the rectangle: the
        /// out-of-range extensions pass the in-range bar's edge here, so their chevrons continue
        /// the same spacing.
        /// </summary>
        private void drawArrows(Graphics a_Graphics, Pen a_pen, int a_nX, int a_nY, int a_nWidth, int a_nHeigt, bool a_bRight, int a_nXBasis)
        {
            // Nothing is drawn for an empty or negative size, which also keeps the loops from
            // stepping by zero.
            if (a_nHeigt <= 0 || a_nWidth <= 0) return;

            // The caller's clip is saved here and restored at the end, so only the chevrons are
            // confined to this rectangle.
            Region clip = a_Graphics.Clip;
            a_Graphics.Clip = new Region(new Rectangle(a_nX, a_nY, a_nWidth, a_nHeigt));
            int nStep = a_nHeigt;
            if (a_bRight)
            {

                for (int x = a_nXBasis; x < a_nX + a_nWidth; x += nStep)
                {
                    a_Graphics.DrawLine(a_pen, x, a_nY, x + a_nHeigt / 2, a_nY + a_nHeigt / 2);
                    a_Graphics.DrawLine(a_pen, x, a_nY + a_nHeigt, x + a_nHeigt / 2, a_nY + a_nHeigt / 2);

                }
            }
            else
            {
                for (int x = a_nXBasis; x > a_nX; x -= nStep)
                {
                    a_Graphics.DrawLine(a_pen, x, a_nY, x - a_nHeigt / 2, a_nY + a_nHeigt / 2);
                    a_Graphics.DrawLine(a_pen, x, a_nY + a_nHeigt, x - a_nHeigt / 2, a_nY + a_nHeigt / 2);
                }
            }
            a_Graphics.Clip = clip;
        }

        /// <summary>
        /// Releases the font and text brush created in the constructor; the colours and markers
        /// hold no resources.
        /// </summary>
        public void Dispose()
        {
            m_Font.Dispose();
            m_TextBrush.Dispose();
        }
    }
}
