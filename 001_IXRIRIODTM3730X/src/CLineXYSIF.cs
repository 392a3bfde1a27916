/*
 * Builds an X/Y line graph control from a flat list of function arguments. A running offset walks
 * the list: applyCreateParameters reads the title, axes, comment, legend and grids, then
 * applyDataParameters reads graphs and their points. On creation new axes and styles are built. On
 * update the same entries are parsed again, and axis ranges and graph styles are taken from the
 * existing layout instead. User settings are kept in a static table keyed by graph name, first
 * graph name and system tag. They are saved on Close and restored when a control with the same key
 * is created.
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
    using System.Runtime.CompilerServices;
    using System.Windows.Forms;

    /// <summary>
    ///  Sementics visible for the built-in function "LineXYSIF.inl" by using an
    ///  <c>ISemanticFunctionLibrary</c>.
    /// </summary>
    /// <remarks>
    ///  At the time, interfaces like IExternGUIControl are fixed.
    /// </remarks>
    public class CLineXYSIF : CIGfTVControl, IExternGUIControl
    {
        /// <summary>
        /// Shared by all instances, so settings survive after a control is closed and apply to the
        /// next control with the same key.
        /// </summary>
        private static Hashtable m_settingsHashTable = new Hashtable();
        private String m_strSystemTag;

        public CLineXYSIF(string a_strModule)
            : base(a_strModule)
        {
        }

        /// <summary>
        ///  IExternGUIControl.Close()
        /// </summary>
        bool IExternGUIControl.Close()
        {
            // Settings are saved before Dispose, while the layout that the key is built from still
            // exists.
            saveUserSettings();
            Visible = false;
            Dispose();
            return true;
        }
        
        /// <summary>
        ///  Update the data from the analyser system tag to the GUI and redraw it.
        /// </summary>
        /// <param name="parameters">List of current analyser parameters.</param>
        /// <param name="a_env">Application Environment</param>
        public virtual void UpdateDataToExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env)
        {
            // Re-parses the whole argument list from the start in update mode, so the list must
            // have the same layout as at creation.
            int pos = 0;
            applyCreateParameters(a_parameters, a_env, ref pos, false);
            applyDataParameters(a_parameters, ref pos, false);
            Invalidate();
        }

        protected virtual void applyCreateParameters(IFunctionArgument[] a_dataList, IAppEnvironment a_appEnv, ref int a_nOffset, bool a_bCreateSituation)
        {
            layoutManager.graphName = new CGraphName(a_dataList[a_nOffset].Value);
            a_nOffset++;

            // Any nonzero value enables the flag.
            valueTableAvailable = a_dataList[a_nOffset].IntValue != 0;
            a_nOffset++;

            /////////////////////////////x-Axe////////////////////////
            if (a_bCreateSituation)
            {
                // The X axis block has eight entries: name, unit, min, max, values per division,
                // minor ticks, major ticks and title. Only creation builds the axis from the last
                // six. An update skips them and keeps the existing range.
                layoutManager.XAxe = new CXAxe(a_dataList[a_nOffset + 2].DoubleValue,   //Min
                                               a_dataList[a_nOffset + 3].DoubleValue,   //Max
                                               a_dataList[a_nOffset + 4].DoubleValue,   //ValuesPerDiv
                                               a_dataList[a_nOffset + 5].DoubleValue,   //MinorTicksPerDiv
                                               a_dataList[a_nOffset + 6].DoubleValue,   //MajorTicksPerDiv
                                               a_dataList[a_nOffset + 7].Value);        //Title
            }

            layoutManager.XAxe.name = a_dataList[a_nOffset].Value;
            a_nOffset++;

            layoutManager.XAxe.unit = a_dataList[a_nOffset].Value;
            a_nOffset++;

            a_nOffset += 6;
            /////////////////////////////y-Axe////////////////////////
            int num = a_dataList[a_nOffset].IntValue;
            a_nOffset++;

            // Unlocking Y is offered only when there are two or more Y axes.
            unlockYAvailable = num > 1;

            CYAxe[] yAxes = new CYAxe[num];

            // Each Y axis uses the same eight-entry block as the X axis. On update the existing
            // axis at the same index is reused, so an update must not list more axes than exist.
            for (int i = 0; i < num; i++)
            {
                if (a_bCreateSituation)
                {
                    yAxes[i] = new CYAxe(a_dataList[a_nOffset + 2].DoubleValue, //Min
                                         a_dataList[a_nOffset + 3].DoubleValue, //Max
                                         a_dataList[a_nOffset + 4].DoubleValue, //ValuesPerDiv
                                         a_dataList[a_nOffset + 5].DoubleValue, //MinorTicksPerDiv
                                         a_dataList[a_nOffset + 6].DoubleValue, //MajorTicksPerDiv
                                         a_dataList[a_nOffset + 7].Value);      //Title
                }
                else
                {
                    yAxes[i] = (CYAxe)layoutManager.YAxes[i];
                }
                yAxes[i].name = a_dataList[a_nOffset].Value;
                yAxes[i].unit = a_dataList[a_nOffset + 1].Value;

                a_nOffset += 8;
            }

            layoutManager.YAxes = yAxes;
            /////////////////////////////Comment////////////////////////
            layoutManager.comment = new CComment(a_dataList[a_nOffset].Value);
            a_nOffset++;
            /////////////////////////////ShowLegend////////////////////////
            layoutManager.showLegend = a_dataList[a_nOffset].IntValue != 0;
            a_nOffset++;

            if (a_appEnv.PrivateDialogEnabled)
            {
                // Only the value 1 enables the legend buttons. The entry is consumed even when it
                // is ignored, so later offsets stay aligned.
                layoutManager.enableLegendButtons = a_dataList[a_nOffset].IntValue == 1;
            }
            else
            {
                //disable legend buttons if "Full Screen Mode" is on
                layoutManager.enableLegendButtons = false;
            }
            a_nOffset++;

            /////////////////////////////Grids////////////////////////
            layoutManager.grids = new CGrid[a_dataList[a_nOffset].IntValue];
            a_nOffset++;

            for (int i = 0; i < layoutManager.grids.Length; i++)
            {
                layoutManager.grids[i] = new CGrid();
                layoutManager.grids[i].color = CCommon.colorFromString(a_dataList[a_nOffset]);
                a_nOffset++;
                // The index refers to the Y axes installed just above, so it must be less than
                // their count.
                layoutManager.grids[i].YAxe = (CYAxe)layoutManager.YAxes[a_dataList[a_nOffset].IntValue];
                a_nOffset++;
            }
        }
              
        #region IExternGUIControl Members

        Control IExternGUIControl.ExternControl
        {
            get
            {
                return this;
            }
        }

        void IExternGUIControl.SetLanguage(string a_strLanguage)
        {
            setLanguage(a_strLanguage);
        }

#pragma warning disable 0067
        
        public event UpdateDataEventHandler updateDataEvent;
        
        void IExternGUIControl.UpdateDataFromExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env)
#pragma warning restore 0067
        {
            //do nothing, because it's a push gui control
        }

        /// <summary>
        /// Always reports unlocked. Assignments are ignored.
        /// </summary>
        public bool Locked
        {
            get
            {
                return false;
            }
            set
            {
            }
        }

        
        #endregion

        #region Protected Members
        /// <summary>
        ///  Apply parameters to the layout manager without taking care of the rulers.
        /// </summary>
        private void applyDataParameters(IFunctionArgument[] a_dataList, ref int a_nOffset, bool a_bCreateSituation)
        {
            ////////////////Graphs/////////////////////////
            CLineGraph[] lineGraphs = new CLineGraph[a_dataList[a_nOffset].IntValue];
            a_nOffset++;
            // Each graph takes name, short name, Y axis index, four style entries, a point count
            // and two entries per point. On update the four style entries are skipped and the
            // styles of the existing graph at the same index are used.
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

                if (a_bCreateSituation)
                {
                    lineGraphs[i].color = CCommon.colorFromString(a_dataList[a_nOffset]);
                    a_nOffset++;
                    lineGraphs[i].dashStyle = (TDashStyle)a_dataList[a_nOffset].IntValue;
                    a_nOffset++;
                    lineGraphs[i].drawPointStyle = (TDrawPointStyles)a_dataList[a_nOffset].IntValue;
                    a_nOffset++;
                    lineGraphs[i].tension = (Single)a_dataList[a_nOffset].DoubleValue;
                    a_nOffset++;
                }
                else
                {
                    lineGraphs[i].color = layoutManager.graphs[i].color;
                    lineGraphs[i].dashStyle = ((CLineGraph)layoutManager.graphs[i]).dashStyle;
                    lineGraphs[i].drawPointStyle = ((CLineGraph)layoutManager.graphs[i]).drawPointStyle;
                    lineGraphs[i].tension = ((CLineGraph)layoutManager.graphs[i]).tension;
                    a_nOffset += 4;
                }

                int num = a_dataList[a_nOffset].IntValue;
                a_nOffset++;

                for (int j = 0; j < num; j++)
                {
                    bool b = true;
                    // A point whose X or Y entry is an empty string is still added, with false as
                    // its third constructor argument, so point order is kept.
                    if (a_dataList[a_nOffset].Value == "" ||
                        a_dataList[a_nOffset + 1].Value == "")
                    {
                        b = false;
                    }
                    lineGraphs[i].points.Add(new CGraphPoint(a_dataList[a_nOffset].DoubleValue,
                                                            a_dataList[a_nOffset + 1].DoubleValue, b));
                    a_nOffset += 2;
                }
            }
            // Replaces all graphs. The new set is drawn after calculateLayout.
            layoutManager.graphs = lineGraphs;

            /////////////////////////////////////////

            calculateLayout(true);
        }
        #endregion

        #region entry points
        public static IExternGUIControl LineXYSIF(IFunctionArgument[] a_args, IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_args);

            CLineXYSIF control = new CLineXYSIF(a_appEnv.VersionInformationName);

            // Filling the Layoutmanager
            int nOffset = 0;
            // Both parsers share nOffset, so the data block is read right after the layout block.
            control.applyCreateParameters(a_args, a_appEnv, ref nOffset, true);

            // Filling the Tablemanager
            control.applyDataParameters(a_args, ref nOffset, true);

            control.systemTag = a_appEnv.SystemTag;
            // Restoring needs systemTag and the parsed graph names, because the key is built from
            // them.
            control.restoreUserSettings();

            control.setLanguage(a_appEnv.Language);

            CScrollSIF scp = new CScrollSIF(control);

            scp.AutoScroll = true;
            scp.AutoScrollMinSize = new Size(500, 200);

            return scp;
        }
        #endregion
        /// <summary>
        /// save settings
        /// </summary>
        protected virtual void saveUserSettings()
        {
            string strKey = getKeyTolken();
            if (m_settingsHashTable.ContainsKey(strKey))
            {
                m_settingsHashTable.Remove(strKey);
            }
            // A new snapshot of the current settings replaces any entry with the same key.
            m_settingsHashTable.Add(strKey, new CIGfTVUserSettings(this));
        }
        /// <summary>
        /// getKeyTolken
        /// </summary>
        protected string getKeyTolken()
        {
            // Plain concatenation: graph name "Curve", first graph "Level" and tag "T1" give
            // "CurveLevelT1". It needs at least one graph.
            return layoutManager.graphName.ToString() + layoutManager.graphs[0].name + systemTag;
        }
        /// <summary>
        /// restoreUserSettings
        /// </summary>
        protected virtual void restoreUserSettings()
        {
            string strKey = getKeyTolken();
            // Nothing changes when no settings were saved under this key.
            if (m_settingsHashTable.ContainsKey(strKey))
            {
                ((CIGfTVUserSettings)m_settingsHashTable[strKey]).applyUserSettings(this);
            }
        }

        protected string systemTag
        {
            get { return m_strSystemTag; }
            set { m_strSystemTag = value; }
        }
    }
}
