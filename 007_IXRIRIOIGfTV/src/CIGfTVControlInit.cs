/*
 * Builds the chart control's starting layout and handles left-button presses and drags on it. The
 * constructor fills a CLayoutManager with DPI-scaled sizes, fonts and 0 to 100 axes, and
 * updateDataTable turns the graphs into the grid shown in value-table mode. OnMouseDown records
 * the press point and either presses a legend item or picks or adds an x-line. OnMouseMove then
 * reads that state to move the line, span the zoom rectangle or pan, so a press has to come before
 * the drag.
 */
namespace IXRIRIO.IGfTV
{
   using System;
   using System.Drawing;
   using System.Collections;
   using System.Windows.Forms;
   using IXRIRIO.TurboDataSet;
   using IXRIRIO.DTMCommonTools;
   using IXRIRIO.ResourceManager;

   public partial class CIGfTVControl
   {
      /// <summary>
      /// Creates the chart with an empty layout: no graphs, one y-axis, x- and y-axis from 0 to 100.
      /// </summary>
      /// <param name="a_strModule">The module name used to find the resource path (cursors, language file).</param>
      public CIGfTVControl(string a_strModule)
      {
         m_strModule = a_strModule;
         if(m_rm == null)
            m_rm = new CLanguageResourceManager(CCommon.getResourcePath(m_strModule) + "IGfTV.xml");

         InitializeComponent();
         // Background erase is skipped and painting goes through a back buffer; Selectable lets
         // the Focus call in OnMouseDown take the focus.
         SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.DoubleBuffer | ControlStyles.Selectable, true);

         m_XLinePosArray = new ArrayList();
         m_nSelectedLine = -1;
         m_zoomInRect.Width = -1;
         m_LastzoomInRect.Width = -1;
         m_bEnableXLines = true;
         m_bToolTips = true;
         m_bValueTableAvailable = true;
         m_bLocked = true;

         m_ctrlZoomInCursor = loadCursor("ZoomIn");
         m_ctrlZoomInXCursor = loadCursor("ZoomInX");
         m_ctrlZoomInYCursor = loadCursor("ZoomInY");
         m_ctrlZoomOutCursor = loadCursor("ZoomOut");
         m_ctrlZoomOutXCursor = loadCursor("ZoomOutX");
         m_ctrlZoomOutYCursor = loadCursor("ZoomOutY");
         m_ctrlHandCursor = loadCursor("Hand");
         m_ctrlHandXCursor = loadCursor("HandX");
         m_ctrlHandYCursor = loadCursor("HandY");

         System.Resources.ResourceManager imageResources = new System.Resources.ResourceManager("IXRIRIO.IGfTV.Resources", typeof(CIGfTVControl).Assembly);
         m_ctrlLockedImage = (Image)imageResources.GetObject("locked");
         m_ctrlUnlockedImage = (Image)imageResources.GetObject("unlocked");
         setLockImage();

         CLayoutManager layoutManager = new CLayoutManager();
         Graphics graphics = CreateGraphics();
         // Distances are given in points and turned into pixels through the screen DPI: 4 points
         // at 96 DPI give 4*96/72 = 5.33 pixels.
         layoutManager.dist1 = new PointF(4.0f*graphics.DpiX/72.0f, 4.0f*graphics.DpiY/72.0f);
         layoutManager.arrowSize = new PointF(12.0f*graphics.DpiX/72.0f, 12.0f*graphics.DpiY/72.0f);
         layoutManager.drawPointSize = new PointF(6.0f*graphics.DpiX/72.0f, 6.0f*graphics.DpiY/72.0f);
         graphics.Dispose();
         // At a 10-point control font the small font is 8 points and the large one 12.5 points
         // bold.
         layoutManager.smallFont = new Font(Font.FontFamily, Font.Size*0.8f);
         layoutManager.normalFont = Font;
         layoutManager.largeFont = new Font(Font.FontFamily, Font.Size*1.25f, FontStyle.Bold);
         layoutManager.comment = new CComment("");
         layoutManager.graphName = new CGraphName("");
         layoutManager.XAxe = new CXAxe(0, 100, 0, 100, 1, "0");
         layoutManager.YAxes = new CYAxe[] { new CYAxe(0, 100, 0, 100, 1, "0") };
         layoutManager.graphs = new CGraph[0];
         layoutManager.scrollBarX = m_ctrlXScrollBar;
         m_LayoutManager = layoutManager;

         initFunctionControls();
         setLanguage(m_rm.getLanguage());
      }

      /// <summary>
      /// Fills the value table: the x-values of all graphs in column 0, one column per graph with its y-values.
      /// </summary>
      private void updateDataTable()
      {
         CTurboDataTable table = new CTurboDataTable("table");
         // The pilcrow is the line-break mark CStringExGDI splits on, so it becomes a space in the
         // one-line column header.
         table.addColumn(m_LayoutManager.XAxe.getNameString().Replace('\x00b6', ' '));
         // Keyed by x value, so rows come out in ascending x and points of different graphs at the
         // same x share one row.
         System.Collections.SortedList rows = new System.Collections.SortedList();
         for(int loop = 0; loop < m_LayoutManager.graphs.Length; loop++)
         {
            CGraph graph = m_LayoutManager.graphs[loop];
            table.addColumn(graph.name.Replace('\x00b6', ' '));
            // Cells go to column loop+1 because column 0 holds x. Graph 0 with points at x 1 and 2
            // and graph 1 with one at x 2 give a row for 1 with graph 1 blank and a row for 2 with
            // both filled; a second point of one graph at the same x overwrites the first.
            foreach(CGraphPoint point in graph.points)
            {
               if(!point.bVisible)
                  continue;
               if(!rows.ContainsKey(point.X))
               {
                  // One cell for x plus one per graph, the graph cells empty, so a graph without a
                  // point at this x shows a blank.
                  string[] row = new string[m_LayoutManager.graphs.Length + 1];
                  for(int column = 1; column < row.Length; column++)
                     row[column] = "";
                  row[0] = m_LayoutManager.XAxe.getPrintNumberString(point.X);
                  rows.Add(point.X, row);
               }
               ((string[])rows[point.X])[loop + 1] = graph.YAxe.getPrintNumberString(point.Y);
            }
         }
         foreach(string[] row in rows.Values)
            table.addRow(row);
         m_ctrlGridControl.dataTable = table;
         m_ctrlGridControl.calcacuteAllFittingColumnWidths(60, 600);
      }

      /// <summary>
      /// Handles the pressing of the left mouse button: presses a legend item, starts the zoom rectangle, 
      /// or selects (or with no line there sets) an x-line.
      /// </summary>
      /// <param name="e">Transfer arguments.</param>
      protected override void OnMouseDown(MouseEventArgs e)
      {
         base.OnMouseDown(e);
         if(m_bValueTableMode || e.Button != MouseButtons.Left)
            return;
         Focus();
         m_MouseDownPos = new Point(e.X, e.Y);
         // Resetting the last position makes the first drag delta count from the press point.
         m_lastMousePos = m_MouseDownPos;
         m_zoomInRect.Width = -1;
         // OnMouseMove ignores every left drag while m_bEscape is set, so each press clears it.
         m_bEscape = false;
         if(m_LayoutManager.enableLegendButtons)
         {
            for(int loop = 0; loop < m_LayoutManager.legendItems.Length; loop++)
            {
               CLegendItem item = m_LayoutManager.legendItems[loop];
               if(!item.rect.Contains(e.X, e.Y))
                  continue;
               // OnMouseMove ignores left drags while pressedLegendNr is 0 or more, and the return
               // keeps this press from also touching an x-line.
               m_LayoutManager.pressedLegendNr = loop;
               item.style = TLegendBorderStyle.Sunken;
               Graphics graphics = CreateGraphics();
               // Item painting measures and draws text through currentStringExGDI, so it is
               // pointed at a CStringExGDI on this temporary Graphics first.
               m_LayoutManager.currentStringExGDI = new CStringExGDI(graphics);
               item.paint(graphics, m_LayoutManager, false);
               graphics.Dispose();
               return;
            }
         }
         if(m_ctrlSelectRadioButton.Checked && m_bEnableXLines && m_LayoutManager.graphRect.Contains(e.X, e.Y))
         {
            // When getXLineNr gives a negative number, a new x-line is added at the clicked value
            // and selected, so the drag that follows moves it.
            m_nSelectedLine = getXLineNr(e.X, e.Y);
            if(m_nSelectedLine < 0)
            {
               m_XLinePosArray.Add(m_LayoutManager.XAxe.convertScreenXToValueX(e.X));
               m_nSelectedLine = m_XLinePosArray.Count - 1;
            }
            m_bLineRepaint = true;
            invalidateNow();
         }
      }

      /// <summary>
      /// Handles the mouse move: without a button it sets cursor, tooltip and the highlighted legend item;
      /// with the left button it moves the selected x-line (out of the graph area removes it), spans the zoom
      /// rectangle, or pans the graph area or a single axis.
      /// </summary>
      /// <param name="e">Transfer arguments.</param>
      protected override void OnMouseMove(MouseEventArgs e)
      {
         base.OnMouseMove(e);
         if(m_bValueTableMode)
            return;
         // Deltas are taken and the last position updated before any return, so hover moves do not
         // pile up into the next drag: a move from x 100 to 104 gives nMoveX 4.
         int nMoveX = e.X - m_lastMousePos.X;
         int nMoveY = e.Y - m_lastMousePos.Y;
         m_lastMousePos = new Point(e.X, e.Y);
         if(e.Button != MouseButtons.Left)
         {
            selectCurrentMouseCursorAndTooltip(e);
            if(!m_LayoutManager.enableLegendButtons)
               return;
            for(int loop = 0; loop < m_LayoutManager.legendItems.Length; loop++)
            {
               CLegendItem item = m_LayoutManager.legendItems[loop];
               TLegendBorderStyle style = item.rect.Contains(e.X, e.Y) ? TLegendBorderStyle.HighLight : TLegendBorderStyle.Raised;
               if(item.style == style)
                  continue;
               item.style = style;
               Graphics graphics = CreateGraphics();
               m_LayoutManager.currentStringExGDI = new CStringExGDI(graphics);
               item.paint(graphics, m_LayoutManager, false);
               graphics.Dispose();
            }
            return;
         }
         if(m_LayoutManager.pressedLegendNr >= 0 || m_bEscape)
            return;
         if(m_nSelectedLine >= 0)
         {
            // Only x is tested, with the graph area's top as y, so dragging the line sideways out
            // of the area deletes it and clears the selection. Positions are stored as axis
            // values, so a line keeps its value under zoom and pan.
            if(m_LayoutManager.graphRect.Contains(e.X, m_LayoutManager.graphRect.Top))
            {
               m_XLinePosArray[m_nSelectedLine] = m_LayoutManager.XAxe.convertScreenXToValueX(e.X);
            }
            else
            {
               m_XLinePosArray.RemoveAt(m_nSelectedLine);
               m_nSelectedLine = -1;
            }
            m_bLineRepaint = true;
            invalidateNow();
            return;
         }
         if(m_LayoutManager.graphRect.Contains(m_MouseDownPos.X, m_MouseDownPos.Y))
         {
            if(m_ctrlZoomInRadioButton.Checked)
            {
               // Moves under 3 pixels in both directions, such as from (50,50) to (52,49), do not
               // yet open a zoom rectangle.
               if(Math.Abs(e.X - m_MouseDownPos.X) < 3 && Math.Abs(e.Y - m_MouseDownPos.Y) < 3)
                  return;
               Rectangle rect = new Rectangle(m_MouseDownPos.X, m_MouseDownPos.Y, e.X - m_MouseDownPos.X, e.Y - m_MouseDownPos.Y);
               normalizeRect(ref rect);
               m_zoomInRect = Rectangle.Intersect(rect, Rectangle.Round(m_LayoutManager.graphRect));
               drawZoomRect();
            }
            if(m_ctrlPanRadioButton.Checked)
            {
               scrollX(nMoveX);
               scrollY(null, nMoveY);
               m_bPreview = true;
               calculateLayout(false);
               invalidateNow();
            }
            return;
         }
         if(!m_ctrlPanRadioButton.Checked && !m_ctrlSelectRadioButton.Checked)
            return;
         RectangleF rectX = m_LayoutManager.XAxe.rect;
         // Cuts the strip off where the arrow starts: Left 40, Right 400 and innerTop 360 give
         // width 320. The press must also lie within 5 pixels of the axis line.
         rectX.Width -= rectX.Right - m_LayoutManager.XAxe.innerTop;
         if(rectX.Contains(m_MouseDownPos.X, m_MouseDownPos.Y) && Math.Abs(m_MouseDownPos.Y - m_LayoutManager.XAxe.middle) < 5)
         {
            scrollX(nMoveX);
            m_bPreview = true;
            calculateLayout(false);
            invalidateNow();
         }
         foreach(CYAxe axe in m_LayoutManager.YAxes)
         {
            RectangleF rectY = axe.rect;
            // Moves the top down by innerTop and shortens the height by the same amount, so the
            // bottom stays. Every y-axis whose strip and 5-pixel band hold the press is scrolled.
            rectY.Height -= axe.innerTop;
            rectY.Y += axe.innerTop;
            if(rectY.Contains(m_MouseDownPos.X, m_MouseDownPos.Y) && Math.Abs(m_MouseDownPos.X - axe.middle) < 5)
            {
               scrollY(axe, nMoveY);
               m_bPreview = true;
               calculateLayout(false);
               invalidateNow();
            }
         }
      }
   }
}
