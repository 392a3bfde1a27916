/*
 * Lays out a chart inside a window and paints its parts into the rectangles it computed.
 * calculateLayout turns each graph into a legend item and fits the legend and comment into a
 * right-hand column. It reserves a bottom strip for the optional function control and scroll bar,
 * then has the X axis and every Y axis place themselves. It derives the plot rectangle from those
 * axes and moves the child controls to match. The axes, grids, comment, legend items, graph name
 * and graphs all receive this manager and read its rectangles, fonts, dist1 and string helper.
 * calculateLayout must therefore run before paint, which iterates the legend items it creates.
 */
using System.Drawing;
using System.Windows.Forms;
using IXRIRIO.DTMCommonTools;

namespace IXRIRIO.IGfTV
{
    public class CLayoutManager
    {
        /// <summary>
        /// The comparisons are strict, so rectangles that only touch along an edge do not count: a
        /// = (0,0,10,10) and a2 = (10,0,5,5) give 10 &lt; 10, which is false. A zero-width or
        /// zero-height box, such as the bounding box of a vertical or horizontal segment, still
        /// counts if it lies strictly inside.
        /// </summary>
        public static bool rectangleIntersectsWith(RectangleF a_rect, RectangleF a_rect2)
        {
            return (a_rect2.X < a_rect.X + a_rect.Width) && (a_rect.X < (a_rect2.X + a_rect2.Width)) && (a_rect2.Y < a_rect.Y + a_rect.Height) && (a_rect.Y < a_rect2.Y + a_rect2.Height);
        }
        /// <summary>
        /// All four edges are inclusive, unlike RectangleF.Contains, which excludes the right and
        /// bottom edges. Points that line clipping moved exactly onto Right or Bottom therefore
        /// still count as inside.
        /// </summary>
        public static bool rectangleContains(RectangleF a_rect, PointF a_Point)
        {
            return (a_rect.X <= a_Point.X) && (a_Point.X <= (a_rect.X + a_rect.Width)) && (a_rect.Y <= a_Point.Y) && (a_Point.Y <= (a_rect.Y + a_rect.Height));
        }
        /// <summary>
        /// Same inclusive test for the other point and rectangle types used by callers.
        /// </summary>
        public static bool rectangleContains(RectangleF a_rect, Point a_Point)
        {
            return (a_rect.X <= a_Point.X) && (a_Point.X <= (a_rect.X + a_rect.Width)) && (a_rect.Y <= a_Point.Y) && (a_Point.Y <= (a_rect.Y + a_rect.Height));
        }
        public static bool rectangleContains(Rectangle a_rect, Point a_Point)
        {
            return (a_rect.X <= a_Point.X) && (a_Point.X <= (a_rect.X + a_rect.Width)) && (a_rect.Y <= a_Point.Y) && (a_Point.Y <= (a_rect.Y + a_rect.Height));
        }
        public static bool rectangleContains(RectangleF a_rect, float a_fX, float a_fY)
        {
            return (a_rect.X <= a_fX) && (a_fX <= (a_rect.X + a_rect.Width)) && (a_rect.Y <= a_fY) && (a_fY <= (a_rect.Y + a_rect.Height));
        }

        /// <summary>
        /// When true, legend items get a Raised border and the one at pressedLegendNr gets a Sunken
        /// border; when false, every item is Etched.
        /// </summary>
        bool m_bEnableLegendButtons = false;
        public bool enableLegendButtons
        {
            get { return m_bEnableLegendButtons; }
            set { m_bEnableLegendButtons = value; }
        }

        /// <summary>
        /// -1 marks no pressed item, since no legend index equals it.
        /// </summary>
        int m_nPressedLegendNr = -1;
        public int pressedLegendNr
        {
            get { return m_nPressedLegendNr; }
            set { m_nPressedLegendNr = value; }
        }

        bool m_bShowLegend = true;
        public bool showLegend
        {
            get { return m_bShowLegend; }
            set { m_bShowLegend = value; }
        }

        /// <summary>
        /// Starts as an empty array so paint can loop over it even when no grid was assigned.
        /// </summary>
        CGrid[] m_Grids = new CGrid[0];
        public CGrid[] grids
        {
            get { return m_Grids; }
            set { m_Grids = value; }
        }

        /// <summary>
        /// Rebuilt by every calculateLayout that is not suspended, with one item per graph in the
        /// same order as graphs, or empty when the legend is hidden.
        /// </summary>
        CLegendItem[] m_legendItems = null;
        public CLegendItem[] legendItems
        {
            get { return m_legendItems; }
        }

        /// <summary>
        /// Size of a point marker; graphRectEx grows graphRect by half of it on each side.
        /// </summary>
        PointF m_drawPointSize;
        public PointF drawPointSize
        {
            get { return m_drawPointSize; }
            set { m_drawPointSize = value; }
        }

        RectangleF m_graphRect;
        public RectangleF graphRect
        {
            get { return m_graphRect; }
            set { m_graphRect = value; }
        }

        RectangleF m_graphRectEx;
        public RectangleF graphRectEx
        {
            get { return m_graphRectEx; }
            set { m_graphRectEx = value; }
        }

        CGraphName m_graphName;
        public CGraphName graphName
        {
            get { return m_graphName; }
            set { m_graphName = value; }
        }

        Control m_ctrlFunctionControl = null;
        public Control functionControl
        {
            get { return m_ctrlFunctionControl; }
            set { m_ctrlFunctionControl = value; }
        }

        /// <summary>
        /// The window rectangle inset by dist1 on every side.
        /// </summary>
        RectangleF m_innerWindowRect = new RectangleF();
        public RectangleF innerWindowRect
        {
            get { return m_innerWindowRect; }
            set { m_innerWindowRect = value; }
        }

        /// <summary>
        /// calculateLayout always sets its width to 0, so the view rectangle starts at the inner
        /// window's left edge.
        /// </summary>
        RectangleF m_SideRect = new RectangleF();
        public RectangleF sideRect
        {
            get { return m_SideRect; }
            set { m_SideRect = value; }
        }

        /// <summary>
        /// The area left of the legend column and above the bottom strip, computed before the axes
        /// are placed.
        /// </summary>
        RectangleF m_viewRect = new RectangleF();
        public RectangleF viewRect
        {
            get { return m_viewRect; }
            set { m_viewRect = value; }
        }

        PointF m_arrowSize = new PointF();
        public PointF arrowSize
        {
            get { return m_arrowSize; }
            set { m_arrowSize = value; }
        }

        CXAxe m_XAxe;
        public CXAxe XAxe
        {
            get { return m_XAxe; }
            set { m_XAxe = value; }
        }

        CYAxe[] m_YAxes;
        public CYAxe[] YAxes
        {
            get { return m_YAxes; }
            set { m_YAxes = value; }
        }

        ScrollBar m_ctrlScrollBarX;
        public ScrollBar scrollBarX
        {
            get { return m_ctrlScrollBarX; }
            set { m_ctrlScrollBarX = value; }
        }

        CGraph[] m_graphs;
        public CGraph[] graphs
        {
            get { return m_graphs; }
            set { m_graphs = value; }
        }

        /// <summary>
        /// Right-hand column that holds the legend items and the comment; its width is chosen by
        /// the shrinking search in calculateLayout.
        /// </summary>
        RectangleF m_legendAreaRect = new RectangleF();
        /// <summary>
        /// Upper part of the legend column, from its top down to the comment, where legend items
        /// are stacked.
        /// </summary>
        RectangleF m_legendRect = new RectangleF();

        /// <summary>
        /// Bottom strip for the function control and the horizontal scroll bar.
        /// </summary>
        RectangleF m_BottomRect = new RectangleF();
        public RectangleF legendAreaRect { get { return m_legendAreaRect; } }
        public RectangleF legendRect { get { return m_legendRect; } }

        CComment m_comment;

        public CComment comment
        {
            set { m_comment = value; }
            get { return m_comment; }
        }
        Font m_smallFont;
        Font m_normalFont;
        Font m_largeFont;

        public Font smallFont { get { return m_smallFont; } set { m_smallFont = value; } }
        public Font normalFont { get { return m_normalFont; } set { m_normalFont = value; } }
        public Font largeFont { get { return m_largeFont; } set { m_largeFont = value; } }

        /// <summary>
        /// Base spacing unit in X and Y, used for margins, gaps, pen width, border width and legend
        /// offsets throughout.
        /// </summary>
        PointF m_dist1;

        public PointF dist1 { get { return m_dist1; } set { m_dist1 = value; } }

        /// <summary>
        /// Bound to the Graphics of the most recent calculateLayout or paint call, because both
        /// recreate it.
        /// </summary>
        CStringExGDI m_stringExGDI;
        public CStringExGDI currentStringExGDI { get { return m_stringExGDI; } set { m_stringExGDI = value; } }

        /// <summary>
        /// While true, calculateLayout returns at once and leaves every rectangle and control
        /// position as it was.
        /// </summary>
        bool m_bSuspendLayout = false;
        public bool suspendLayout
        {
            get { return m_bSuspendLayout; }
            set { m_bSuspendLayout = value; }
        }

        public void calculateLayout(Graphics a_graphics, RectangleF a_WindowRect)
        {
            if (m_bSuspendLayout) { return; }

            // Recreated here so that the text measuring in calculateLegendArea and in the legend
            // items uses this Graphics.
            m_stringExGDI = new CStringExGDI(a_graphics);


            if (m_bShowLegend)
            {
                m_legendItems = new CLegendItem[m_graphs.Length];
                for (int i = 0; i < m_legendItems.Length; i++ )
                {
                    m_legendItems[i] = new CLegendItem();
                    m_legendItems[i].graph = m_graphs[i];
                    if (m_bEnableLegendButtons)
                    {
                        m_legendItems[i].style = TLegendBorderStyle.Raised;
                        if (i == m_nPressedLegendNr)
                        {
                            m_legendItems[i].style = TLegendBorderStyle.Sunken;
                        }
                    }
                    else
                    {
                        m_legendItems[i].style = TLegendBorderStyle.Etched;
                    }
                }
            }   
            else
            {
                m_legendItems = new CLegendItem[0];
            }

            // Example: a 400x300 window at (0,0) with dist1 = (4,4) gives an inner rectangle of
            // (4,4,392,292).
            m_innerWindowRect.Height = a_WindowRect.Height - 2*m_dist1.Y;
            m_innerWindowRect.Width =  a_WindowRect.Width - 2*m_dist1.X;
            m_innerWindowRect.Y = a_WindowRect.Top + 1*m_dist1.Y;
            m_innerWindowRect.X = a_WindowRect.Left + 1*m_dist1.X;

            m_legendAreaRect.Height = m_innerWindowRect.Height;
            m_legendAreaRect.Width = 0;
            // The comment must be assigned before layout. A legend column is only reserved when
            // the comment text is non-empty or there are legend items; otherwise its width stays 0
            // and the view takes the full width.
            if (m_comment.comment != "" || m_legendItems.Length > 0)
            {
                // The search starts at one third of the inner width and shrinks by 5% of that
                // while everything still fits. When a step stops fitting, it adds the step back,
                // leaving the narrowest tested width that fits. Example: inner width 392 starts at
                // 130.7 with steps of 6.5. If the first width already fails, the loop never runs
                // and one third is kept. X and Y are only set after the loop, so during the search
                // they still hold values from the previous layout.
                m_legendAreaRect.Width = 0.333f * m_innerWindowRect.Width;
                float minStep = m_legendAreaRect.Width * 0.05f;

                bool rc = calculateLegendArea();
                while (rc)
                {
                    m_legendAreaRect.Width = m_legendAreaRect.Width - minStep;
                    rc = calculateLegendArea();
                    if (!rc)
                    {
                        m_legendAreaRect.Width = m_legendAreaRect.Width + minStep;
                    }
                }   
            }
            m_legendAreaRect.X = m_innerWindowRect.Right - m_legendAreaRect.Width;
            m_legendAreaRect.Y = m_innerWindowRect.Top;

            // Recomputed with the final width and the now-correct position, so the comment and
            // legend items match the stored column.
            calculateLegendArea();

            // Example: dist1.Y = 4, function control 24 high and scroll bar 17 high give a strip
            // 45 high ending at the inner bottom.
            m_BottomRect.Height = 1*m_dist1.Y;
            if (m_ctrlFunctionControl != null)
            {
                m_BottomRect.Height += m_ctrlFunctionControl.Height;
            }
            if (m_ctrlScrollBarX != null)
            {
                m_BottomRect.Height += m_ctrlScrollBarX.Height;
            }
            m_BottomRect.Y = m_innerWindowRect.Bottom - m_BottomRect.Height;

            m_SideRect.X = m_innerWindowRect.Left;
            m_SideRect.Width = 0;

            m_viewRect.X = m_SideRect.Right;
            m_viewRect.Y = m_innerWindowRect.Top;
            m_viewRect.Width = m_legendAreaRect.Left - m_viewRect.Left;
            m_viewRect.Height = m_BottomRect.Top - m_viewRect.Y;

            // The axes are placed in separate passes over all of them: vertical placement first,
            // then every Y axis width, then every Y axis X position, and the X axis horizontally
            // last. calculateWidth and calculatePosX receive each axis's index.
            m_XAxe.calculateY(this);
            for (int i=0; i < m_YAxes.Length; i++)
            {
                m_YAxes[i].calculateY(this);
            }

            for (int i = 0; i < m_YAxes.Length; i++)
            {
                m_YAxes[i].calculateWidth(i, this);
            }
            for (int i = 0; i < m_YAxes.Length; i++)
            {
                m_YAxes[i].calculatePosX(i, this);
            }

            m_XAxe.calculateX(this);

            // The first Y axis is required here. The plot spans from its middle to the X axis's
            // innerTop horizontally and from its innerTop to the X axis's middle vertically. The
            // bottom strip shares the plot's horizontal extent, and the side rectangle shares its
            // vertical extent.
            m_BottomRect.X = m_YAxes[0].middle;
            m_BottomRect.Width = m_XAxe.innerTop - m_BottomRect.Left;

            m_SideRect.Y = m_YAxes[0].innerTop;
            m_SideRect.Height = m_XAxe.middle - m_SideRect.Top;

            m_graphRect.X = m_YAxes[0].middle;
            m_graphRect.Width = m_XAxe.innerTop - m_graphRect.Left;
            m_graphRect.Y = m_YAxes[0].innerTop;
            m_graphRect.Height = m_XAxe.middle - m_graphRect.Top;

            // Example: drawPointSize = (6,6) moves the extended rectangle 3 outward on each side,
            // adding 6 to its width and height.
            m_graphRectEx.X = m_graphRect.Left - m_drawPointSize.X/2f;
            m_graphRectEx.Width = m_graphRect.Width + m_drawPointSize.X;
            m_graphRectEx.Y = m_graphRect.Top - m_drawPointSize.Y/2f;
            m_graphRectEx.Height = m_graphRect.Height + m_drawPointSize.Y;


            m_graphName.calculateRect(this);

            if (m_ctrlFunctionControl != null)
            {
                // Positions are truncated to whole pixels. The function control sits at the bottom
                // of the strip and the scroll bar at its top, leaving the dist1.Y gap between them
                // when both exist.
                m_ctrlFunctionControl.Top = (int)m_BottomRect.Bottom - m_ctrlFunctionControl.Height;
                m_ctrlFunctionControl.Left = (int)m_BottomRect.Left;
                m_ctrlFunctionControl.Width = (int)m_BottomRect.Width;
            }

            if (m_ctrlScrollBarX != null)
            {
                m_ctrlScrollBarX.Left = (int)m_BottomRect.Left;
                m_ctrlScrollBarX.Width = (int)m_BottomRect.Width + 4;
                m_ctrlScrollBarX.Top = (int)m_BottomRect.Top;
            }  
        }

        /// <summary>
        /// Places the comment, then the legend area above it, then each item. Because of the &amp;=
        /// every item's rectangle is always computed, and the result is true only if the comment
        /// and all items report that they fit.
        /// </summary>
        private bool calculateLegendArea()
        {
            bool rc = m_comment.calculateRect(this);
            m_legendRect.Width = m_comment.rect.Width;
            m_legendRect.X = m_comment.rect.Left;
            m_legendRect.Y = m_legendAreaRect.Top;

            // The legend area ends at the comment's top, less a dist1.Y gap when the comment has
            // any height.
            m_legendRect.Height = m_comment.rect.Top - m_legendRect.Top;
            if (m_comment.rect.Height > 0)
            {
                m_legendRect.Height -= 1 * m_dist1.Y; // Vertical Dist, if comment
            }


            int i = 0;
            foreach (CLegendItem item in m_legendItems)
            {
                rc &= item.calulateRect(i, m_legendItems.Length, this);
                i++;
            }
            return rc;
       }

        /// <summary>
        /// Painting order decides overlap. The plot background comes first, then the comment,
        /// legend items, grids, X axis, top border, Y axes and graph name, and the visible graphs
        /// last on top.
        /// </summary>
        public void paint(Graphics a_graphics, bool a_bPreview)
        {
            m_stringExGDI = new CStringExGDI(a_graphics);

            a_graphics.FillRectangle(
                   SystemBrushes.Window
                   , m_graphRect.Left, m_graphRect.Top, m_graphRect.Width, m_graphRect.Height);


            m_comment.paint(a_graphics, this, a_bPreview);

            foreach (CLegendItem item in m_legendItems)
            {
                item.paint(a_graphics, this, a_bPreview);
            }

            foreach (CGrid grid in m_Grids)
            {
                grid.paint(a_graphics, this, a_bPreview);
            }

            m_XAxe.paint(a_graphics, this);
            // Adding 0.5 before the int cast rounds non-negative coordinates to the nearest pixel.
            a_graphics.DrawLine(SystemPens.ControlText
                , (int)(m_graphRect.Left + 0.5f), (int)(m_graphRect.Top + 0.5f)
                , (int)(m_graphRect.Right + 0.5f), (int)(m_graphRect.Top + 0.5f));


            foreach (CYAxe yaxe in m_YAxes)
            {
                yaxe.paint(a_graphics, this);
            }

            m_graphName.paint(a_graphics, this, a_bPreview);
            // The right border of the plot is drawn here only when there are fewer than two Y
            // axes.
            if (m_YAxes.Length < 2)
            {
                a_graphics.DrawLine(SystemPens.ControlText
                    , (int)(m_graphRect.Right + 0.5f), (int)(m_graphRect.Top + 0.5f)
                    , (int)(m_graphRect.Right + 0.5f), (int)(m_graphRect.Bottom + 0.5f));
            }
            // Draw the graphs
            if (!a_bPreview)
            {
                // Anti-aliasing is enabled only for the graphs outside preview and reset to
                // Default afterwards, so the frame and text above stay aliased.
                a_graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
            }
            foreach (CGraph graph in m_graphs)
            {
                if (graph.visible)
                {
                    graph.paint(a_graphics, this, a_bPreview);
                }
            }

            if (!a_bPreview)
            {
                a_graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.Default;
            }
        }
    }
}
