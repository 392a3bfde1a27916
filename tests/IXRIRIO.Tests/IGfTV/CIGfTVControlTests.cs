/*
 * Tests of the chart control, each on a fixed 800 by 500 form holding two line graphs. Pressure
 * sits on a 0 to 10 y-axis with a grid, and Set point on a 0 to 100 y-axis, both over a 0 to 100
 * travel axis. The tool radio buttons and buttons are found by name. Chart gives access to the
 * protected mouse handlers, and X and Y turn values into screen points through the axes. Each test
 * then checks axis ranges, x-lines, tables or pixels. The layout is calculated once in the
 * constructor, and a test that changes axes recalculates it before it simulates input.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using IXRIRIO.IGfTV;
using IXRIRIO.TurboDataSet;
using Xunit;

namespace IXRIRIO.Tests.IGfTV
{
    // A chart of two line graphs on two y-axes, shown in a form; the simulated mouse calls the chart's own handlers.
    [Collection("WinForms")]
    public class CIGfTVControlTests : IDisposable
    {
        private class Chart : CIGfTVControl
        {
            public Chart() : base("IGfTVTests") { }
            /// <summary>
            /// Screen coordinates are rounded to whole pixels because MouseEventArgs holds
            /// integers.
            /// </summary>
            public void Mouse(string a_strWhat, double x, double y)
            {
                MouseEventArgs e = new MouseEventArgs(MouseButtons.Left, 1, (int)Math.Round(x), (int)Math.Round(y), 0);
                switch (a_strWhat)
                {
                    case "down": OnMouseDown(e); break;
                    case "move": OnMouseMove(e); break;
                    case "up": OnMouseUp(e); break;
                }
            }
            public void Click(double x, double y) { Mouse("down", x, y); Mouse("up", x, y); }
            /// <summary>
            /// A single move between press and release; the handlers must react to the end point
            /// alone, not to a path.
            /// </summary>
            public void Drag(double x0, double y0, double x1, double y1) { Mouse("down", x0, y0); Mouse("move", x1, y1); Mouse("up", x1, y1); }
        }

        private readonly Form m_form = new Form { StartPosition = FormStartPosition.Manual, Location = new Point(0, 0), ClientSize = new Size(800, 500) };
        private readonly Chart m_chart = new Chart { Dock = DockStyle.Fill };
        private readonly CLayoutManager m_lm;
        private readonly CLineGraph m_graph = new CLineGraph { name = "Pressure", shortName = "p", color = Color.Blue, drawPointStyle = TDrawPointStyles.Square };
        private readonly CLineGraph m_graph2 = new CLineGraph { name = "Set point", shortName = "sp", color = Color.Red };

        public CIGfTVControlTests()
        {
            m_lm = m_chart.layoutManager;
            m_lm.graphName = new CGraphName("Signature");
            m_lm.comment = new CComment("a comment");
            m_lm.XAxe = new CXAxe(0, 100, 0, 100, 1, "0") { name = "Travel", unit = "%" };
            m_lm.YAxes = new CYAxe[] { new CYAxe(0, 10, 0, 10, 0.01, "0.00") { name = "p" }, new CYAxe(0, 100, 0, 100, 1, "0") { name = "w" } };
            m_lm.grids = new CGrid[] { new CGrid { YAxe = m_lm.YAxes[0] } };
            m_graph.YAxe = m_lm.YAxes[0];
            m_graph2.YAxe = m_lm.YAxes[1];
            m_graph.points.AddRange(new[] { new CGraphPoint(20, 2), new CGraphPoint(40, 6), new CGraphPoint(60, 4) });
            m_graph2.points.AddRange(new[] { new CGraphPoint(20, 10), new CGraphPoint(30, 90) });
            m_lm.graphs = new CGraph[] { m_graph, m_graph2 };
            m_form.Controls.Add(m_chart);
            m_form.Show();
            // Calculated after Show, so the layout uses the form's real client size.
            m_chart.calculateLayout(true);
            Application.DoEvents();
        }

        public void Dispose()
        {
            m_form.Dispose();
        }

        private T Find<T>(string a_strName) where T : Control
        {
            return (T)m_chart.Controls.Find(a_strName, true)[0];
        }

        /// <summary>
        /// Values on the x-axis in screen pixels, from the current layout; a zoom or pan changes
        /// the result.
        /// </summary>
        private float X(double a_fX) { return m_lm.XAxe.convertValueXToScreenX(a_fX); }
        /// <summary>
        /// Always through the first y-axis, so Y gives Pressure's scale and not that of Set point.
        /// </summary>
        private float Y(double a_fY) { return m_lm.YAxes[0].convertValueYToScreenY(a_fY); }
        private PointF Center { get { RectangleF r = m_lm.graphRect; return new PointF(r.Left + r.Width / 2, r.Top + r.Height / 2); } }

        [Fact]
        public void LaysOutAxesLegendAndDrawsTheGraphs()
        {
            RectangleF g = m_lm.graphRect;
            // The plot area is framed by the axes' middle lines: the left y-axis on the left, the
            // right one on the right and the x-axis below.
            Assert.Equal(m_lm.YAxes[0].middle, g.Left);
            Assert.Equal(m_lm.YAxes[1].middle, g.Right, 3);
            Assert.Equal(m_lm.XAxe.middle, g.Bottom, 3);
            Assert.Equal(g.Left, X(0), 3);
            Assert.Equal(g.Right, X(100), 3);
            Assert.True(m_lm.legendItems[1].rect.Bottom < m_lm.comment.rect.Top);
            Assert.True(m_lm.YAxes[1].rect.Right <= m_lm.legendRect.Left);

            Bitmap bmp = new Bitmap(m_chart.Width, m_chart.Height);
            m_chart.DrawToBitmap(bmp, new Rectangle(Point.Empty, bmp.Size));
            // Pressure's point (40, 6) is drawn in the graph's blue, so the pixel there must be
            // blue.
            Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel((int)X(40), (int)Y(6)).ToArgb());
        }

        [Fact]
        public void ClickZoomsInAroundThePointAndOut()
        {
            Find<RadioButton>("m_ctrlZoomInRadioButton").Checked = true;
            // Zoom-in halves the x-range around the clicked value: 100 becomes 50 and the view
            // runs from 30 - 25 = 5. Both y-axes halve too, 10 to 5 and 100 to 50.
            m_chart.Click(X(30), Y(4));
            Assert.Equal(50, m_lm.XAxe.currentRange, 6);
            Assert.Equal(30 - 25, m_lm.XAxe.currentMin, 0);
            Assert.Equal(5, m_lm.YAxes[0].currentRange, 6);
            Assert.Equal(50, m_lm.YAxes[1].currentRange, 6);

            Find<RadioButton>("m_ctrlZoomOutRadioButton").Checked = true;
            // Zooming out at the centre doubles the ranges back to 100 and 10.
            m_chart.Click(Center.X, Center.Y);
            Assert.Equal(100, m_lm.XAxe.currentRange, 6);
            Assert.Equal(10, m_lm.YAxes[0].currentRange, 6);
        }

        [Fact]
        public void DraggedRectangleZoomsIntoIt()
        {
            Find<RadioButton>("m_ctrlZoomInRadioButton").Checked = true;
            // The dragged rectangle from (20, 8) to (60, 2) becomes the view: x from 20 over 40, y
            // from 2 over 6, whatever the drag direction.
            m_chart.Drag(X(20), Y(8), X(60), Y(2));
            Assert.Equal(20, m_lm.XAxe.currentMin, 0);
            Assert.Equal(40, m_lm.XAxe.currentRange, 0);
            Assert.Equal(2, m_lm.YAxes[0].currentMin, 1);
            Assert.Equal(6, m_lm.YAxes[0].currentRange, 1);
        }

        [Fact]
        public void PanDragMovesTheVisibleRange()
        {
            m_lm.XAxe.currentRange = 50;
            m_chart.calculateLayout(false);
            // Pan is the tool that is checked when no other is chosen.
            Assert.True(Find<RadioButton>("m_ctrlPanRadioButton").Checked);
            // Dragging the content 20 units to the left moves the view's start from 0 to 20; the
            // range of 50 stays.
            m_chart.Drag(X(40), Center.Y, X(20), Center.Y);
            Assert.Equal(20, m_lm.XAxe.currentMin, 0);
            Assert.Equal(50, m_lm.XAxe.currentRange, 6);
        }

        [Fact]
        public void FitToSizeShowsAllPointsAndOneToOneTheDefaults()
        {
            Find<Button>("m_ctrlFitToSizeButton").PerformClick();
            // The x-view spans the points of both graphs, 20 to 60. Pressure's values 2 to 6
            // (range 4) get 10%: a range of 4.4, starting 0.2 below 2.
            Assert.Equal(20, m_lm.XAxe.currentMin, 6);
            Assert.Equal(40, m_lm.XAxe.currentRange, 6);
            Assert.Equal(2 - 0.2, m_lm.YAxes[0].currentMin, 6);
            Assert.Equal(4 * 1.1, m_lm.YAxes[0].currentRange, 6);

            Find<Button>("m_ctrlZoom11Button").PerformClick();
            // One-to-one sets the axes back to their full ranges.
            Assert.Equal(0, m_lm.XAxe.currentMin);
            Assert.Equal(100, m_lm.XAxe.currentRange);
            Assert.Equal(10, m_lm.YAxes[0].currentRange);
        }

        [Fact]
        public void LockedYAxesZoomTogetherUnlockedAlone()
        {
            Find<RadioButton>("m_ctrlZoomInRadioButton").Checked = true;
            Assert.True(m_chart.YLocked);
            // A click just left of the first y-axis's middle line is on the axis and not in the
            // plot, so only y zooms; while locked, both y-axes halve and x stays at 100.
            m_chart.Click(m_lm.YAxes[0].middle - 2, Center.Y);
            Assert.Equal(5, m_lm.YAxes[0].currentRange, 6);
            Assert.Equal(50, m_lm.YAxes[1].currentRange, 6);
            Assert.Equal(100, m_lm.XAxe.currentRange);

            // Set before the lock button is pressed, so that the button can unlock the y-axes.
            m_chart.unlockYAvailable = true;
            Find<Button>("m_ctrlLockButton").PerformClick();
            Assert.False(m_chart.YLocked);
            m_chart.Click(m_lm.YAxes[0].middle - 2, Center.Y);
            // Unlocked, only the clicked axis halves again, from 5 to 2.5; the second stays at 50.
            Assert.Equal(2.5, m_lm.YAxes[0].currentRange, 6);
            Assert.Equal(50, m_lm.YAxes[1].currentRange, 6);
        }

        [Fact]
        public void SelectToolSetsMovesAndRemovesXLines()
        {
            Find<RadioButton>("m_ctrlSelectRadioButton").Checked = true;
            // With the select tool, a click in the plot sets an x-line at the clicked value.
            m_chart.Click(X(50), Center.Y);
            Assert.Single(m_chart.XLines);
            Assert.Equal(50, (double)m_chart.XLines[0], 0);

            // Dragging an existing line moves it rather than adding one.
            m_chart.Drag(X(50), Center.Y, X(70), Center.Y);
            Assert.Single(m_chart.XLines);
            Assert.Equal(70, (double)m_chart.XLines[0], 0);

            // Dropping the line left of the plot area removes it.
            m_chart.Drag(X(70), Center.Y, m_lm.graphRect.Left - 10, Center.Y);
            Assert.Empty(m_chart.XLines);
        }

        [Fact]
        public void ValueTableHoldsXAndOneColumnPerGraphAndExports()
        {
            Find<Button>("m_ctrlValuesButton").PerformClick();
            CTurboDataTable table = m_chart.getDataTable();
            // The first column is the x-axis name with its unit in brackets, then one column per
            // graph, named by the graph's full name.
            Assert.Equal(new[] { "Travel[%]", "Pressure", "Set point" }, new[] { table.getColumnName(0), table.getColumnName(1), table.getColumnName(2) });
            // Values are formatted by the graph's y-axis: "0.00" gives 2.00 for Pressure, "0"
            // gives 10 for Set point.
            Assert.Equal(new[] { "20", "2.00", "10" }, table.getRow(0));
            // Rows are the x-values of all graphs together (20, 30, 40, 60), so row 2 is x = 40,
            // where Set point has no point and its cell is empty.
            Assert.Equal(new[] { "40", "6.00", "" }, table.getRow(2));

            string file = Path.GetTempFileName();
            Invoke("exportToCsv", file, '\t');
            // The CSV starts with the comment, padded by a tab for each further column, followed
            // by the header and the rows.
            Assert.Equal(new[] { "a comment\t\t", "Travel[%]\tPressure\tSet point", "20\t2.00\t10" }, File.ReadAllLines(file).Take(3).ToArray());
            Invoke("exportToXml", file);
            CTurboDataSet set = new CTurboDataSet();
            set.readXml(file, false);
            // In the XML file the table is named after the comment, and the graph columns use the
            // short names, while the in-memory table keeps the full names.
            Assert.Equal(new[] { "Travel[%]", "p", "sp" }, new[] { set.getTable("a comment").getColumnName(0), set.getTable("a comment").getColumnName(1), set.getTable("a comment").getColumnName(2) });
            Assert.Equal("Pressure", table.getColumnName(1));
            File.Delete(file);
        }

        private void Invoke(string a_strMethod, params object[] a_args)
        {
            // The export methods are not public, so they are called by reflection.
            typeof(CIGfTVControl).GetMethod(a_strMethod, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(m_chart, a_args);
        }

        [Fact]
        public void HistogramAxisNamesItsCategories()
        {
            CXFixedXAxe axe = new CXFixedXAxe(new[] { "low", "mid", "high" });
            axe.rangeStrings = true;
            m_lm.XAxe = axe;
            CBarGraph bars = new CBarGraph { name = "Count", YAxe = m_lm.YAxes[0] };
            // The fourth point is built with false as its third argument, and the table below
            // still holds only three rows.
            bars.points.AddRange(new[] { new CGraphPoint(0, 1), new CGraphPoint(1, 3), new CGraphPoint(2, 2), new CGraphPoint(3, 0, false) });
            m_lm.graphs = new CGraph[] { bars };
            m_chart.calculateLayout(false);
            // The scales are the category bounds 0 to 3, one more than the three categories.
            Assert.Equal(new double[] { 0, 1, 2, 3 }, axe.scales);
            // 1.7 lies between bounds 1 and 2, so it prints as the second category.
            Assert.Equal("mid", axe.getPrintNumberString(1.7));

            Find<Button>("m_ctrlValuesButton").PerformClick();
            CTurboDataTable table = m_chart.getDataTable();
            Assert.Equal(3, table.getRowCount());
            Assert.Equal(new[] { "high", "2.00" }, table.getRow(2));
        }

        [Fact]
        public void PrintDrawsIntoTheGraphicsAndKeepsTheScreenLayout()
        {
            PointF dist = m_lm.dist1;
            Bitmap bmp = new Bitmap(600, 400);
            using (Graphics g = Graphics.FromImage(bmp))
                m_chart.print(g, new RectangleF(0, 0, 600, 400));
            bool blue = false;
            for (int x = 0; x < 600 && !blue; x++)
                for (int y = 0; y < 400 && !blue; y++)
                    blue = bmp.GetPixel(x, y).ToArgb() == Color.Blue.ToArgb();
            Assert.True(blue);
            // Printing lays the chart out for the page; afterwards the margin, the function
            // control and the inner window must match the screen again.
            Assert.Equal(dist, m_lm.dist1);
            Assert.NotNull(m_lm.functionControl);
            Assert.Equal(m_chart.Width - 1, m_lm.innerWindowRect.Right + m_lm.dist1.X, 3);
        }

        [Fact]
        public void EnsureVisibleXFollowsLiveDataOnlyAtTheRightEnd()
        {
            m_lm.XAxe.currentMin = 50;
            m_lm.XAxe.currentRange = 50;
            m_chart.calculateLayout(false);
            // The view ends at 100, the end of the data, so it follows the new value 130:
            // absoluteMax becomes 130 and the view moves to 130 - 50 = 80.
            m_chart.ensureVisibleX(130, false);
            Assert.Equal(130, m_lm.XAxe.absoluteMax, 6);
            Assert.Equal(80, m_lm.XAxe.currentMin, 6);

            m_lm.XAxe.currentMin = 0;
            m_chart.calculateLayout(false);
            // Away from the right end, the axis still grows to 160 but the view stays at 0.
            m_chart.ensureVisibleX(160, false);
            Assert.Equal(160, m_lm.XAxe.absoluteMax, 6);
            Assert.Equal(0, m_lm.XAxe.currentMin);
        }

        [Fact]
        public void SetLanguageSwitchesTheTooltips()
        {
            // The tool tip is a private field, read by reflection.
            ToolTip tip = (ToolTip)typeof(CIGfTVControl).GetField("m_ctrlToolTip", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(m_chart);
            m_chart.setLanguage("deu");
            Assert.Equal("Werte", tip.GetToolTip(Find<Button>("m_ctrlValuesButton")));
            m_chart.setLanguage("eng");
            Assert.Equal("Values", tip.GetToolTip(Find<Button>("m_ctrlValuesButton")));
        }

        [Fact]
        public void LegendButtonOpensThePropertiesDialogAndAppliesIt()
        {
            m_lm.enableLegendButtons = true;
            m_chart.calculateLayout(false);
            // A click on a legend item opens the properties dialog modally, and Click does not
            // return until it closes. This timer ticks inside the dialog's message loop, edits the
            // dialog and closes it with OK.
            Timer timer = new Timer { Interval = 50 };
            timer.Tick += (s, e) =>
            {
                foreach (Form form in Application.OpenForms)
                {
                    if (!(form is CGraphPropertiesDlg)) continue;
                    // Stopped first, so that a later tick does not touch the dialog again.
                    timer.Stop();
                    ((CheckBox)form.Controls.Find("m_ctrlVisibleCheckBox", true)[0]).Checked = false;
                    ((ComboBox)form.Controls.Find("m_ctrlDashStyleComboBox", true)[0]).SelectedIndex = (int)TDashStyle.Dot;
                    form.DialogResult = DialogResult.OK;
                    break;
                }
            };
            timer.Start();
            RectangleF item = m_lm.legendItems[1].rect;
            m_chart.Click(item.Left + item.Width / 2, item.Top + item.Height / 2);
            timer.Dispose();
            // Only the clicked legend item's graph, Set point, takes the dialog's settings;
            // Pressure stays visible.
            Assert.False(m_graph2.visible);
            Assert.Equal(TDashStyle.Dot, m_graph2.dashStyle);
            Assert.True(m_graph.visible);
        }
    }
}
