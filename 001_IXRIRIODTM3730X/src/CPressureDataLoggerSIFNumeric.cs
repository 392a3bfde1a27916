/*
 * Shows a pressure data log of 100 samples on four graphs over a shared time axis; each graph
 * reads one channel. applyCreateParameters reads a base item number and a conversion factor for
 * each of the five channels T, X, W, E and Y. makeCommunicationGroup turns these into 500 keys in
 * the shared hash. Once all 500 values have arrived, communication_ReadAsyncEvent scales them and
 * sorts the samples by time. It then shifts them to start at zero and fills the graphs. getYAxes
 * supplies the three y axes the base class uses.
 */
using System;
using System.Windows.Forms;
using MIDETRA.DTM.PrivateFunctions;
using IXRIRIO.IGfTV;
using CGraphPoint = IXRIRIO.IGfTV.CGraphPoint;
using IXRIRIO.DTMCommonTools;

namespace IXRIRIO.DTM3730_X
{
    public class CPressureDataLoggerSIFNumeric : CDataLoggerSIF
    {
        /// <summary>
        /// Base item numbers per channel: sample i of a channel is read from item base + i, for i
        /// from 0 to 99.
        /// </summary>
        int m_nCommunicationT = 0;
        int m_nCommunicationX = 0;
        int m_nCommunicationW = 0;
        int m_nCommunicationE = 0;
        int m_nCommunicationY = 0;

        public CPressureDataLoggerSIFNumeric(string a_strModule)
            : base(a_strModule)
        {
        }



        /// <summary>
        /// After the graph name, the offset is stepped back so initLanguages starts reading at that
        /// same entry. Then five pairs of base item and conversion factor follow in T, X, W, E, Y
        /// order, and finally the sampling-time item and its factor.
        /// </summary>
        protected override void applyCreateParameters(IFunctionArgument[] a_dataList, IAppEnvironment a_appEnv, ref int a_nOffset)
        {
            base.layoutManager.graphName = new CGraphName(a_dataList[a_nOffset].Value);
            a_nOffset++;
            base.valueTableAvailable = true;
            base.unlockYAvailable = true;
            base.layoutManager.showLegend = true;
            base.layoutManager.enableLegendButtons = a_appEnv.PrivateDialogEnabled;

            initAxesAndControls();
            a_nOffset--;

            initLanguages(a_dataList, ref a_nOffset);

            m_nCommunicationT = a_dataList[a_nOffset].IntValue;
            a_nOffset++;
            m_fConversionT = a_dataList[a_nOffset].DoubleValue;
            a_nOffset++;
            m_nCommunicationX = a_dataList[a_nOffset].IntValue;
            a_nOffset++;
            m_fConversionX = a_dataList[a_nOffset].DoubleValue;
            a_nOffset++;
            m_nCommunicationW = a_dataList[a_nOffset].IntValue;
            a_nOffset++;
            m_fConversionW = a_dataList[a_nOffset].DoubleValue;
            a_nOffset++;
            m_nCommunicationE = a_dataList[a_nOffset].IntValue;
            a_nOffset++;
            m_fConversionE = a_dataList[a_nOffset].DoubleValue;
            a_nOffset++;
            m_nCommunicationY = a_dataList[a_nOffset].IntValue;
            a_nOffset++;
            m_fConversionY = a_dataList[a_nOffset].DoubleValue;
            a_nOffset++;
            m_strCommunicationSamplingTime = a_dataList[a_nOffset].Value;
            a_nOffset++;
            m_fConversionSamplingTime = a_dataList[a_nOffset].DoubleValue;
            a_nOffset++;
            base.calculateLayout(true);
        }

        /// <summary>
        /// Same arrival rule as the other read handlers: it runs only on the UI thread and counts
        /// each key once, on its first non-null value.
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
            if (m_strCommItemsHash[a_args.Item] == null)
            {
                m_nReadCount++;
            }
            m_strCommItemsHash[a_args.Item] = a_args.DoubleValue;

            if (m_nReadCount == m_strCommItemsHash.Count)
            {
                m_fT = (Double)m_strCommItemsHash[m_nCommunicationT.ToString()] * m_fConversionT;


                // Graphen löschen
                for (int nI = 0; nI < 4; nI++)
                {
                    base.layoutManager.graphs[nI].points.Clear();
                }
                // Arrays erzeugen
                Double[] xIndex = new Double[100];
                CGraphPoint[][] gp = new CGraphPoint[100][];

                for (int i = 0; i < 100; i++)
                {
                    gp[i] = new CGraphPoint[4];
                    // Every channel value is its raw item multiplied by its own conversion factor,
                    // and Y is additionally divided by 1000.
                    Double dT = (Double)m_strCommItemsHash[(m_nCommunicationT + i).ToString()] * m_fConversionT;
                    Double dX = (Double)m_strCommItemsHash[(m_nCommunicationX + i).ToString()] * m_fConversionX;
                    Double dW = (Double)m_strCommItemsHash[(m_nCommunicationW + i).ToString()] * m_fConversionW;
                    Double dE = (Double)m_strCommItemsHash[(m_nCommunicationE + i).ToString()] * m_fConversionE;
                    Double dY = (Double)m_strCommItemsHash[(m_nCommunicationY + i).ToString()] * m_fConversionY / 1000;

                    // All four points of a sample share the T value as their X, so they remain
                    // aligned in time.
                    CGraphPoint gpD1 = new CGraphPoint(dT, dX);
                    CGraphPoint gpD2 = new CGraphPoint(dT, dW);
                    CGraphPoint gpD3 = new CGraphPoint(dT, dE);
                    CGraphPoint gpD4 = new CGraphPoint(dT, dY);

                    gp[i][0] = gpD1;
                    gp[i][1] = gpD2;
                    gp[i][2] = gpD3;
                    gp[i][3] = gpD4;

                    xIndex[i] = gpD1.X;
                }

                // Sorts the rows by their time keys, which keeps the four points of each sample
                // together.
                Array.Sort(xIndex, gp);
                // The smallest time becomes the origin: times 50, 10 and 30 sort to 10, 30, 50 and
                // are shifted to 0, 20, 40.
                m_fT = gp[0][0].X;

                for (int i = 0; i < 100; i++)
                {
                    for (int j = 0; j < 4; j++)
                    {
                        gp[i][j].X -= m_fT;
                        base.layoutManager.graphs[j].points.Add(gp[i][j]);
                    }
                }

                m_ctrlReadButton.Enabled = (m_communication != null);
                unregisterEvents();
                // The last point of graph 0 is the largest shifted time after the sort. It sets
                // the x range, but never below 20.
                Double dEnd = ((CGraphPoint)(base.layoutManager.graphs[0].points[base.layoutManager.graphs[0].points.Count - 1])).X;
                if (dEnd < 20)
                {
                    dEnd = 20;
                }
                // The axis spans 0 to dEnd, and the first view shows half of it: a last time of 60
                // gives range 60 and view 30, while a last time of 8 gives 20 and 10.
                base.layoutManager.XAxe.absoluteMin = 0;
                base.layoutManager.XAxe.absoluteRange = dEnd;
                base.layoutManager.XAxe.currentMin = 0;
                base.layoutManager.XAxe.currentRange = dEnd / 2;
                initComment();
                base.calculateLayout(true);
                base.Invalidate();
            }//if-block
        }//communication_ReadAsyncEvent

        /// <summary>
        /// Three axes are defined: index 0 is e in %, index 1 is p out in bar, and index 2 is x,w
        /// in %.
        /// </summary>
        protected override CYAxe[] getYAxes()
        {

            CYAxe[] yAxes = new CYAxe[3];
            yAxes[2] = new CYAxe(-120, 240, -10, 120, 1, "0.0");
            yAxes[2].name = "x,w";
            yAxes[2].unit = "%";
            yAxes[1] = new CYAxe(0, 8, 0, 8, 0.01, "0.000");
            yAxes[1].name = "p out";
            yAxes[1].unit = "bar";
            yAxes[0] = new CYAxe(-120, 240, -10, 20, 0.1, "0.0");
            yAxes[0].name = "e";
            yAxes[0].unit = "%";
            return yAxes;
        }

        /// <summary>
        /// Builds 500 keys interleaved per sample as T, X, W, E, Y. The hash count then reaches
        /// 500, and the read handler waits for all of them.
        /// </summary>
        protected override string[] makeCommunicationGroup()
        {
            m_strCommItemsHash.Clear();
            m_nReadCount = 0;

            string[] strReturn = new string[500];

            for (int i = 0; i < 100; i++)
            {
                strReturn[i * 5 + 0] = (m_nCommunicationT + i).ToString();
                strReturn[i * 5 + 1] = (m_nCommunicationX + i).ToString();
                strReturn[i * 5 + 2] = (m_nCommunicationW + i).ToString();
                strReturn[i * 5 + 3] = (m_nCommunicationE + i).ToString();
                strReturn[i * 5 + 4] = (m_nCommunicationY + i).ToString();
            }
            // Add fails on a key that already exists, so the five channel blocks of 100 item
            // numbers must not overlap.
            foreach (String s in strReturn)
            {
                m_strCommItemsHash.Add(s, null);
            }

            return strReturn;
        }

        /// <summary>
        /// Parameters are parsed with the environment passed in, because the legend buttons depend
        /// on PrivateDialogEnabled. Then the environment, settings and language are applied, and
        /// the control is wrapped in a scroll container with a minimum size of 500 by 200.
        /// </summary>
        public static IExternGUIControl PressureDataLoggerSIFNumeric(IFunctionArgument[] a_args, IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_args);
            CPressureDataLoggerSIFNumeric plogger = new CPressureDataLoggerSIFNumeric(a_appEnv.VersionInformationName);
            int nOffset = 0;
            plogger.applyCreateParameters(a_args, a_appEnv, ref nOffset);
            plogger.checkAppEnv(a_appEnv);
            plogger.systemTag = a_appEnv.SystemTag;
            plogger.restoreUserSettings();
            plogger.setLanguage(a_appEnv.Language);
            CScrollSIF ctrlScroll = new CScrollSIF(plogger);
            ctrlScroll.AutoScroll = true;
            ctrlScroll.AutoScrollMinSize = new System.Drawing.Size(500, 200);
            return ctrlScroll;
        }
    }//class CPressureDataLoggerSIFNumeric
}
