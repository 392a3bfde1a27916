/*
 * Shows X/Y line graphs whose points are read from a device instead of being passed in.
 * CLineXYReplaceSIF extends CLineXYSIF. After the shared layout is parsed, it parses a read
 * configuration for each graph. A click on the read button calls startRead. That registers the
 * read and error handlers, builds a deduplicated list of item names in m_strCommItemsHash and
 * sends one asynchronous group read. Each result fills one hash entry. When every entry has a
 * value, each graph's points are rebuilt from the values times the graph's scale factors, the
 * handlers are removed and the button is enabled again. Read points are kept in a static table, so
 * a new control with the same settings key shows them again.
 */
namespace IXRIRIO.DTM3730_X
{
    using MIDETRA.DTM.PrivateFunctions;
    using IXRIRIO.DTMCommonTools;
    using IXRIRIO.IGfTV;
    using CGraphPoint = IXRIRIO.IGfTV.CGraphPoint;
    using System;
    using System.Collections;
    using System.Drawing;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Windows.Forms;

    /// <summary>
    ///  Sementics visible for the built-in function "LineXYReplaceSIF.inl" by using an
    ///  <c>ISemanticFunctionLibrary</c>.
    /// </summary>
    public class CLineXYReplaceSIF : CLineXYSIF
    {
        /// <summary>
        /// Shared by all instances and keyed by getKeyTolken. For each key it holds one point list
        /// per graph, in m_graphInfos order.
        /// </summary>
        private static Hashtable m_dataHashTable = new Hashtable();

        /// <summary>
        /// Created disabled. checkAppEnv enables it only when a communication object exists and no
        /// read is running.
        /// </summary>
        protected Button m_ctrlReadButton;

        /// <summary>
        /// Set only when the control is created. Update calls keep the configuration parsed at
        /// creation.
        /// </summary>
        private CGraphInfo[] m_graphInfos;
        private IAppEnvironment m_appEnv = null;
        /// <summary>
        /// True from registerEvents until unregisterEvents. While it is true, checkAppEnv leaves
        /// the read button as it is.
        /// </summary>
        private bool m_bReading = false;
        protected ICommunication m_communication = null;
        /// <summary>
        /// Counts the items in m_strCommItemsHash that have received their first value. A read is
        /// complete when this equals the hash count.
        /// </summary>
        private int m_nReadCount = 0;
        /// <summary>
        /// Maps each item name of the current read to its value as a boxed double. Null means not
        /// yet read.
        /// </summary>
        private Hashtable m_strCommItemsHash = new Hashtable();



        public CLineXYReplaceSIF(string a_strModule)
            : base(a_strModule)
        {

            m_ctrlReadButton = new Button();
            m_ctrlReadButton.ImageAlign = ContentAlignment.MiddleCenter;
            m_ctrlReadButton.Location = new System.Drawing.Point(0, 0);
            m_ctrlReadButton.Name = "m_ctrlReadButton";
            m_ctrlReadButton.Size = new System.Drawing.Size(30, 30);
            m_ctrlReadButton.TabIndex = 16;
            m_ctrlReadButton.TextAlign = ContentAlignment.TopLeft;
            m_ctrlReadButton.Click += new System.EventHandler(m_ctrlReadButton_Click);
            // The button image is loaded from a resource embedded in this assembly.
            m_ctrlReadButton.Image = Image.FromStream(Assembly.GetExecutingAssembly().GetManifestResourceStream(
                                                 "IXRIRIO.DTM3730_X.read.bmp")
                                         );
            m_ctrlReadButton.Enabled = false;

            m_ctrlButtonPanel.Controls.Add(m_ctrlReadButton);
            m_ctrlReadButton.Dock = DockStyle.Left;

            // Widens the inherited button panel so the added button does not take space from the
            // buttons already in it.
            m_ctrlButtonPanel.Width += m_ctrlReadButton.Width;
        }

        private void communication_ErrorAsyncEvent(ICommunicationItemEventArgs a_args)
        {
            // The event can arrive on a communication thread. BeginInvoke queues the same handler
            // on the UI thread and returns at once, so the UI work below runs on the UI thread
            // only.
            if (InvokeRequired)
            {
                CommunicationResultEventHandler del = new CommunicationResultEventHandler(communication_ErrorAsyncEvent);
                Object[] parameters = new Object[]{a_args};
                BeginInvoke(del, parameters);
                return;
            }
            // Cancels the rest of the group read and detaches both handlers, so no partial results
            // arrive after the message is shown.
            m_communication.abortAllAsync();
            unregisterEvents();
            MessageBoxIcon icon = MessageBoxIcon.Error;
            // Property and communication-quality failures get a warning icon. COMMUNICATION_FAILED
            // and any other class get an error icon.
            switch (a_args.ResponseCodeClass)
            {
                case TResponseCodeClass.PROPERTY_FAILED:
                case TResponseCodeClass.BAD_COMMUNICATION:
                    icon = MessageBoxIcon.Warning;
                    break;
                case TResponseCodeClass.COMMUNICATION_FAILED:
                default:
                    icon = MessageBoxIcon.Error;
                    break;
            }
            m_appEnv.ShowMessage(a_args.ResponseCodeText, m_appEnv.VersionInformationName,
                MessageBoxButtons.OK, icon, MessageBoxDefaultButton.Button1);
            m_ctrlReadButton.Enabled = m_communication != null;// yes, this is correct 
        }

        private void communication_ReadAsyncEvent(IReadItemEventArgs a_args)
        {
            // These two checks run on the calling thread, before marshaling. Results for a
            // disposed control, or for items that are not in the current group, are dropped
            // without touching the UI.
            if (IsDisposed)
            {
                return;
            }
            if (!m_strCommItemsHash.ContainsKey(a_args.Item))
            {
                return;
            }
            
            if (InvokeRequired)
            {
                ReadResultEventHandler del = new ReadResultEventHandler(communication_ReadAsyncEvent);
                Object[] parameters = new Object[] { a_args };
                BeginInvoke(del, parameters);
                return;
            }
            // A null entry means this item's first result. A repeated result for the same item
            // overwrites the value but does not count again, so the completion test is not reached
            // too early.
            if (m_strCommItemsHash[a_args.Item] == null)
            {
                m_nReadCount++;
            }
            m_strCommItemsHash[a_args.Item] = a_args.DoubleValue;
            // Example: two graphs that use the same three X items and different Y items give 3 + 3
            // + 3 = 9 hash entries. The graphs are rebuilt only after the ninth distinct item has
            // reported.
            if (m_nReadCount == m_strCommItemsHash.Count)
            {
                foreach(CGraphInfo graphInfo in m_graphInfos)
                {
                    graphInfo.graph.points.Clear();
                    for (int i = 0; i < graphInfo.XCommIDs.Length; i++)
                    {
                        // The key is rebuilt exactly as makeCommunicationGroup built it: header
                        // followed by the index. With header "X" and index 4 the key is "X4", and
                        // its value is scaled by the graph's X factor.
                        double dblX = ((double)m_strCommItemsHash[graphInfo.XCommIDHeader + graphInfo.XCommIDs[i].ToString()]) * graphInfo.convertFactorX;
                        double dblY = ((double)m_strCommItemsHash[graphInfo.YCommIDHeader + graphInfo.YCommIDs[i].ToString()]) * graphInfo.convertFactorY;
                        graphInfo.graph.points.Add(new CGraphPoint(dblX, dblY));
                    }
                }
                m_ctrlReadButton.Enabled = m_communication != null;// yes, this is correct 
                // The read is finished, so the handlers are removed. Later events from the shared
                // communication object no longer reach this control.
                unregisterEvents();
                Invalidate();
            }
        }

        private void m_ctrlReadButton_Click(object sender, EventArgs e)
        {
            startRead();
        }
        /// <summary>
        ///  Apply parameters to the layout manager without taking care of the rulers.
        /// </summary>
        protected override void applyCreateParameters(IFunctionArgument[] a_dataList, IAppEnvironment a_appEnv, ref int a_nOffset, bool a_bCreateSituation)
        {
            // The base consumes the shared layout entries first. a_nOffset then points at the
            // graph count.
            base.applyCreateParameters(a_dataList, a_appEnv, ref a_nOffset, a_bCreateSituation);
            ////////////////Graphs/////////////////////////
            CLineGraph[] lineGraphs = new CLineGraph[a_dataList[a_nOffset].IntValue];
            a_nOffset++;

            CGraphInfo[] graphInfos = new CGraphInfo[lineGraphs.Length];
            // Each graph takes 23 entries: name, short name, Y axis index, color, dash style,
            // point style, tension, a range triple, the X factor, the X header, two range triples,
            // the Y factor, the Y header and a last range triple.
            for (int i = 0; i < lineGraphs.Length; i++)
            {
                //Group
                lineGraphs[i] = new CLineGraph();
                //Graph
                lineGraphs[i].name = a_dataList[a_nOffset].Value;
                a_nOffset++;
                lineGraphs[i].shortName = a_dataList[a_nOffset].Value;
                a_nOffset++;
                lineGraphs[i].YAxe = (CYAxe)layoutManager.YAxes[a_dataList[a_nOffset].IntValue];
                a_nOffset++;

                lineGraphs[i].color = CCommon.colorFromString(a_dataList[a_nOffset]);
                a_nOffset++;
                lineGraphs[i].dashStyle = (TDashStyle)a_dataList[a_nOffset].IntValue;
                a_nOffset++;
                lineGraphs[i].drawPointStyle = (TDrawPointStyles)a_dataList[a_nOffset].IntValue;
                a_nOffset++;
                lineGraphs[i].tension = (Single)a_dataList[a_nOffset].DoubleValue;
                a_nOffset++;

                double dblFactorX = 1.0;
                double dblFactorY = 1.0;
                ArrayList alX = new ArrayList();
                int from = a_dataList[a_nOffset].IntValue;
                int to = a_dataList[a_nOffset + 1].IntValue;
                int step = a_dataList[a_nOffset + 2].IntValue;

                // A range triple from, to, step expands to from, from+step, ... up to to. For
                // example 1, 7, 3 gives 1, 4, 7. If from is greater than to, the list is empty.
                for (int f = from; f <= to; f += step)
                {
                    alX.Add(f);
                }
                a_nOffset += 3;

                dblFactorX = a_dataList[a_nOffset].DoubleValue;
                a_nOffset++;
                
                string strXStart = a_dataList[a_nOffset].Value;
                a_nOffset++;
                
                ArrayList alXStartIDs = new ArrayList();
                from = a_dataList[a_nOffset].IntValue;
                to = a_dataList[a_nOffset + 1].IntValue;
                step = a_dataList[a_nOffset + 2].IntValue;

                for (int f = from; f <= to; f += step)
                {
                    alXStartIDs.Add(f);
                }
                a_nOffset += 3;

                ArrayList alYStartIDs = new ArrayList();
                from = a_dataList[a_nOffset].IntValue;
                to = a_dataList[a_nOffset + 1].IntValue;
                step = a_dataList[a_nOffset + 2].IntValue;

                for (int f = from; f <= to; f += step)
                {
                    alYStartIDs.Add(f);
                }
                a_nOffset += 3;
                
                dblFactorY = a_dataList[a_nOffset].DoubleValue;
                a_nOffset++;
                
                string strYStart = a_dataList[a_nOffset].Value;
                a_nOffset++;

                ArrayList alAnzahl = new ArrayList();
                from = a_dataList[a_nOffset].IntValue;
                to = a_dataList[a_nOffset + 1].IntValue;
                step = a_dataList[a_nOffset + 2].IntValue;

                for (int f = from; f <= to; f += step)
                {
                    alAnzahl.Add(f);
                }
                a_nOffset += 3;

                graphInfos[i] = new CGraphInfo(lineGraphs[i],
                                                (int[])alX.ToArray(typeof(int)),
                                                (int[])alYStartIDs.ToArray(typeof(int)),
                                               dblFactorX,
                                               dblFactorY,
                                               strXStart,
                                               (int[])alXStartIDs.ToArray(typeof(int)),
                                               strYStart,
                                               (int[])alAnzahl.ToArray(typeof(int))
                                               );
            }
            // Only creation installs the new graphs and their read configuration. An update copies
            // just the names and shortNames onto the existing graphs, so points, styles and axes
            // stay. The update must list at least as many graphs as already exist.
            if (a_bCreateSituation)
            {
                m_graphInfos = graphInfos;
                layoutManager.graphs = lineGraphs;
            }
            else
            {
                for (int i = 0; i < layoutManager.graphs.Length; i++)
                {
                    layoutManager.graphs[i].name = lineGraphs[i].name;
                    layoutManager.graphs[i].shortName = lineGraphs[i].shortName;
                }
            }
            calculateLayout(true);
        }
        
        protected override void restoreUserSettings()
        {
            base.restoreUserSettings();
            // The key is built from the graph name, the first graph's name and systemTag. These
            // must already be set, which is why the entry point calls this after parsing and after
            // setting systemTag.
            string strKey = getKeyTolken();
            if (m_dataHashTable.ContainsKey(strKey))
            {
                ArrayList[] pdata = (ArrayList[])m_dataHashTable[strKey];
                // Assumes the stored entry was saved with the same number of graphs as
                // m_graphInfos now holds.
                for (int i = 0; i < m_graphInfos.Length; i++)
                {
                    m_graphInfos[i].graph.points = pdata[i];
                }
            }
        }

        /// <summary>
        /// save settings
        /// </summary>
        protected override void saveUserSettings()
        {
            base.saveUserSettings();
            string strKey = getKeyTolken();
            ArrayList[] pdata = new ArrayList[m_graphInfos.Length];
            for (int i = 0; i < m_graphInfos.Length; i++)
            {
                pdata[i] = m_graphInfos[i].graph.points;
            }
            // Any older entry under the same key is replaced, so the latest points win.
            if (m_dataHashTable.ContainsKey(strKey))
            {
                m_dataHashTable.Remove(strKey);
            }
            m_dataHashTable.Add(strKey, pdata);
        }
        
        /// <summary>
        /// Unlike the base version, this does not parse point data, because points come only from
        /// device reads. It also picks up a changed communication object.
        /// </summary>
        public override void UpdateDataToExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_appEnv)
        {
            int pos = 0;
            applyCreateParameters(a_parameters, a_appEnv, ref pos, false);
            checkAppEnv(a_appEnv);
            Invalidate();
        }

        protected void checkAppEnv(IAppEnvironment a_appEnv)
        {
            // When the environment brings a different communication object, pending operations on
            // the old one are aborted before it is replaced.
            if (a_appEnv.Communication != m_communication)
            {
                if (m_communication != null)
                {
                    m_communication.abortAllAsync();
                }
                m_communication = a_appEnv.Communication;
            }
            if(!m_bReading)
            {
                m_ctrlReadButton.Enabled = m_communication != null;
            }
            //change the appEnv
            m_appEnv = a_appEnv;
        }
        #region entry points
        public static IExternGUIControl LineXYReplaceSIF(IFunctionArgument[] a_args, IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_args);

            // The order matters here. Parsing fills the layout, checkAppEnv sets the communication
            // object and the button state, and systemTag must be set before restoreUserSettings
            // builds its key.
            CLineXYReplaceSIF control = new CLineXYReplaceSIF(a_appEnv.VersionInformationName);

            // Filling the Layoutmanager
            int nOffset = 0;
            control.applyCreateParameters(a_args, a_appEnv, ref nOffset, true);

            control.checkAppEnv(a_appEnv);
            control.systemTag = a_appEnv.SystemTag;
            control.restoreUserSettings();

            control.setLanguage(a_appEnv.Language);

            // The control is returned inside a scroll host. Scroll bars appear when the visible
            // area is smaller than 500 by 200.
            CScrollSIF scp = new CScrollSIF(control);

            scp.AutoScroll = true;
            scp.AutoScrollMinSize = new System.Drawing.Size(500, 200);

            return scp;
        }
        #endregion

        protected virtual void registerEvents()
        {
            if (m_communication == null)
            {
                return;
            }
            // Marks a read as running. A checkAppEnv call in between then cannot enable the
            // button.
            m_bReading = true;
            m_communication.ReadAsyncEvent += new ReadResultEventHandler(communication_ReadAsyncEvent);
            m_communication.ErrorAsyncEvent += new CommunicationResultEventHandler(communication_ErrorAsyncEvent);
        }
        protected string[] makeCommunicationGroup()
        {
            // Clears the previous read state and builds the item list. Each name is header plus
            // index, and each name appears once even when several graphs share it. Every name
            // starts with a null value, meaning not yet read.
            ArrayList groupList = new ArrayList();
            m_strCommItemsHash.Clear();
            m_nReadCount = 0;

            foreach (CGraphInfo info in m_graphInfos)
            {
                foreach (int nIndex in info.XCommIDs)
                {
                    if (!m_strCommItemsHash.ContainsKey(info.XCommIDHeader + nIndex.ToString()))
                    {
                        groupList.Add(info.XCommIDHeader + nIndex.ToString());
                        m_strCommItemsHash.Add(info.XCommIDHeader + nIndex.ToString(), null);
                    }
                }
                foreach (int nIndex in info.YCommIDs)
                {
                    if (!m_strCommItemsHash.ContainsKey(info.YCommIDHeader + nIndex.ToString()))
                    {
                        groupList.Add(info.YCommIDHeader + nIndex.ToString());
                        m_strCommItemsHash.Add(info.YCommIDHeader + nIndex.ToString(), null);
                    }
                }
            }
            return (String[])groupList.ToArray(typeof(String));
        }

               
        protected virtual void startRead()
        {
            if (m_communication == null)
            {
                return;
            }
            // Handlers are attached before the read is sent, so no result can arrive unhandled.
            // makeCommunicationGroup resets the counters before the request goes out.
            registerEvents();
            m_ctrlReadButton.Enabled = false;
            m_communication.readAsyncGroup(makeCommunicationGroup());
        }

        protected override void Dispose(bool a_bDisposing)
        {
            // Detaches from the communication object, which can outlive this control, so that it
            // no longer calls into a disposed control.
            if (a_bDisposing) unregisterEvents();
            base.Dispose(a_bDisposing);
        }

        protected virtual void unregisterEvents()
        {
            if (m_communication == null)
            {
                return;
            }
            // Removal works with a new delegate because C# delegates compare equal when they have
            // the same target and method.
            m_communication.ReadAsyncEvent -= new ReadResultEventHandler(communication_ReadAsyncEvent);
            m_communication.ErrorAsyncEvent -= new CommunicationResultEventHandler(communication_ErrorAsyncEvent);
            m_bReading = false;
        }
    }
}
