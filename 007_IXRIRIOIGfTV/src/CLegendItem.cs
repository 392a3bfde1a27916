/*
 * Represents one legend row per graph. The row has a styled border, a short sample of the graph's
 * line, a point marker for line graphs outside preview, and the graph's name, grey when the graph
 * is hidden. The layout manager calls calulateRect repeatedly while it sizes the legend column,
 * and paint draws into the rectangle from the last such call.
 */
using System;
using System.Drawing;
using IXRIRIO.DTMCommonTools;

namespace IXRIRIO.IGfTV
{
    public class CLegendItem : IPaint
    {
        RectangleF m_rect;
        CGraph m_graph;
        public RectangleF rect { get { return m_rect; } }
        public CGraph graph
        {
            get { return m_graph; }
            set { m_graph = value; }
        }

        TLegendBorderStyle m_borderStyle = TLegendBorderStyle.Etched;

        public TLegendBorderStyle style
        {
            get { return m_borderStyle; }
            set { m_borderStyle = value; }
        }

        /// <summary>
        /// Places the item as row a_nIndex of a_nCount in the legend rectangle.
        /// </summary>
        /// <returns>false if the name does not fit into the width or the rows not into the height</returns>
        public bool calulateRect(int a_nIndex, int a_nCount, CLayoutManager a_LayoutManager)
        {
            // Row height is the height of "Hq" in the normal font plus dist1.Y above and below,
            // and rows are separated by dist1.Y. Example: text height 13 and dist1.Y 4 give rows
            // 21 high whose tops lie 25 apart.
            RectangleF legendRect = a_LayoutManager.legendRect;
            float fHeight = a_LayoutManager.currentStringExGDI.getStringHeight("Hq", a_LayoutManager.normalFont, 1e9f)
                + a_LayoutManager.dist1.Y * 2f;
            m_rect = new RectangleF(legendRect.Left, legendRect.Top + a_nIndex * (fHeight + a_LayoutManager.dist1.Y)
                , legendRect.Width, fHeight);

            // The '¶' character is replaced by a space the same way in paint, so the measured and
            // drawn text agree. Width fits if the text plus 8 dist1.X fits in the row, which
            // matches paint's 7 dist1.X on the left and 1 on the right.
            float fTextWidth = a_LayoutManager.currentStringExGDI.getStringWidth(m_graph.name.Replace('¶', ' ')
                , a_LayoutManager.normalFont);
            bool bResult = fTextWidth + a_LayoutManager.dist1.X * 8f <= m_rect.Width;
            // Every item checks the height of the whole stack, so all items give the same verdict
            // on height. Example: 3 rows of 21 with gap 4 need 3*25-4 = 71, which fails in a
            // legend 70 high.
            if (a_nCount * (fHeight + a_LayoutManager.dist1.Y) - a_LayoutManager.dist1.Y > legendRect.Height)
            {
                bResult = false;
            }
            return bResult;
        }

        #region IPaint Members

        public void paint(Graphics a_graphics, CLayoutManager a_LayoutManager, bool a_bPreview)
        {
            switch (m_borderStyle)
            {
                case TLegendBorderStyle.Etched:
                    // The cast binds before the division, so the border width is an integer half
                    // of dist1.X: 5 gives 2.
                    CManagedControlPaint.DrawBorder3DEtched(
                                a_graphics
                                , (int) m_rect.Left, (int) m_rect.Top
                                , (int) m_rect.Width, (int) m_rect.Height
                                , (int) a_LayoutManager.dist1.X/2);
                    break;
                case TLegendBorderStyle.Raised:
                    CManagedControlPaint.DrawBorder3DRaised(
                                a_graphics
                                , (int)m_rect.Left, (int)m_rect.Top
                                , (int)m_rect.Width, (int)m_rect.Height
                                , (int)a_LayoutManager.dist1.X / 2);
                    break;
                case TLegendBorderStyle.Sunken:
                    CManagedControlPaint.DrawBorder3DSunken(
                                a_graphics
                                , (int)m_rect.Left, (int)m_rect.Top
                                , (int)m_rect.Width, (int)m_rect.Height
                                , (int)a_LayoutManager.dist1.X / 2);
                    break;
                // HighLight is drawn with the same raised border as Raised.
                case TLegendBorderStyle.HighLight:
                    CManagedControlPaint.DrawBorder3DRaised(
                                a_graphics
                                , (int)m_rect.Left, (int)m_rect.Top
                                , (int)m_rect.Width, (int)m_rect.Height
                                , (int)a_LayoutManager.dist1.X / 2);
                    break;
            }

            StringFormat format = new StringFormat();
            format.LineAlignment = StringAlignment.Center;
            format.Alignment = StringAlignment.Near;
            // The text box is inset 7 dist1.X from the left, leaving room for the line sample, and
            // 1 dist1.X from the right and 1 dist1.Y at top and bottom. Text is vertically centred
            // in it.
            RectangleF textRect = m_rect;
            textRect.Width = textRect.Width - a_LayoutManager.dist1.X * 8f;
            textRect.X = textRect.X + a_LayoutManager.dist1.X * 7f;
            textRect.Height = textRect.Height - a_LayoutManager.dist1.Y*2f;
            textRect.Y = textRect.Y + a_LayoutManager.dist1.Y * 1f;

            System.Drawing.Color textColor = SystemColors.WindowText;
            if (!m_graph.visible)
            {
                textColor = SystemColors.GrayText;
            }

            
            a_LayoutManager.currentStringExGDI.drawString(m_graph.name.Replace('¶', ' ')
                    , a_LayoutManager.normalFont, textColor
                    , textRect, format);

            // The sample line runs from 1 to 6 dist1.X along the row's vertical middle, using the
            // graph's own pen, which is disposed at the end.
            Pen tmpPen = m_graph.createPen(a_bPreview, a_LayoutManager);
            a_graphics.DrawLine(tmpPen
                , m_rect.Left + a_LayoutManager.dist1.X
                , m_rect.Top + m_rect.Height / 2f
                , m_rect.Left + 6f * a_LayoutManager.dist1.X
                , m_rect.Top + m_rect.Height / 2f);

            // The marker sits at 3.5 dist1.X, the middle of the sample line. Anti-aliasing is
            // switched on just for it and then reset to Default.
            if (!a_bPreview && (m_graph is CLineGraph))
            {
                a_graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
                Color tmpColor = m_graph.color;
                if (!m_graph.visible)
                {
                    tmpColor = SystemColors.GrayText;
                }
                CDrawPoint.drawPoint(a_graphics
                    , new PointF(m_rect.Left + a_LayoutManager.dist1.X * 3.5f, m_rect.Top + m_rect.Height / 2f)
                    , a_LayoutManager, tmpColor, (m_graph as CLineGraph).drawPointStyle);
                a_graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.Default;
            }

            tmpPen.Dispose();
            
        }

        #endregion
    }
}
