/*
 * Reads a device's data logger and plots it as four line graphs over time. The create parameters
 * set an item-id prefix and a conversion factor for t, x, w, e and y, plus an optional
 * sampling-time item. A click on the read button subscribes to the communication's events, builds
 * the item group and starts one async group read. Results collect in m_strCommItemsHash until
 * every item has a value; then the samples are converted, sorted by time, shifted so the earliest
 * lies at zero, and loaded into the graphs. Graph points and user settings are kept in static
 * tables keyed by getKeyTolken, so a later instance with the same key gets them back.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;

using MIDETRA.DTM.PrivateFunctions;
using IXRIRIO.DTMCommonTools;
using IXRIRIO.IGfTV;
using CGraphPoint = IXRIRIO.IGfTV.CGraphPoint;

namespace IXRIRIO.DTM3730_X
{
    /// <summary>
    /// Extern GUI for showing the data logger of the positioner: the last 100 samples of
    /// controlled variable x, reference variable w, system deviation e and manipulated variable y
    /// over the time t, read from the device.
    /// </summary>
    public class CDataLoggerSIF : CIGfTVControl, IExternGUIControl
    {
        /// <summary>
        /// Samples per variable: item ids are a header plus "0".."99", so a group holds 5 × 100 ids
        /// plus the optional sampling-time item.
        /// </summary>
        private const int c_nSampleCount = 100;

        private string m_strSystemTag;
        private IAppEnvironment m_appEnv = null;
        /// <summary>
        /// True from registerEvents until unregisterEvents; checkAppEnv leaves the read button
        /// disabled while it is set.
        /// </summary>
        private bool m_bReading = false;

        protected Button m_ctrlReadButton;
        protected ICommunication m_communication = null;
        /// <summary>
        /// Number of items in m_strCommItemsHash that have received their first value; the read is
        /// complete when it equals the table's count.
        /// </summary>
        protected int m_nReadCount = 0;
        /// <summary>
        /// Item id to read value, null until that item's first result arrives; rebuilt by
        /// makeCommunicationGroup for every read.
        /// </summary>
        protected Hashtable m_strCommItemsHash = new Hashtable();

        // start time of the logged samples (the samples are shown relative to it)
        protected double m_fT = 0;

        // communication ids: t, x, w, e, y are the headers of 100 items each
        private string m_strCommunicationT = "";
        private string m_strCommunicationX = "";
        private string m_strCommunicationW = "";
        private string m_strCommunicationE = "";
        private string m_strCommunicationY = "";
        /// <summary>
        /// Empty means no sampling-time item is added to the group and the comment shows only the
        /// start time.
        /// </summary>
        protected string m_strCommunicationSamplingTime = "";

        // convert factors to the physical unit
        protected double m_fConversionT = 1;
        protected double m_fConversionX = 1;
        protected double m_fConversionW = 1;
        protected double m_fConversionE = 1;
        protected double m_fConversionY = 1;
        protected double m_fConversionSamplingTime = 1;

        // language dependent texts of the comment
        private string m_strStartTimeText = "";
        private string m_strSamplingTimeText = "";

        protected string systemTag
        {
            get
            {
                return m_strSystemTag;
            }
            set
            {
                m_strSystemTag = value;
            }
        }

        /// <summary>
        /// The read button starts disabled and is enabled by checkAppEnv once a communication is
        /// known.
        /// </summary>
        public CDataLoggerSIF(string a_strModule) : base(a_strModule)
        {
            // create new button
            this.m_ctrlReadButton = new System.Windows.Forms.Button();

            // init new button
            this.m_ctrlReadButton.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.m_ctrlReadButton.Location = new System.Drawing.Point(0, 0);
            this.m_ctrlReadButton.Name = "m_ctrlReadButton";
            this.m_ctrlReadButton.Size = new System.Drawing.Size(30, 30);
            this.m_ctrlReadButton.TabIndex = 16;
            this.m_ctrlReadButton.TextAlign = System.Drawing.ContentAlignment.TopLeft;
            this.m_ctrlReadButton.Click += new System.EventHandler(this.m_ctrlReadButton_Click);
            this.m_ctrlReadButton.Image = Image.FromStream(Assembly.GetExecutingAssembly().GetManifestResourceStream("IXRIRIO.DTM3730_X.read.bmp"));
            this.m_ctrlReadButton.Enabled = false;

            // add
            this.m_ctrlButtonPanel.Controls.Add(this.m_ctrlReadButton);

            // dock
            this.m_ctrlReadButton.Dock = DockStyle.Left;
            // The panel grows by the button's width so that docking the button left takes no room
            // from the controls already in it.
            this.m_ctrlButtonPanel.Width += this.m_ctrlReadButton.Width;
        }

        /// <summary>
        /// The communication may raise this on another thread, so it re-posts itself to the UI
        /// thread first. It then stops the read, maps the response class to an icon (Warn and
        /// Information give Warning; Error and any other class give Error) and shows the text.
        /// </summary>
        private void communication_ErrorAsyncEvent(ICommunicationItemEventArgs a_args)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new CommunicationResultEventHandler(communication_ErrorAsyncEvent), new object[] { a_args });
                return;
            }
            // Aborting before unsubscribing stops the remaining requests of the group, so the
            // failed read is not completed in part.
            m_communication.abortAllAsync();
            unregisterEvents();

            MessageBoxIcon icon = MessageBoxIcon.Error;
            switch (a_args.ResponseCodeClass)
            {
                case TResponseCodeClass.Warn:
                case TResponseCodeClass.Information:
                    icon = MessageBoxIcon.Warning;
                    break;
                case TResponseCodeClass.Error:
                default:
                    icon = MessageBoxIcon.Error;
                    break;
            }
            m_appEnv.ShowMessage(a_args.ResponseCodeText, m_appEnv.VersionInformationName, MessageBoxButtons.OK,
                                 icon, MessageBoxDefaultButton.Button1);
            m_ctrlReadButton.Enabled = (m_communication != null);
        }

        /// <summary>
        /// Collects one result of the running group read and, once all items are in, rebuilds the
        /// four graphs.
        /// </summary>
        protected virtual void communication_ReadAsyncEvent(IReadItemEventArgs a_args)
        {
            if (this.IsDisposed) return;
            // Results for items outside the current group are dropped before any thread
            // marshalling, so other requests on the same communication cost nothing here.
            if (!m_strCommItemsHash.ContainsKey(a_args.Item)) return;
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new ReadResultEventHandler(communication_ReadAsyncEvent), new object[] { a_args });
                return;
            }
            // Only an item's first value is counted; a repeated result overwrites the value
            // without counting twice.
            if (m_strCommItemsHash[a_args.Item] == null) m_nReadCount++;
            m_strCommItemsHash[a_args.Item] = a_args.DoubleValue;

            // This is true only when every id in the group has a value, including the
            // sampling-time item when it is part of the group.
            if (m_nReadCount == m_strCommItemsHash.Count)
            {
                for (int j = 0; j < 4; j++)
                {
                    this.layoutManager.graphs[j].points.Clear();
                }

                // samples sorted by their time
                double[] fTimes = new double[c_nSampleCount];
                CGraphPoint[][] samples = new CGraphPoint[c_nSampleCount][];
                for (int i = 0; i < c_nSampleCount; i++)
                {
                    double fT = (double)m_strCommItemsHash[m_strCommunicationT + i.ToString()] * m_fConversionT;
                    samples[i] = new CGraphPoint[] {
                        new CGraphPoint(fT, (double)m_strCommItemsHash[m_strCommunicationX + i.ToString()] * m_fConversionX),
                        new CGraphPoint(fT, (double)m_strCommItemsHash[m_strCommunicationW + i.ToString()] * m_fConversionW),
                        new CGraphPoint(fT, (double)m_strCommItemsHash[m_strCommunicationE + i.ToString()] * m_fConversionE),
                        new CGraphPoint(fT, (double)m_strCommItemsHash[m_strCommunicationY + i.ToString()] * m_fConversionY) };
                    fTimes[i] = fT;
                }
                // Array.Sort reorders samples by the time keys. Example: raw times 50, 10, 30 with
                // factor 0.1 give 5, 1, 3, sorted to 1, 3, 5; m_fT becomes 1 and the points are
                // drawn at 0, 2 and 4 s.
                Array.Sort(fTimes, samples);
                m_fT = fTimes[0];

                for (int i = 0; i < c_nSampleCount; i++)
                {
                    for (int j = 0; j < 4; j++)
                    {
                        samples[i][j].X -= m_fT;
                        this.layoutManager.graphs[j].points.Add(samples[i][j]);
                    }
                }

                m_ctrlReadButton.Enabled = (m_communication != null);
                // Unsubscribing after the data are loaded allows the next click to subscribe again
                // without adding a second handler.
                unregisterEvents();

                // The time axis spans at least 20 s, and the first view shows half of it. Example:
                // the last sample 35 s after the first gives a range of 35 and a view of 0..17.5;
                // an 8 s span gives 20 and 0..10.
                double fEnd = Math.Max(fTimes[c_nSampleCount - 1] - m_fT, 20);
                this.layoutManager.XAxe.absoluteMin = 0;
                this.layoutManager.XAxe.absoluteRange = fEnd;
                this.layoutManager.XAxe.currentMin = 0;
                this.layoutManager.XAxe.currentRange = fEnd / 2;
                // Rebuilt after m_fT is set, so the comment shows the new start time and the
                // sampling time just read.
                initComment();
                calculateLayout(true);
                Invalidate();
            }
        }

        private void m_ctrlReadButton_Click(object a_sender, System.EventArgs a_eventArgs)
        {
            // start read
            startRead();
        }

        #region IExternGUIControl Members

        /// <summary>
        /// Settings are saved before disposing so that a later instance with the same key gets them
        /// back.
        /// </summary>
        bool IExternGUIControl.Close()
        {
            this.saveUserSettings();
            this.unregisterEvents();
            this.Visible = false;
            this.Dispose();
            return true;
        }
        Control IExternGUIControl.ExternControl
        {
            get
            {
                return this;
            }
        }
        public bool Locked
        {
            get { return false; }
            set { }
        }
        void IExternGUIControl.SetLanguage(string a_strLanguage)
        {
            setLanguage(a_strLanguage);
        }
        void IExternGUIControl.UpdateDataFromExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env)
        {
            return;
        }
        /// <summary>
        /// The order matters. Settings are saved under the old key before the parameters change the
        /// title and graph names that form it. The communication is then taken from the
        /// environment, and the settings stored under the new key are restored.
        /// </summary>
        public virtual void UpdateDataToExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_appEnv)
        {
            int nOffset = 0;
            this.saveUserSettings();
            this.applyCreateParameters(a_parameters, a_appEnv, ref nOffset);
            this.checkAppEnv(a_appEnv);
            this.restoreUserSettings();

            calculateLayout(true);
            Invalidate();
        }
#pragma warning disable 0067
        public event UpdateDataEventHandler updateDataEvent;
#pragma warning restore 0067
        #endregion

        /// <summary>
        /// parameters
        /// [ASTRING title] (read again by initLanguages)
        /// [ASTRING title][ASTRING x][ASTRING w][ASTRING e][ASTRING y][ASTRING start time][ASTRING sampling time] texts (initLanguages)
        /// [ASTRING header][DOUBLE factor] communication id header and convert factor of t, x, w, e, y (100 items each: header + 0..99)
        /// [ASTRING item][DOUBLE factor] communication id and convert factor of the sampling time
        /// </summary>
        protected virtual void applyCreateParameters(IFunctionArgument[] a_dataList, IAppEnvironment a_appEnv, ref int a_nOffset)
        {
            // Reads the title and then steps the offset back at the later line, so that
            // initLanguages reads the same title again once initAxesAndControls has created the
            // graphs it names. In total 19 arguments are consumed from the starting offset.
            this.layoutManager.graphName = new CGraphName(a_dataList[a_nOffset].Value);
            a_nOffset++;
            this.valueTableAvailable = true;
            this.unlockYAvailable = true;
            this.layoutManager.showLegend = true;
            this.layoutManager.enableLegendButtons = a_appEnv.PrivateDialogEnabled;

            // This must run before initLanguages, which writes into layoutManager.graphs.
            initAxesAndControls();
            a_nOffset--;

            initLanguages(a_dataList, ref a_nOffset);

            m_strCommunicationT = a_dataList[a_nOffset].Value; a_nOffset++;
            m_fConversionT = a_dataList[a_nOffset].DoubleValue; a_nOffset++;
            m_strCommunicationX = a_dataList[a_nOffset].Value; a_nOffset++;
            m_fConversionX = a_dataList[a_nOffset].DoubleValue; a_nOffset++;
            m_strCommunicationW = a_dataList[a_nOffset].Value; a_nOffset++;
            m_fConversionW = a_dataList[a_nOffset].DoubleValue; a_nOffset++;
            m_strCommunicationE = a_dataList[a_nOffset].Value; a_nOffset++;
            m_fConversionE = a_dataList[a_nOffset].DoubleValue; a_nOffset++;
            m_strCommunicationY = a_dataList[a_nOffset].Value; a_nOffset++;
            m_fConversionY = a_dataList[a_nOffset].DoubleValue; a_nOffset++;
            m_strCommunicationSamplingTime = a_dataList[a_nOffset].Value; a_nOffset++;
            m_fConversionSamplingTime = a_dataList[a_nOffset].DoubleValue; a_nOffset++;

            this.calculateLayout(true);
        }

        /// <summary>
        /// time axis, y axes, grid and the four graphs x, w, e, y
        /// </summary>
        protected void initAxesAndControls()
        {
            this.layoutManager.XAxe = new CXAxe(0, 20, 0, 20, 0.1, "0.0");
            this.layoutManager.XAxe.name = "t";
            this.layoutManager.XAxe.unit = "s";

            this.layoutManager.YAxes = getYAxes();

            this.layoutManager.grids = new CGrid[1];
            this.layoutManager.grids[0] = new CGrid();
            // The grid follows the last Y axis; with getYAxes as defined here that is index 2, the
            // x,w axis.
            this.layoutManager.grids[0].YAxe = this.layoutManager.YAxes[this.layoutManager.YAxes.Length - 1];

            string[] strShortNames = new string[] { "x", "w", "e", "y" };
            Color[] colors = new Color[] { Color.Blue, Color.Red, Color.Green, Color.Black };
            // Indices into the array from getYAxes: x and w share axis 2, e uses 0 and y uses 1.
            int[] nYAxes = new int[] { 2, 2, 0, 1 };
            CGraph[] graphs = new CGraph[4];
            for (int i = 0; i < graphs.Length; i++)
            {
                CLineGraph lineGraph = new CLineGraph();
                lineGraph.dataLogger = true;
                lineGraph.name = strShortNames[i];
                lineGraph.shortName = strShortNames[i];
                lineGraph.color = colors[i];
                lineGraph.YAxe = this.layoutManager.YAxes[nYAxes[i]];
                graphs[i] = lineGraph;
            }
            this.layoutManager.graphs = graphs;
            // At this point m_fT may still be 0, so the comment shows a start time of 0 until a
            // read completes.
            initComment();
        }

        /// <summary>
        /// language dependent texts: title, names of the graphs x, w, e, y, texts of start and sampling time
        /// </summary>
        protected void initLanguages(IFunctionArgument[] a_dataList, ref int a_nOffset)
        {
            // layoutManager.graphs must already hold at least four graphs, because names are
            // written into indices 0..3.
            this.layoutManager.graphName = new CGraphName(a_dataList[a_nOffset].Value);
            a_nOffset++;
            for (int i = 0; i < 4; i++)
            {
                this.layoutManager.graphs[i].name = a_dataList[a_nOffset].Value;
                a_nOffset++;
            }
            m_strStartTimeText = a_dataList[a_nOffset].Value;
            a_nOffset++;
            m_strSamplingTimeText = a_dataList[a_nOffset].Value;
            a_nOffset++;
        }

        /// <summary>
        /// comment: start time of the samples and, when read, the sampling time
        /// </summary>
        protected void initComment()
        {
            string strComment = m_strStartTimeText + " " + m_fT.ToString() + " s";
            // A Hashtable returns null for a missing key. The sampling time is therefore left out
            // when its id is not in the group, and also before its value has arrived.
            if (m_strCommItemsHash[m_strCommunicationSamplingTime] != null)
            {
                strComment += ", " + m_strSamplingTimeText + " " +
                    ((double)m_strCommItemsHash[m_strCommunicationSamplingTime] * m_fConversionSamplingTime).ToString() + " s";
            }
            this.layoutManager.comment = new CComment(strComment);
        }

        /// <summary>
        /// The index order matters: initAxesAndControls assigns the graphs to axes 0, 1 and 2 and
        /// puts the grid on the last one.
        /// </summary>
        protected virtual CYAxe[] getYAxes()
        {
            CYAxe[] yAxes = new CYAxe[3];
            yAxes[2] = new CYAxe(-120, 240, -10, 120, 1, "0.0");
            yAxes[2].name = "x,w";
            yAxes[2].unit = "%";
            yAxes[1] = new CYAxe(-120, 240, -10, 120, 1, "0.0");
            yAxes[1].name = "y";
            yAxes[1].unit = "%";
            yAxes[0] = new CYAxe(-120, 240, -10, 20, 0.1, "0.0");
            yAxes[0].name = "e";
            yAxes[0].unit = "%";
            return yAxes;
        }

        /// <summary>
        /// When the environment brings a different communication, pending requests on the old one
        /// are aborted before the switch. The button is enabled only when no read is running.
        /// </summary>
        protected void checkAppEnv(IAppEnvironment a_appEnv)
        {
            if (a_appEnv.Communication != m_communication)
            {
                if (m_communication != null)
                {
                    m_communication.abortAllAsync();
                }
                m_communication = a_appEnv.Communication;
            }
            if (!m_bReading)
            {
                m_ctrlReadButton.Enabled = (m_communication != null);
            }
            m_appEnv = a_appEnv;
        }

        protected string getKeyTolken()
        {
            // The key joins the title, the first graph's name and the system tag, so renaming any
            // of them selects a different stored entry.
            return layoutManager.graphName.ToString() + layoutManager.graphs[0].name + m_strSystemTag;
        }

        /// <summary>
        /// Clears the result table and count, then lists ids in the order T, X, W, E, Y. Example:
        /// header "T" gives "T0".."T99".
        /// </summary>
        protected virtual string[] makeCommunicationGroup()
        {
            m_strCommItemsHash.Clear();
            m_nReadCount = 0;

            ArrayList group = new ArrayList();
            foreach (string strHeader in new string[] { m_strCommunicationT, m_strCommunicationX, m_strCommunicationW, m_strCommunicationE, m_strCommunicationY })
            {
                for (int i = 0; i < c_nSampleCount; i++)
                {
                    group.Add(strHeader + i.ToString());
                }
            }
            if (m_strCommunicationSamplingTime != "")
            {
                group.Add(m_strCommunicationSamplingTime);
            }
            foreach (string strItem in group)
            {
                // Hashtable.Add throws on a duplicate key, for example when two headers are equal.
                m_strCommItemsHash.Add(strItem, null);
            }
            return (string[])group.ToArray(typeof(string));
        }

        /// <summary>
        /// Does nothing without a communication; otherwise it marks the read as running before the
        /// events are attached.
        /// </summary>
        protected virtual void registerEvents()
        {
            if (m_communication == null)
            {
                return;
            }
            m_bReading = true;
            m_communication.ReadAsyncEvent += new ReadResultEventHandler(communication_ReadAsyncEvent);
            m_communication.ErrorAsyncEvent += new CommunicationResultEventHandler(communication_ErrorAsyncEvent);
        }

        protected virtual void restoreUserSettings()
        {
            string strKeyTolken = getKeyTolken();

            if (m_dataHashTable.ContainsKey(strKeyTolken))
            {
                // Each stored element is the ArrayList array written by saveUserSettings, and each
                // graph index receives the list saved for it.
                ArrayList[] data = (ArrayList[])m_dataHashTable[strKeyTolken];
                for (int i = 0; i < layoutManager.graphs.Length; i++)
                {
                    layoutManager.graphs[i].points = data[i];
                }
            }
            if (m_settingsHashTable.ContainsKey(strKeyTolken))
            {
                ((CIGfTVUserSettings)(m_settingsHashTable[strKeyTolken])).applyUserSettings(this);
            }
        }

        /// <summary>
        /// An existing entry is removed before Add, because Hashtable.Add throws on a key that is
        /// already present.
        /// </summary>
        protected virtual void saveUserSettings()
        {
            string strKeyTolken = getKeyTolken();

            if (m_settingsHashTable.ContainsKey(strKeyTolken))
            {
                m_settingsHashTable.Remove(strKeyTolken);
            }
            m_settingsHashTable.Add(strKeyTolken, new CIGfTVUserSettings(this));

            ArrayList[] data = new ArrayList[layoutManager.graphs.Length];
            for (int i = 0; i < layoutManager.graphs.Length; i++)
            {
                data[i] = layoutManager.graphs[i].points;
            }
            if (m_dataHashTable.ContainsKey(strKeyTolken))
            {
                m_dataHashTable.Remove(strKeyTolken);
            }
            m_dataHashTable.Add(strKeyTolken, data);
        }

        /// <summary>
        /// Handlers are attached before the read starts so that no early result is missed. The
        /// button stays disabled until completion or an error.
        /// </summary>
        protected virtual void startRead()
        {
            if (m_communication == null)
            {
                return;
            }
            this.registerEvents();
            this.m_ctrlReadButton.Enabled = false;
            m_communication.readAsyncGroup(makeCommunicationGroup());
        }

        protected virtual void unregisterEvents()
        {
            if (m_communication == null)
            {
                return;
            }
            // Removing through a new delegate works because delegates compare equal when their
            // target and method match.
            m_communication.ReadAsyncEvent -= new ReadResultEventHandler(communication_ReadAsyncEvent);
            m_communication.ErrorAsyncEvent -= new CommunicationResultEventHandler(communication_ErrorAsyncEvent);
            m_bReading = false;
        }

        /// <summary>
        /// Static fields, so they are shared by every instance in the process and keyed by
        /// getKeyTolken.
        /// </summary>
        private static Hashtable m_dataHashTable = new Hashtable();
        private static Hashtable m_settingsHashTable = new Hashtable();
    }
}
