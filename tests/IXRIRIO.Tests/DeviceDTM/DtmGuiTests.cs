/*
 * Tests that drive device drivers' GUIs through a frame and check both the shown controls and the
 * frame's event log. Open starts the driver on the frame, opens the GUI for a function and pumps
 * the message queue. Edit then plays the user: it selects a row of the "parameters" list, writes
 * into the "editor" box and sends Enter. Online cases attach a simulated device over a channel
 * built from the driver's Device.xml and wait on the frame's events until the transfer has ended.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using FdtFrame;
using IXRIRIO.IGfTV;
using Jigfdt.Fdt100;
using MIDETRA.DTM.DeviceDTM.Business;
using Xunit;
using Dtm002 = IXRIRIO.CDTM3738_50.CDTM3738_50;
using Dtm003 = IXRIRIO.CDTM373x_5_rev3.CDTM373x_5_rev3;

namespace IXRIRIO.Tests.DeviceDTM
{
    /// <summary>
    /// Classes in the "WinForms" collection are not run in parallel with each other by xUnit,
    /// because they share the UI thread's message loop and real forms.
    /// </summary>
    [Collection("WinForms")]
    public class DtmGuiTests
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so each test starts with a fresh frame and an
        /// empty Events log.
        /// </summary>
        private readonly CFrame m_Frame = new CFrame(null);

        /// <summary>The driver started by the frame, its GUI for the function opened in the frame's window.</summary>
        private Form Open(CDeviceDtm aDtm, string aFunctionId = "1")
        {
            // Start must succeed first, since the GUI is opened for a started driver under this
            // tag and role.
            Assert.True(m_Frame.Start(aDtm, "TAG1", "planningEngineer"));
            Form form = m_Frame.OpenGui(aDtm, aFunctionId);
            // Find returns the first logged event that ends in "-> True", so the OpenGui call must
            // be the first successful call after Start; a null result fails Contains.
            Assert.Contains("OpenGui(", m_Frame.Events.Find(e => e.EndsWith("-> True")));
            form.Show();
            // Pumping the queue lets the shown form create and lay out its controls before the
            // tests look them up.
            Application.DoEvents();
            return form;
        }

        private static T Find<T>(Control aParent, string aName) where T : Control
        {
            // Searches all nested children; a missing name throws on index 0 and a control of
            // another type throws on the cast.
            return (T)aParent.Controls.Find(aName, true)[0];
        }

        private static ListViewItem Row(Form aForm, string aLabel)
        {
            // Matches the label in the first column; null means the parameter is not listed, which
            // the hidden-parameter test relies on.
            foreach (ListViewItem item in Find<ListView>(aForm, "parameters").Items)
                if (item.Text == aLabel)
                    return item;
            return null;
        }

        /// <summary>Selects the parameter's row, types the text into the editor and presses Enter.</summary>
        private static void Edit(Form aForm, string aLabel, string aText)
        {
            // Throws if the label is not listed; the tests read the editor's ReadOnly after
            // selecting, so selection is what loads the parameter into the editor.
            Row(aForm, aLabel).Selected = true;
            TextBox editor = Find<TextBox>(aForm, "editor");
            editor.Text = aText;
            // OnKeyDown is protected, so reflection raises KeyDown with Enter on the editor
            // directly, with no need for keyboard focus.
            typeof(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(editor, new object[] { new KeyEventArgs(Keys.Enter) });
        }

        [Fact]
        public void EditRunsTheRulesAndTheViewShowsTheirResult()
        {
            Form form = Open(new Dtm002());
            Edit(form, "Travel factor", "2");
            // Setting the factor must make the rules recompute the dependent Travel value, which
            // the second column shows.
            Assert.Equal("30", Row(form, "Travel").SubItems[1].Text);
            Edit(form, "Servo mode (0 = off)", "0");
            // Servo mode 0 turns Dead band off: the row is greyed, and on selection the editor
            // refuses input.
            Assert.Equal(SystemColors.GrayText, Row(form, "Dead band").ForeColor);
            Row(form, "Dead band").Selected = true;
            Assert.True(Find<TextBox>(form, "editor").ReadOnly);
            form.Close();
        }

        [Fact]
        public void RuleFlagsShowHiddenParametersReadOnly()
        {
            Form form = Open(new Dtm003());
            // Not listed until the priority rule shows it; once shown it is still read-only.
            Assert.Null(Row(form, "Limit curve low"));
            Edit(form, "Configuration priority", "3");
            Row(form, "Limit curve low").Selected = true;
            Assert.True(Find<TextBox>(form, "editor").ReadOnly);
            form.Close();
        }

        [Fact]
        public void InvalidEntryIsRefusedWithTheRuntimesMessage()
        {
            Form form = Open(new Dtm002());
            // An empty entry fails the runtime's check: the message goes out through the frame's
            // UserDialog, and the old value 0.5 stays in the view.
            Edit(form, "Dead band", "");
            Assert.Contains(m_Frame.Events, e => e.StartsWith("UserDialog(") && e.Contains("Invalid data format."));
            Assert.Equal("0.5", Row(form, "Dead band").SubItems[1].Text);
            form.Close();
        }

        [Fact]
        public void ReadAndWriteButtonsUploadAndDownload()
        {
            CDeviceDtm dtm = new Dtm002();
            Form form = Open(dtm);
            string description = Path.Combine(Path.Combine(dtm.InstallationPath, "CDTM3738_50"), "Device.xml");
            // The simulated device holds DEADBAND 2, so a successful read must replace the
            // driver's 0.5 with 2.
            CFdtChannel channel = new CFdtChannel(new CFFDevice(description, new Dictionary<string, string> { { "DEADBAND", "2" } }));
            Assert.True(((IDtm)dtm).SetCommunication(channel));
            // Remembering the log length makes WaitFor look only at events from this transfer on.
            int from = m_Frame.Events.Count;
            Find<Button>(form, "read").PerformClick();
            // The online state turning off marks the end of the transfer; success is then read
            // from the finish event.
            Assert.True(m_Frame.WaitFor("OnOnlineStateChanged(False)", from) && m_Frame.Events.Contains("OnUploadFinished(True)"));
            // The view is refreshed through the message queue after the upload, so it is pumped
            // before reading the row.
            Application.DoEvents();
            Assert.Equal("2", Row(form, "Dead band").SubItems[1].Text);
            Edit(form, "Dead band", "3.5");
            from = m_Frame.Events.Count;
            Find<Button>(form, "write").PerformClick();
            Assert.True(m_Frame.WaitFor("OnOnlineStateChanged(False)", from) && m_Frame.Events.Contains("OnDownloadFinished(True)"));
            // Cloned so that reversing does not change the device's store; the stored bytes are in
            // the opposite order to BitConverter's on a little-endian machine.
            byte[] stored = (byte[])channel.Device.Store[2031].Clone();
            Array.Reverse(stored);
            Assert.Equal(3.5f, BitConverter.ToSingle(stored, 0));
            form.Close();
        }

        private static TabPage Tab(Form aForm, string aTitle)
        {
            TabControl tabs = Find<TabControl>(aForm, "tabs");
            // First throws if no tab has this title; selecting the page and pumping lets its
            // controls be built before they are searched.
            tabs.SelectedTab = tabs.TabPages.Cast<TabPage>().First(page => page.Text == aTitle);
            Application.DoEvents();
            return tabs.SelectedTab;
        }

        [Theory]
        [InlineData(typeof(Dtm002), "Parameters|Feature selection|Partial stroke test interval")]
        [InlineData(typeof(Dtm003), "Parameters|Travel histogram|Pressure data logger|Characteristic|Characteristic in the device|Characteristic editor")]
        public void TheDescriptionsExternControlsOpenOnTabs(Type aDriver, string aTitles)
        {
            Form form = Open((CDeviceDtm)Activator.CreateInstance(aDriver));
            // Titles are compared in tab order, so the order of the extern controls matters as
            // well as their set.
            Assert.Equal(aTitles, string.Join("|", Find<TabControl>(form, "tabs").TabPages.Cast<TabPage>().Select(page => page.Text)));
            Assert.DoesNotContain(m_Frame.Events, e => e.StartsWith("OnErrorMessage"));
            form.Close();
        }

        [Theory]
        [InlineData("Travel histogram", 0, 0, 5)]
        [InlineData("Pressure data logger", 1, 99, 50)]
        [InlineData("Characteristic in the device", 0, 5, 42)]
        public void ChartsReadFromTheDevice(string aTitle, int aGraph, int aPoint, double aY)
        {
            CDeviceDtm dtm = new Dtm003();
            Form form = Open(dtm);
            string description = Path.Combine(Path.Combine(dtm.InstallationPath, "CDTM373x_5_rev3"), "Device.xml");
            Assert.True(((IDtm)dtm).SetCommunication(new CFdtChannel(new CFFDevice(description, new Dictionary<string, string> { { "CHAR_Y5", "42" } }))));
            // The chart is the first control in the first control of the tab page.
            CIGfTVControl chart = (CIGfTVControl)Tab(form, aTitle).Controls[0].Controls[0];
            ((Button)chart.Controls.Find("m_ctrlReadButton", true)[0]).PerformClick();
            CGraph graph = chart.layoutManager.graphs[aGraph];
            // Polls for up to 20 seconds, pumping messages, until the graph holds the point at
            // index aPoint; on timeout the assert below fails.
            for (DateTime end = DateTime.Now.AddSeconds(20); graph.points.Count <= aPoint && DateTime.Now < end; Application.DoEvents())
                System.Threading.Thread.Sleep(5);
            // Compared to three decimal places.
            Assert.Equal(aY, ((CGraphPoint)graph.points[aPoint]).Y, 3);
            form.Close();
        }

        [Fact]
        public void ExternEditorAndParameterViewFollowEachOther()
        {
            Form form = Open(new Dtm002());
            TabPage page = Tab(form, "Feature selection");
            // OnClick is protected, so it is raised by reflection on the page's control named "2";
            // the parameter view must then show the feature value it implies.
            typeof(Control).GetMethod("OnClick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(page.Controls.Find("2", true)[0], new object[] { EventArgs.Empty });
            Assert.Equal("6", Row(form, "Feature selection").SubItems[1].Text);
            // The other way round: editing the parameter must update the extern control's check
            // boxes.
            Edit(form, "Feature selection", "4");
            Assert.False(((CheckBox)page.Controls.Find("1", true)[0]).Checked);
            form.Close();
        }

        [Fact]
        public void LanguageSwitchReachesTheExternControls()
        {
            CDeviceDtm dtm = new Dtm002();
            Form form = Open(dtm);
            Control hours = Tab(form, "Partial stroke test interval").Controls.Find("m_ctrlHoursLabel", true)[0];
            // Changing the language must reach labels inside extern controls that are already
            // shown; 1033 is set again at the end.
            Assert.True(((IDtm)dtm).SetLanguage(1031));
            Application.DoEvents();
            Assert.Equal("Stunden", hours.Text);
            Assert.True(((IDtm)dtm).SetLanguage(1033));
            form.Close();
        }

        [Fact]
        public void ReleaseClosesTheGuiThroughTheFrame()
        {
            CDeviceDtm dtm = new Dtm003();
            Form form = Open(dtm);
            Assert.True(((IDtm)dtm).PrepareToRelease());
            // Waits from the start of the log, since release is the last action of the test.
            Assert.True(m_Frame.WaitFor("OnPreparedToRelease", 0));
            List<string> events = m_Frame.Events;
            int request = events.FindIndex(e => e.StartsWith("CloseActiveXControlRequest("));
            int closed = events.FindIndex(e => e.StartsWith("OnApplicationClosed("));
            // FindIndex returns -1 for a missing event; with request >= 0, the order checks force
            // all three events to exist: close request, then application closed, then prepared to
            // release.
            Assert.True(request >= 0 && request < closed && closed < events.FindIndex(e => e.StartsWith("OnPreparedToRelease")));
            Assert.Null(m_Frame.GuiWindow);
            Assert.True(form.IsDisposed || !form.Visible);
        }
    }
}
