/*
 * Builds each chart driver from a flat argument list, docks it in a real form and, where a read is
 * wanted, clicks its Read button so the fake device answers at once or when the test calls Answer.
 * Each test instance owns a fresh form, fake connection and environment. Where the chart should
 * read, the test sets the environment's Communication before the chart is made. The asserts look
 * at the graph points, the fake's call log, the messages the environment collected, the Read
 * button's state and a rough count of blue pixels in the drawn chart.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using IXRIRIO.DTM3730_X;
using IXRIRIO.IGfTV;
using IXRIRIO.Tests.DTMCommonTools;
using MIDETRA.DTM.PrivateFunctions;
using Xunit;

namespace IXRIRIO.Tests.DTM3730_X
{
    // The charts as a driver shows them: made from its argument list, read from the device with the Read button, drawn.
    [Collection("WinForms")]
    public class CChartTests : IDisposable
    {
        /// <summary>
        /// Manual placement at the screen corner with a fixed client size gives the docked chart a
        /// real, known area to lay out and draw into.
        /// </summary>
        private readonly Form m_form = new Form { StartPosition = FormStartPosition.Manual, Location = new Point(0, 0), ClientSize = new Size(700, 450) };
        private readonly CDeviceComm m_comm = new CDeviceComm();
        /// <summary>
        /// A new system tag per test instance, so no two tests show a chart under the same tag.
        /// </summary>
        private readonly CEnv m_env = new CEnv { SystemTag = "Chart" + Guid.NewGuid() };

        /// <summary>
        /// xUnit makes a new instance for each test and disposes it afterwards, so each test's
        /// form, with the chart docked in it, is released here.
        /// </summary>
        public void Dispose() { m_form.Dispose(); }

        /// <summary>Shows the chart in the form, presses Read when asked and returns the chart inside the scroll container.</summary>
        private CIGfTVControl show(IExternGUIControl a_gui, bool a_bRead)
        {
            a_gui.ExternControl.Dock = DockStyle.Fill;
            m_form.Controls.Add(a_gui.ExternControl);
            m_form.Show();
            // Relies on the chart being the first child of the control the driver hands out; the
            // cast throws if it is not.
            CIGfTVControl chart = (CIGfTVControl)a_gui.ExternControl.Controls[0];
            if (a_bRead)
                ((Button)chart.Controls.Find("m_ctrlReadButton", true)[0]).PerformClick();
            // Lets queued window messages run, so layout and painting are done before the caller
            // inspects the chart.
            Application.DoEvents();
            return chart;
        }

        private static int bluePixels(Control a_chart)
        {
            using (Bitmap bmp = new Bitmap(a_chart.Width, a_chart.Height))
            {
                a_chart.DrawToBitmap(bmp, new Rectangle(Point.Empty, bmp.Size));
                int n = 0;
                for (int x = 0; x < bmp.Width; x++)
                    for (int y = 0; y < bmp.Height; y++)
                        if (bmp.GetPixel(x, y).B - bmp.GetPixel(x, y).R > 100)
                            n++;
                return n;
            }
        }

        /// <summary>
        /// The y values of a graph's points in their stored order.
        /// </summary>
        private static double[] ys(CGraph a_graph) { return a_graph.points.Cast<CGraphPoint>().Select(p => p.Y).ToArray(); }

        // title, value table, x axis, one y axis, comment, legend, legend buttons, one grid
        private static readonly object[] s_xyLayout = { "Signature", 1, "Travel", "%", 0, 100, 0, 100, 1, "0",
            1, "p", "bar", 0, 10, 0, 10, 0.01, "0.0", "comment", 1, 1, 1, "LightGray", 0 };
        // one graph: names, y axis, colour, dash, points, tension
        private static readonly object[] s_xyGraph = { 1, "Pressure", "p", 0, "Blue", 0, 0, 0 };
        // x parameters, factor, x items X0..X4, y parameters, factor, y items Y0..Y4
        private static readonly object[] s_xyRead = { 0, 4, 1, 1.0, "X", 0, 4, 1, 0, 4, 1, 2.0, "Y", 0, 4, 1 };

        private void fillXY()
        {
            // X0..X4 become 0, 25, 50, 75, 100 and Y0..Y4 become 0..4.
            for (int i = 0; i < 5; i++) { m_comm.Device["X" + i] = 25 * i; m_comm.Device["Y" + i] = i; }
        }

        [Fact]
        public void LineXYSIFDrawsTheGivenPoints()
        {
            // After layout and graph come a point count of 3 and the pairs (0,1), (50,5), (100,9);
            // no communication is set and Read is not pressed, so only these given points can
            // appear.
            CArg[] args = CArg.of(s_xyLayout.Concat(s_xyGraph).Concat(new object[] { 3, 0, 1, 50, 5, 100, 9 }).ToArray());
            CIGfTVControl chart = show(CLineXYSIF.LineXYSIF(args, m_env), false);
            Assert.Equal(new double[] { 1, 5, 9 }, ys(chart.layoutManager.graphs[0]));
            Assert.True(bluePixels(chart) > 100);
        }

        [Fact]
        public void LineXYReplaceSIFReadsTheCurveFromTheDevice()
        {
            fillXY();
            m_env.Communication = m_comm;
            // With factor 1.0 for X and 2.0 for Y, the y values are twice Y0..Y4, 0 to 8, and the
            // last x is X4 = 100.
            CIGfTVControl chart = show(CLineXYReplaceSIF.LineXYReplaceSIF(CArg.of(s_xyLayout.Concat(s_xyGraph).Concat(s_xyRead).ToArray()), m_env), true);
            Assert.Equal(new double[] { 0, 2, 4, 6, 8 }, ys(chart.layoutManager.graphs[0]));
            Assert.Equal(100, ((CGraphPoint)chart.layoutManager.graphs[0].points[4]).X);
            Assert.True(bluePixels(chart) > 100);
        }

        [Fact]
        public void LineXYReplaceSIFHARTWritesBeforeReading()
        {
            fillXY();
            m_env.Communication = m_comm;
            object[] hard = { 1, "CurveSelect", "3" };
            // The leading 1, "CurveSelect", "3" is one hard parameter; the log shows it written
            // before a single group read of 10 items, five X and five Y.
            CIGfTVControl chart = show(CLineXYReplaceSIF_HART.LineXYReplaceSIF_HART(CArg.of(hard.Concat(s_xyLayout).Concat(s_xyGraph).Concat(s_xyRead).ToArray()), m_env), true);
            Assert.Equal(new[] { "write CurveSelect=3", "read 10" }, m_comm.Log);
            Assert.Equal(5, chart.layoutManager.graphs[0].points.Count);

            // no hard parameters: the curve is read at once
            m_comm.Log.Clear();
            // A leading 0 means no hard parameters, so the log holds only the read.
            chart = show(CLineXYReplaceSIF_HART.LineXYReplaceSIF_HART(CArg.of(new object[] { 0 }.Concat(s_xyLayout).Concat(s_xyGraph).Concat(s_xyRead).ToArray()), m_env), true);
            Assert.Equal(new[] { "read 10" }, m_comm.Log);
            Assert.Equal(5, chart.layoutManager.graphs[0].points.Count);
        }

        [Fact]
        public void LineXYReplaceSIFHARTTakesAnAnswerAfterTheCommunicationWentAway()
        {
            fillXY();
            // Hold keeps the group read pending, so the answer can be released after the
            // environment has changed.
            m_comm.Hold = true;
            m_env.Communication = m_comm;
            CArg[] args = CArg.of(new object[] { 1, "CurveSelect", "3" }.Concat(s_xyLayout).Concat(s_xyGraph).Concat(s_xyRead).ToArray());
            IExternGUIControl gui = CLineXYReplaceSIF_HART.LineXYReplaceSIF_HART(args, m_env);
            CIGfTVControl chart = show(gui, true);
            // The new environment keeps the system tag but has no communication.
            gui.UpdateDataToExternalControl(args, new CEnv { SystemTag = m_env.SystemTag });
            // Answer replays the held read through this fake's events; the chart is still expected
            // to take the five points, while Read is expected to stay disabled.
            m_comm.Answer();
            Assert.Equal(5, chart.layoutManager.graphs[0].points.Count);
            Assert.False(chart.Controls.Find("m_ctrlReadButton", true)[0].Enabled);
        }

        // title, value table, x axis, three classes, y axis, comment, legend, grid colour, grid x/y, bar graph
        private static object[] histogram(object a_items)
        {
            // The last element is the items argument: a name such as "H" stands for H0, H1, H2 and
            // a number such as 500 for 500, 501, 502, as the two histogram tests fill the device.
            return new object[] { "Histogram", 1, "Travel", "%", 3, "0-10", "10-20", "20-30", "Count", "", 0, 100, 0, 100, 1, "0",
                "comment", 1, "LightGray", 1, 1, "Bars", "b", "Blue", a_items };
        }

        [Fact]
        public void HistogrammReplaceSIFReadsTheClassesFromTheDevice()
        {
            m_comm.Device["H0"] = 10; m_comm.Device["H1"] = 40; m_comm.Device["H2"] = 25;
            m_env.Communication = m_comm;
            CIGfTVControl chart = show(CHistogrammReplaceSIF.HistogrammReplaceSIF(CArg.of(histogram("H")), m_env), true);
            // Three class counts followed by a 0 fourth point, together with a fixed x axis.
            Assert.Equal(new double[] { 10, 40, 25, 0 }, ys(chart.layoutManager.graphs[0]));
            Assert.IsType<CXFixedXAxe>(chart.layoutManager.XAxe);
            // Filled bars give far more blue than lines, hence the higher threshold of 1000.
            Assert.True(bluePixels(chart) > 1000);
        }

        [Fact]
        public void HistogrammReplaceSIFNumericReadsNumberedItems()
        {
            m_comm.Device["500"] = 3; m_comm.Device["501"] = 6; m_comm.Device["502"] = 9;
            m_env.Communication = m_comm;
            CIGfTVControl chart = show(CHistogrammReplaceSIFNumeric.HistogrammReplaceSIFNumeric(CArg.of(histogram(500)), m_env), true);
            Assert.Equal(new double[] { 3, 6, 9, 0 }, ys(chart.layoutManager.graphs[0]));
        }

        [Fact]
        public void FailedReadShowsTheDeviceMessageAndAllowsAnotherRead()
        {
            // Only H0 exists, so the fake delivers H0, then fails on H1 with "no answer for H1"
            // and never sends H2.
            m_comm.Device["H0"] = 10;
            m_env.Communication = m_comm;
            CIGfTVControl chart = show(CHistogrammReplaceSIF.HistogrammReplaceSIF(CArg.of(histogram("H")), m_env), true);
            Assert.Equal(new[] { "no answer for H1" }, m_env.Messages);
            Assert.Contains("abort", m_comm.Log);
            Assert.True(chart.Controls.Find("m_ctrlReadButton", true)[0].Enabled);
            // The graph is expected to keep no points at all, not even the H0 value delivered
            // before the failure.
            Assert.Empty(chart.layoutManager.graphs[0].points);
        }

        [Fact]
        public void ClosedHistogramTakesNoLaterAnswer()
        {
            // The device table is empty, so when the held read is released it fails on H0 and
            // raises the error event.
            m_comm.Hold = true;
            m_env.Communication = m_comm;
            IExternGUIControl gui = CHistogrammReplaceSIF.HistogrammReplaceSIF(CArg.of(histogram("H")), m_env);
            show(gui, true);
            gui.Close();
            m_comm.Answer();
            // An empty message list means the closed chart did not pass that error on.
            Assert.Empty(m_env.Messages);
        }

        // texts: title, x, w, e, y, start time, sampling time
        private static readonly object[] s_loggerTexts = { "Data logger", "Controlled variable", "Reference variable", "System deviation", "Manipulated variable", "Start", "Sampling" };

        [Fact]
        public void DataLoggerSIFHARTStartsTheLoggerAndShowsTheSamplesByTime()
        {
            // Ring buffer of 100 samples: T is 500 + (i + 30) % 100, so sample 70 has T 500 and
            // sample 69 the highest, 599.
            for (int i = 0; i < 100; i++)
            {
                m_comm.Device["T" + i] = 500 + (i + 30) % 100;     // ring buffer: the oldest sample is number 70
                m_comm.Device["X" + i] = i; m_comm.Device["W" + i] = 50; m_comm.Device["E" + i] = i - 50; m_comm.Device["Y" + i] = 2 * i;
            }
            m_comm.Device["TS"] = 5;
            m_env.Communication = m_comm;
            // One hard parameter, the seven texts, then item name and factor pairs for T, X, W, E,
            // Y and the sampling item TS.
            object[] args = new object[] { 1, "LoggerMode", "1" }.Concat(s_loggerTexts).Concat(new object[] {
                "T", 0.1, "X", 0.1, "W", 1, "E", 0.1, "Y", 1, "TS", 0.1 }).ToArray();
            CIGfTVControl chart = show(CDataLoggerSIF_HART.DataLoggerSIF_HART(CArg.of(args), m_env), true);
            CGraphPoint first = (CGraphPoint)chart.layoutManager.graphs[0].points[0];
            // Five series of 100 items plus TS make the single group read of 501 after the write.
            Assert.Equal(new[] { "write LoggerMode=1", "read 501" }, m_comm.Log);
            Assert.Equal(0, first.X);
            // The first point is the oldest sample, 70: time 0 relative to it and X70 = 70 ×
            // factor 0.1 = 7.
            Assert.Equal(7, first.Y, 6);
            Assert.Equal(100, chart.layoutManager.graphs[3].points.Count);
            Assert.Equal("Manipulated variable", chart.layoutManager.graphs[3].name);
            // The start of 50 s matches the oldest time stamp 500 × factor 0.1.
            Assert.StartsWith("Start 50 s, Sampling ", chart.layoutManager.comment.comment);
            Assert.True(bluePixels(chart) > 100);
        }

        [Fact]
        public void PressureDataLoggerSIFNumericShowsPressureInBar()
        {
            for (int i = 0; i < 100; i++)
            {
                m_comm.Device[(1000 + i).ToString()] = 500 + (i + 30) % 100;
                m_comm.Device[(2000 + i).ToString()] = i; m_comm.Device[(3000 + i).ToString()] = 50;
                m_comm.Device[(4000 + i).ToString()] = 0; m_comm.Device[(5000 + i).ToString()] = 50 * i;
            }
            m_env.Communication = m_comm;
            object[] args = s_loggerTexts.Concat(new object[] { 1000, 0.1, 2000, 1, 3000, 1, 4000, 1, 5000, 1, "6000", 1 }).ToArray();
            CIGfTVControl chart = show(CPressureDataLoggerSIFNumeric.PressureDataLoggerSIFNumeric(CArg.of(args), m_env), true);
            // The oldest sample, 70, holds 50 × 70 = 3500 in item 5070 and is expected as 3.5 with
            // unit bar.
            Assert.Equal(3.5, ((CGraphPoint)chart.layoutManager.graphs[3].points[0]).Y, 6);
            Assert.Equal("bar", chart.layoutManager.graphs[3].YAxe.unit);
            Assert.Equal("Start 50 s", chart.layoutManager.comment.comment);
        }
    }
}
