/*
 * Adds a write step before the read. The constructor arguments start with a list of
 * parameter/value pairs. On a read click, those pairs are sent with one asynchronous group write.
 * Write completion events are counted, and when the count reaches the number of pairs, the group
 * read from CLineXYReplaceSIF starts. With no pairs the read starts at once.
 */
namespace IXRIRIO.DTM3730_X
{
    using MIDETRA.DTM.PrivateFunctions;
    using IXRIRIO.DTMCommonTools;
    using System;
    using System.Drawing;

    public class CLineXYReplaceSIF_HART : CLineXYReplaceSIF
    {
        /// <summary>
        /// Parameter names and values at the same index form one pair. Both arrays have the count
        /// given in the arguments.
        /// </summary>
        private String[] m_strWriteParameters;
        private String[] m_strWriteParameterValues;
        private int m_nWriteCount = 0;

        public CLineXYReplaceSIF_HART(string a_strModule) 
            : base(a_strModule)
        {
        }

        private void m_communication_WriteAsyncEvent(ICommunicationItemEventArgs a_args)
        {
            // Counts every write event, whatever item it reports. The read starts only when the
            // count reaches the number of written parameters.
            m_nWriteCount++;
            if (m_nWriteCount == m_strWriteParameters.Length)
            {
                m_communication.readAsyncGroup(makeCommunicationGroup());
            }
        }

        protected override void applyCreateParameters(IFunctionArgument[] a_dataList, IAppEnvironment a_appEnv, ref int a_nOffset, bool a_bCreateSituation)
        {
            // The write pairs come first in the argument list, ahead of the entries the base
            // classes read. This order must match the caller's layout.
            parseHardParams(a_dataList, ref a_nOffset);
            base.applyCreateParameters(a_dataList, a_appEnv, ref a_nOffset, a_bCreateSituation);
        }

        protected override void registerEvents()
        {
            base.registerEvents();
            if (m_communication == null)
            {
                return;
            }
            m_communication.WriteAsyncEvent += new CommunicationResultEventHandler(m_communication_WriteAsyncEvent);
        }
        
        protected override void startRead()
        {
            if (m_communication == null)
            {
                return;
            }
            registerEvents();
            m_ctrlReadButton.Enabled = false;
            // The count is reset for each click, so counts from earlier writes do not shorten this
            // one.
            m_nWriteCount = 0;
            if (m_strWriteParameters.Length == 0)
            {
                m_communication.readAsyncGroup(makeCommunicationGroup());
                return;
            }
            m_communication.writeAsyncGroup(m_strWriteParameters, m_strWriteParameterValues);
        }

        protected override void unregisterEvents()
        {
            // The write handler is removed before the base removes the read and error handlers.
            // All three are attached by registerEvents.
            if (m_communication != null) m_communication.WriteAsyncEvent -= new CommunicationResultEventHandler(m_communication_WriteAsyncEvent);
            base.unregisterEvents();
        }

        public static IExternGUIControl LineXYReplaceSIF_HART(IFunctionArgument[] a_args, IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_args);

            CLineXYReplaceSIF_HART control = new CLineXYReplaceSIF_HART(a_appEnv.VersionInformationName);

            // Filling the Layoutmanager
            int nOffset = 0;
            // Same order as the base entry point. Parsing now also reads the write pairs first.
            control.applyCreateParameters(a_args, a_appEnv, ref nOffset, true);

            control.checkAppEnv(a_appEnv);
            control.systemTag = a_appEnv.SystemTag;
            control.restoreUserSettings();

            control.setLanguage(a_appEnv.Language);

            CScrollSIF scp = new CScrollSIF(control);

            scp.AutoScroll = true;
            scp.AutoScrollMinSize = new System.Drawing.Size(500, 200);

            return scp;
        }
        /// <summary>
        /// parameters
        /// [uint  n2 HARD PARAMS </> COUNT] hard register parameter count
        /// [ASTRING sk KEY HARD PARAM] key hard register parameter
        /// [ASTRING se VALUE HARD PARAM] value hard register parameter
        /// [Array n2 HARD PARAM] n2 times the two strings 
        /// Optional additional hard params to be written to the device before reading the soft curves.
        /// 
        /// </summary>
        private void parseHardParams(IFunctionArgument[] a_args, ref int a_nPos)
        {
            // Example: count 2 followed by four strings takes five entries, and a_nPos moves past
            // all five. A count of 0 takes one entry and gives empty arrays.
            int numParams = a_args[a_nPos].IntValue;
            a_nPos++;

            m_strWriteParameters = new String[numParams];
            m_strWriteParameterValues = new String[numParams];

            for (int i = 0; i < numParams; ++i)
            {
                m_strWriteParameters[i] = a_args[a_nPos].Value;
                a_nPos++;
                m_strWriteParameterValues[i] = a_args[a_nPos].Value;
                a_nPos++;
            }
        }

    }
}
