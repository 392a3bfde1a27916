/*
 * Builds a histogram control with one bar graph, whose bars come from a block of consecutively
 * numbered communication items. The static factory parses the argument list with
 * applyCreateParameters, then applies the environment, user settings and language, and wraps the
 * control in a scroll container. applyCreateParameters fixes the labelled x axis, the single y
 * axis, the grid, the bar graph and the first item number. makeCommunicationGroup builds the item
 * keys and resets the shared hash and read counter. communication_ReadAsyncEvent fills that hash
 * and redraws only once every key holds a value.
 */
using System;
using System.Windows.Forms;
using MIDETRA.DTM.PrivateFunctions;
using IXRIRIO.IGfTV;
using CGraphPoint = IXRIRIO.IGfTV.CGraphPoint;
using CBarGraph = IXRIRIO.IGfTV.CBarGraph;
using IXRIRIO.DTMCommonTools;

namespace IXRIRIO.DTM3730_X
{
    #region Histogramm
    public class CHistogrammReplaceSIFNumeric : CHistogrammReplaceSIF
    {
        /// <summary>
        /// First item number of the block: bar i is read from item m_nStartRange + i, and both
        /// makeCommunicationGroup and the read handler build their keys from it.
        /// </summary>
        private int m_nStartRange = 0;

        public CHistogrammReplaceSIFNumeric(string a_strModule)
            : base(a_strModule)
        {
        }

        /// <summary>
        /// Consumes arguments strictly in order, 22 plus the item count in all, and advances
        /// a_nOffset past each one. Moving any read shifts every later one.
        /// </summary>
        protected override void applyCreateParameters(IFunctionArgument[] a_dataList, ref int a_nOffset)
        {
            base.layoutManager.graphName = new CGraphName(a_dataList[a_nOffset].Value);
            a_nOffset++;
            base.valueTableAvailable = (a_dataList[a_nOffset].IntValue != 0);
            a_nOffset++;
            base.enableXLines = false;
            base.unlockYAvailable = false;
            string strXName = a_dataList[a_nOffset].Value;
            a_nOffset++;
            string strXUnit = a_dataList[a_nOffset].Value;
            a_nOffset++;
            // This count sizes both the x label array and the number of items read later, so
            // exactly this many label entries must follow.
            m_nItemCount = a_dataList[a_nOffset].IntValue;
            a_nOffset++;
            string[] strCommGroup = new string[m_nItemCount];
            for (int nIndex = 0; nIndex < m_nItemCount; nIndex++)
            {
                strCommGroup[nIndex] = a_dataList[a_nOffset].Value;
                a_nOffset++;
            }//for
            base.layoutManager.XAxe = new CXFixedXAxe(strCommGroup);
            ((CXFixedXAxe)base.layoutManager.XAxe).rangeStrings = true;
            base.layoutManager.XAxe.name = strXName;
            base.layoutManager.XAxe.unit = strXUnit;

            CYAxe[] yAxes = new CYAxe[1];
            // The six constructor values sit two entries past the y-axis name and unit, which are
            // read afterwards from offset and offset + 1. The jump of 8 then skips the whole
            // block.
            yAxes[0] = new CYAxe(a_dataList[a_nOffset + 2].DoubleValue, a_dataList[a_nOffset + 3].DoubleValue,
                                 a_dataList[a_nOffset + 4].DoubleValue, a_dataList[a_nOffset + 5].DoubleValue,
                                 a_dataList[a_nOffset + 6].DoubleValue, a_dataList[a_nOffset + 7].Value);
            yAxes[0].name = a_dataList[a_nOffset].Value;
            yAxes[0].unit = a_dataList[a_nOffset + 1].Value;
            a_nOffset += 8;
            base.layoutManager.YAxes = yAxes;

            base.layoutManager.comment = new CComment(a_dataList[a_nOffset].Value);
            a_nOffset++;
            base.layoutManager.showLegend = (a_dataList[a_nOffset].IntValue != 0);
            a_nOffset++;

            base.layoutManager.grids = new CGrid[1];
            base.layoutManager.grids[0] = new CGrid();
            base.layoutManager.grids[0].color = CCommon.colorFromString(a_dataList[a_nOffset]);
            a_nOffset++;
            // The grid and the bar graph both reference the single y axis, so they can only be set
            // after YAxes has been assigned.
            base.layoutManager.grids[0].YAxe = base.layoutManager.YAxes[0];
            base.layoutManager.grids[0].X = (a_dataList[a_nOffset].IntValue != 0);
            a_nOffset++;
            base.layoutManager.grids[0].Y = (a_dataList[a_nOffset].IntValue != 0);
            a_nOffset++;

            CBarGraph barGraph = new CBarGraph();
            barGraph.name = a_dataList[a_nOffset].Value;
            a_nOffset++;
            barGraph.shortName = a_dataList[a_nOffset].Value;
            a_nOffset++;
            barGraph.color = CCommon.colorFromString(a_dataList[a_nOffset]);
            a_nOffset++;
            barGraph.YAxe = base.layoutManager.YAxes[0];
            base.layoutManager.graphs = new CGraph[] { barGraph };
            // The start item is the last argument. calculateLayout runs only after the whole
            // layout has been filled in.
            m_nStartRange = a_dataList[a_nOffset].IntValue;
            a_nOffset++;
            base.calculateLayout(true);
        }

        /// <summary>
        /// Ignores reads for keys outside the current group, and re-posts itself to the UI thread
        /// through BeginInvoke before touching any state.
        /// </summary>
        protected override void communication_ReadAsyncEvent(IReadItemEventArgs a_args)
        {
            if (this.IsDisposed) return;
            if (!m_strCommItemsHash.ContainsKey(a_args.Item)) return;

            if (this.InvokeRequired)
            {
                ReadResultEventHandler d = new ReadResultEventHandler(communication_ReadAsyncEvent);
                this.BeginInvoke(d, new object[] { a_args });
                return;
            }//if-block
            // The counter rises only when a key goes from null to a value, so a repeated read of
            // the same item overwrites the value without being counted twice.
            if (m_strCommItemsHash[a_args.Item] == null)
            {
                m_nReadCount++;
            }
            m_strCommItemsHash[a_args.Item] = a_args.DoubleValue;

            // With start 40 and three items, keys "40", "41" and "42" become bars at x 0, 1 and 2,
            // followed by a closing point at x 3 with value 0 and flag false.
            if (m_nReadCount == m_strCommItemsHash.Count)
            {
                base.layoutManager.graphs[0].points.Clear();
                for (int nIndex = 0; nIndex < m_nItemCount; nIndex++)
                {
                    // The key text must match the one created in makeCommunicationGroup, and the
                    // stored value must be a boxed double for this cast to succeed.
                    CGraphPoint grPoint = new CGraphPoint(nIndex, (Double)m_strCommItemsHash[(m_nStartRange + nIndex).ToString()]);
                    base.layoutManager.graphs[0].points.Add(grPoint);
                }//for
                base.layoutManager.graphs[0].points.Add(new CGraphPoint(m_nItemCount, 0, false));
                // The read button comes back only if a communication object exists, and events are
                // unregistered once the full set has arrived.
                m_ctrlReadButton.Enabled = (m_communication != null);
                unregisterEvents();
                base.calculateLayout(true);
                base.Invalidate();
            }//if-block
        }//communication_ReadAsyncEvent

        /// <summary>
        /// Must run before each read: it registers every key with a null value so the handler can
        /// recognise the first arrival of each item.
        /// </summary>
        protected override string[] makeCommunicationGroup()
        {
            m_strCommItemsHash.Clear();
            m_nReadCount = 0;

            string[] strReturn = new string[m_nItemCount];
            string strItem;
            for (int nIndex = 0; nIndex < m_nItemCount; nIndex++)
            {
                strItem = (m_nStartRange + nIndex).ToString();
                m_strCommItemsHash.Add(strItem, null);
                strReturn[nIndex] = strItem;
            }//for
            return strReturn;
        }

        /// <summary>
        /// Parameters are parsed before checkAppEnv, the system tag, user settings and language are
        /// applied to the control.
        /// </summary>
        public static IExternGUIControl HistogrammReplaceSIFNumeric(IFunctionArgument[] a_args, IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_args);
            CHistogrammReplaceSIFNumeric histo = new CHistogrammReplaceSIFNumeric(a_appEnv.VersionInformationName);
            int nOffset = 0;
            histo.applyCreateParameters(a_args, ref nOffset);
            histo.checkAppEnv(a_appEnv);
            histo.systemTag = a_appEnv.SystemTag;
            histo.restoreUserSettings();
            histo.setLanguage(a_appEnv.Language);
            CScrollSIF ctrlScroll = new CScrollSIF(histo);
            ctrlScroll.AutoScroll = true;
            // Scroll bars appear once the visible area is smaller than 650 by 200.
            ctrlScroll.AutoScrollMinSize = new System.Drawing.Size(650, 200);

            return ctrlScroll;
        }//end HistogrammReplaceSIFNumeric
    }//end class CHistogrammReplaceSIFNumeric
    #endregion
}
