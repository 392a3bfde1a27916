/*
 * A WinForms histogram control built on CIGfTVControl reads a numbered set of communication items
 * asynchronously and draws their values as one bar graph. The static HistogrammReplaceSIF factory
 * builds the control, fills it from a flat argument array in applyCreateParameters, binds it to
 * the environment's communication object, restores cached settings and points, and wraps it in a
 * scrolling container. Pressing the read button calls startRead, which subscribes the handlers and
 * requests a group read. Results come back to communication_ReadAsyncEvent on the UI thread, and
 * once every item has a value the bars are rebuilt and the handlers removed. Two static
 * hashtables, keyed by graph name, bar-graph name and system tag, keep layout settings (as
 * CIGfTVUserSettings) and point lists across instances.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Windows.Forms;

using MIDETRA.DTM.PrivateFunctions;
using IXRIRIO.DTMCommonTools;
using IXRIRIO.IGfTV;
using CGraphPoint = IXRIRIO.IGfTV.CGraphPoint;
using CBarGraph = IXRIRIO.IGfTV.CBarGraph;

namespace IXRIRIO.DTM3730_X
{
	/// <summary>
	/// Extern GUI for showing a histogram
	/// </summary>
    public class CHistogrammReplaceSIF : CIGfTVControl, IExternGUIControl
    {
        /// <summary>
        /// Part of the cache key built in getKeyTolken; it is set only by the factory, through
        /// systemTag.
        /// </summary>
        private string m_strSystemTag;
        private IAppEnvironment m_appEnv = null;
        /// <summary>
        /// True between registerEvents and unregisterEvents; while it is true, checkAppEnv leaves
        /// the read button disabled.
        /// </summary>
        private bool m_bReading = false;

        protected Button m_ctrlReadButton;
        protected ICommunication m_communication = null;
        /// <summary>
        /// Number of items read and bars drawn, taken from the create parameters.
        /// </summary>
        protected int m_nItemCount = 0;
        /// <summary>
        /// Counts items that have received their first value in the current read; completion is
        /// detected when it equals the hashtable count.
        /// </summary>
        protected int m_nReadCount = 0;
        /// <summary>
        /// Maps each item ID of the current read to its latest double value, or to null until the
        /// first value arrives.
        /// </summary>
        protected Hashtable m_strCommItemsHash = new Hashtable();
        /// <summary>
        /// Prefix for item IDs, which are header plus index: header "H" with 3 items gives "H0",
        /// "H1" and "H2".
        /// </summary>
        private string m_strCommunicationIDHeader = "";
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
		/// The read button starts disabled and is enabled by checkAppEnv only once a communication
		/// object is known.
		/// </summary>
		public CHistogrammReplaceSIF(string a_strModule) : base(a_strModule)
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
            // The button image comes from a resource embedded in this assembly.
            this.m_ctrlReadButton.Image = Image.FromStream(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("IXRIRIO.DTM3730_X.read.bmp"));
            this.m_ctrlReadButton.Enabled = false;
            
			// add
			this.m_ctrlButtonPanel.Controls.Add(this.m_ctrlReadButton);

			// dock
			this.m_ctrlReadButton.Dock = DockStyle.Left;
			// The panel grows by the button width so that the buttons already on it keep their
			// room.
			this.m_ctrlButtonPanel.Width += this.m_ctrlReadButton.Width;
		}

        /// <summary>
        /// Runs on the UI thread: when called from another thread it re-posts itself through
        /// BeginInvoke.
        /// </summary>
        private void communication_ErrorAsyncEvent(ICommunicationItemEventArgs a_args)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new CommunicationResultEventHandler(communication_ErrorAsyncEvent), new object[] { a_args });
                return;
            }
            // All pending requests are aborted and the handlers removed, so no further results of
            // this read reach the graph.
            m_communication.abortAllAsync();
            unregisterEvents();

            System.Windows.Forms.MessageBoxIcon icon = System.Windows.Forms.MessageBoxIcon.Error;
            // Warn and Information get a warning icon; Error and any other class get an error
            // icon.
            switch (a_args.ResponseCodeClass)
            {
                case TResponseCodeClass.Warn:
                case TResponseCodeClass.Information:
                    icon = System.Windows.Forms.MessageBoxIcon.Warning;
                    break;
                case TResponseCodeClass.Error:
                default:
                    icon = System.Windows.Forms.MessageBoxIcon.Error;
                    break;
            }
            m_appEnv.ShowMessage(a_args.ResponseCodeText, m_appEnv.VersionInformationName, System.Windows.Forms.MessageBoxButtons.OK,
                                          icon, System.Windows.Forms.MessageBoxDefaultButton.Button1);
            // The button comes back only if a communication object exists.
            m_ctrlReadButton.Enabled = (m_communication != null);
        }

        /// <summary>
        /// Results for IDs outside the current group are dropped before marshalling, so reads by
        /// other users of the shared communication object do not touch this graph.
        /// </summary>
        protected virtual void communication_ReadAsyncEvent(IReadItemEventArgs a_args)
        {
            if (this.IsDisposed) return;
            if (!m_strCommItemsHash.ContainsKey(a_args.Item)) return;
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new ReadResultEventHandler(communication_ReadAsyncEvent), new object[] { a_args });
                return;
            }
            // Only an item's first value raises the count, so a repeated result cannot end the
            // read early: with 3 items, two results for "H1" leave the count at 1.
            if (m_strCommItemsHash[a_args.Item] == null) m_nReadCount++;
            m_strCommItemsHash[a_args.Item] = a_args.DoubleValue;

            // The graph is redrawn only when every item in the group holds a value.
            if (m_nReadCount == m_strCommItemsHash.Count)
            {
                this.layoutManager.graphs[0].points.Clear();

                for (int i = 0; i < m_nItemCount; i++)
                {
                    // Bar i sits at x = i; the stored value is unboxed as a double, and its key is
                    // rebuilt exactly as in makeCommunicationGroup.
                    CGraphPoint point = new CGraphPoint(i, (double)(m_strCommItemsHash[m_strCommunicationIDHeader + i.ToString()]));
                    this.layoutManager.graphs[0].points.Add(point);
                }
                //Dummy for the closing line
                this.layoutManager.graphs[0].points.Add(new CGraphPoint(m_nItemCount, 0, false));

                m_ctrlReadButton.Enabled = (m_communication != null);
                // Handlers are removed once the read is complete, so later results are no longer
                // handled here.
                unregisterEvents();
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
        /// Settings and points are saved under the current key before disposal, so a later instance
        /// with the same key can restore them.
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
        /// <summary>
        /// Always reports false and ignores assignment.
        /// </summary>
        public bool Locked
        {
            get { return false; }
            set { }
        }
        void IExternGUIControl.SetLanguage(string a_strLanguage)
        {
            setLanguage(a_strLanguage);
        }
        /// <summary>
        /// Intentionally does nothing.
        /// </summary>
        void IExternGUIControl.UpdateDataFromExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env)
        {
            return;
        }
        /// <summary>
        /// The state is saved under the key that is current before the parameters change, because
        /// the graph names used in the key may change. The parameters are then re-read from offset
        /// 0 and cached state for the resulting key is restored. systemTag is not updated here.
        /// </summary>
        public virtual void UpdateDataToExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_appEnv)
        {
            int nOffset = 0;
            this.saveUserSettings();
            this.applyCreateParameters(a_parameters, ref nOffset);
            this.checkAppEnv(a_appEnv);
            this.restoreUserSettings();

            calculateLayout(true);
            Invalidate();
        }
        public event UpdateDataEventHandler updateDataEvent;
		#endregion

        /// <summary>
        /// Reads arguments in a fixed order while advancing the offset: graph name, value-table
        /// flag, X axis name and unit, item count N, N X labels, an 8-value Y axis block, comment,
        /// legend flag, grid color, grid X and Y flags, bar name, short name, bar color, ID header.
        /// That is 22 + N arguments; with N = 4 the offset ends at 26. Integer flags mean true when
        /// nonzero.
        /// </summary>
        protected virtual void applyCreateParameters(IFunctionArgument[] a_dataList, ref int a_nOffset)
        {
            // name
            this.layoutManager.graphName = new CGraphName(a_dataList[a_nOffset].Value);
            a_nOffset++;

            // show value table
            this.valueTableAvailable = (a_dataList[a_nOffset].IntValue != 0);
            a_nOffset++;

            this.enableXLines = false;

            // locked axis
            this.unlockYAvailable = false;

            string strXAxisName = a_dataList[a_nOffset].Value;
            a_nOffset++; 
            string strXAxisUnit = a_dataList[a_nOffset].Value;
            a_nOffset++;

            // item count
            m_nItemCount = a_dataList[a_nOffset].IntValue;
            a_nOffset++; 

            // These labels are only shown on the X axis; the IDs actually read are built from the
            // header in makeCommunicationGroup.
            string[] strCommunicationIDs = new string[m_nItemCount];
            for (int i = 0; i < m_nItemCount; i++){
                strCommunicationIDs[i] = a_dataList[a_nOffset].Value;
                a_nOffset++; 
            }


            this.layoutManager.XAxe = new CXFixedXAxe(strCommunicationIDs);
            ((CXFixedXAxe)layoutManager.XAxe).rangeStrings = true;
            layoutManager.XAxe.name = strXAxisName;
            layoutManager.XAxe.unit = strXAxisUnit;

            // range
            // y axes
            CYAxe[] yAxes = new CYAxe[1];
            // Inside the Y block, offset +0 and +1 hold the name and unit, and the constructor
            // gets the five doubles at +2 to +6 and the string at +7.
            yAxes[0] =
                new CYAxe(a_dataList[a_nOffset + 2].DoubleValue,
                          a_dataList[a_nOffset + 3].DoubleValue,
                          a_dataList[a_nOffset + 4].DoubleValue,
                          a_dataList[a_nOffset + 5].DoubleValue,
                          a_dataList[a_nOffset + 6].DoubleValue,
                          a_dataList[a_nOffset + 7].Value);

            yAxes[0].name = a_dataList[a_nOffset].Value;
            yAxes[0].unit = a_dataList[a_nOffset + 1].Value;

            // Skips the whole 8-argument Y block.
            a_nOffset += 8;

            this.layoutManager.YAxes = yAxes;

            // comment
            this.layoutManager.comment = new CComment(a_dataList[a_nOffset].Value); a_nOffset++;
            this.layoutManager.showLegend = (a_dataList[a_nOffset].IntValue != 0); a_nOffset++;
            // grid
            this.layoutManager.grids = new CGrid[1];
            this.layoutManager.grids[0] = new CGrid();
            this.layoutManager.grids[0].color = CCommon.colorFromString(a_dataList[a_nOffset]); a_nOffset++;
            // y-axe
            this.layoutManager.grids[0].YAxe = this.layoutManager.YAxes[0];
            this.layoutManager.grids[0].X = (a_dataList[a_nOffset].IntValue != 0);
            a_nOffset++;
            this.layoutManager.grids[0].Y = (a_dataList[a_nOffset].IntValue != 0);
            a_nOffset++;

            CBarGraph _dataPointData = new CBarGraph();
            _dataPointData.name = a_dataList[a_nOffset].Value; a_nOffset++;
            _dataPointData.shortName = a_dataList[a_nOffset].Value; a_nOffset++;
            _dataPointData.color = CCommon.colorFromString(a_dataList[a_nOffset]); a_nOffset++;
            _dataPointData.YAxe = this.layoutManager.YAxes[0];

            // Replaces any earlier graphs with a single new bar graph that has no restored points;
            // restoreUserSettings may put cached points back afterwards.
            this.layoutManager.graphs = new CGraph[1] { _dataPointData };
            // The header is the last argument consumed.
            m_strCommunicationIDHeader = a_dataList[a_nOffset].Value;
            a_nOffset++;

            this.calculateLayout(true);
        }

        /// <summary>
        /// When the environment supplies a different communication object, requests pending on the
        /// old one are aborted before switching.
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
            // While a read is running, the button stays disabled.
            if (!m_bReading)
            {
                m_ctrlReadButton.Enabled = (m_communication != null);
            }
            m_appEnv = a_appEnv;
        }

        /// <summary>
        /// Order matters: the graph names and the system tag must be set before
        /// restoreUserSettings, because both are part of the cache key.
        /// </summary>
        public static IExternGUIControl HistogrammReplaceSIF(IFunctionArgument[] a_args, IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_args);
            CHistogrammReplaceSIF control = new CHistogrammReplaceSIF(a_appEnv.VersionInformationName);
            int nOffset = 0;
            control.applyCreateParameters(a_args, ref nOffset);
            control.checkAppEnv(a_appEnv);
            control.systemTag = a_appEnv.SystemTag;
            
            control.restoreUserSettings();
            control.setLanguage(a_appEnv.Language);

            // The control is returned inside a CScrollSIF with auto-scroll and a minimum size of
            // 650 by 200.
            CScrollSIF retVal = new CScrollSIF(control);
            retVal.AutoScroll = true;
            retVal.AutoScrollMinSize = new Size(650, 200);
            return retVal;
        }
        /// <summary>
        /// The graph name text, the first graph's name and the system tag are concatenated without
        /// a separator.
        /// </summary>
        protected string getKeyTolken()
        {
            return layoutManager.graphName.ToString() + layoutManager.graphs[0].name + m_strSystemTag;
        }

        /// <summary>
        /// Resets the hashtable and the count so that values from a previous read do not count
        /// toward completion. Keys differ only by index, so Add never sees a duplicate.
        /// </summary>
        protected virtual string[] makeCommunicationGroup()
        {
            m_strCommItemsHash.Clear();
            m_nReadCount = 0;

            string[] commGroup = new string[m_nItemCount];
            for (int i = 0; i < m_nItemCount; i++)
            {
                string strCommIdItem = m_strCommunicationIDHeader + i.ToString();
                m_strCommItemsHash.Add(strCommIdItem, null);
                commGroup[i] = strCommIdItem;
            }
            return commGroup;
        }

        /// <summary>
        /// Called from startRead before the request is sent; the disabled button keeps a second
        /// read from subscribing the handlers twice.
        /// </summary>
        private void registerEvents()
        {
            m_bReading = true;
            m_communication.ReadAsyncEvent += new ReadResultEventHandler(communication_ReadAsyncEvent);
            m_communication.ErrorAsyncEvent += new CommunicationResultEventHandler(communication_ErrorAsyncEvent);
        }

        /// <summary>
        /// Each graph's points are replaced by the cached ArrayList of the same index, then the
        /// cached layout settings are applied.
        /// </summary>
        protected virtual void restoreUserSettings()
        {
            string strKeyTolken = getKeyTolken();

            if (m_dataHashTable.ContainsKey(strKeyTolken))
            {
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
        /// Any existing entry for the key is replaced; the data array holds references to the
        /// graphs' point lists, not copies.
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
        /// Without a communication object, nothing happens; handlers are attached before the
        /// request so that no result can be missed.
        /// </summary>
        private void startRead()
        {
            if (m_communication == null)
            {
                return;
            }
            this.registerEvents();
            this.m_ctrlReadButton.Enabled = false;
            m_communication.readAsyncGroup(makeCommunicationGroup());
        }

        /// <summary>
        /// Removing new delegate instances works because delegate equality compares the target and
        /// the method. m_bReading is cleared only when a communication object exists.
        /// </summary>
        protected void unregisterEvents()
        {
            if (m_communication == null)
            {
                return;
            }
            m_communication.ReadAsyncEvent -= new ReadResultEventHandler(communication_ReadAsyncEvent);
            m_communication.ErrorAsyncEvent -= new CommunicationResultEventHandler(communication_ErrorAsyncEvent);
            m_bReading = false;
        }

        /// <summary>
        /// Static, so every instance in the process shares these caches.
        /// </summary>
        private static Hashtable m_dataHashTable = new Hashtable();
        private static Hashtable m_settingsHashTable = new Hashtable();
    }//End of class CHistogrammReplaceSIF

    /// <summary>
    /// used to save the user modified layout settings
    /// </summary>
    public class CIGfTVUserSettings
    {
        /// <summary>
        /// The X axis view is stored as a minimum plus a range.
        /// </summary>
        private double m_fMinX;
        private double m_fRangeX;

        private double[] m_fMinY;
        private double[] m_fRangeY;

        private bool m_bYLocked;

        /// <summary>
        /// One entry per graph.
        /// </summary>
        private Color[] m_Colors;
        private float[] m_fTention;
        private TDashStyle[] m_DashStyles;
        private TDrawPointStyles[] m_drawPointStyles;

        private bool[] m_bVisible;

        private double[] m_fXLines;

        /// <summary>
        /// Captures the current axis views, the Y lock, each graph's color and visibility and, for
        /// line graphs only, tension, dash style and point style; non-line graphs leave default
        /// values in those entries.
        /// </summary>
        public CIGfTVUserSettings(CIGfTVControl a_control)
        {
            m_fMinX = a_control.layoutManager.XAxe.currentMin;
            m_fRangeX = a_control.layoutManager.XAxe.currentRange;

            m_fMinY = new Double[a_control.layoutManager.YAxes.Length];
            m_fRangeY = new Double[a_control.layoutManager.YAxes.Length];

            for (int i = 0; i < a_control.layoutManager.YAxes.Length; i++)
            {
                m_fMinY[i] = a_control.layoutManager.YAxes[i].currentMin;
                m_fRangeY[i] = a_control.layoutManager.YAxes[i].currentRange;
            }
            m_bYLocked = a_control.YLocked;
            m_Colors = new Color[a_control.layoutManager.graphs.Length];
            m_fTention = new Single[a_control.layoutManager.graphs.Length];
            m_DashStyles = new TDashStyle[a_control.layoutManager.graphs.Length];
            m_drawPointStyles = new TDrawPointStyles[a_control.layoutManager.graphs.Length];
            m_bVisible = new Boolean[a_control.layoutManager.graphs.Length];
            for (int i = 0; i < a_control.layoutManager.graphs.Length; i++)
            {
                m_Colors[i] = a_control.layoutManager.graphs[i].color;
                m_bVisible[i] = a_control.layoutManager.graphs[i].visible;
                if (a_control.layoutManager.graphs[i] is CLineGraph)
                {
                    m_fTention[i] = ((CLineGraph)(a_control.layoutManager.graphs[i])).tension;
                    m_DashStyles[i] = ((CLineGraph)(a_control.layoutManager.graphs[i])).dashStyle;
                    m_drawPointStyles[i] = ((CLineGraph)(a_control.layoutManager.graphs[i])).drawPointStyle;
                }
            }

            // The X lines are copied into a separate double array, so later edits to the control's
            // list do not change the snapshot.
            m_fXLines = (double[])(a_control.XLines.ToArray(typeof(double)));
        }

        /// <summary>
        /// Writes the snapshot back by index, so the control must have no more Y axes or graphs
        /// than when the snapshot was taken. The style values are applied only to line graphs.
        /// </summary>
        public void applyUserSettings(CIGfTVControl a_control)
        {
            a_control.layoutManager.XAxe.currentMin = m_fMinX;
            a_control.layoutManager.XAxe.currentRange = m_fRangeX;

            for (int i = 0; i < a_control.layoutManager.YAxes.Length; i++)
            {
                a_control.layoutManager.YAxes[i].currentMin = m_fMinY[i];
                a_control.layoutManager.YAxes[i].currentRange = m_fRangeY[i];
            }

            a_control.YLocked = m_bYLocked;

            for (int i = 0; i < a_control.layoutManager.graphs.Length; i++)
            {	
                a_control.layoutManager.graphs[i].color = m_Colors[i];
                a_control.layoutManager.graphs[i].visible = m_bVisible[i];
                if (a_control.layoutManager.graphs[i] is CLineGraph)
                {

                    ((CLineGraph)(a_control.layoutManager.graphs[i])).tension = m_fTention[i];
                    ((CLineGraph)(a_control.layoutManager.graphs[i])).dashStyle = m_DashStyles[i];
                    ((CLineGraph)(a_control.layoutManager.graphs[i])).drawPointStyle = m_drawPointStyles[i];
                }
            }

            // The X lines are replaced with the snapshot's list rather than merged with it.
            a_control.XLines.Clear();
            a_control.XLines.AddRange(m_fXLines);
        }
    }//CIGfTVUserSettings
}
