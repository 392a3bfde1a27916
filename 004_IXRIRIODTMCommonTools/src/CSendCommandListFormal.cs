using CANSI = IXRIRIO.CommonTools2.CAnsiCFormatter;

namespace IXRIRIO.DTMCommonTools
{
    /// <summary>
    /// Sendcommandlist command data
    /// </summary>
    internal struct SCLCommandData
    {
        internal string command
        {
            get
            {
                return m_strCmd;
            }
        }

        internal string commandType
        {
            get
            {
                return m_strCmdType;
            }
        }

        internal string commandValue
        {
            get
            {
                return m_strValue;
            }
        }

        internal string progressBarText
        {
            get
            {
                return m_strText;
            }
        }

        internal SCLCommandData(string a_strCmdType, string a_strCmd, string a_strText, string a_strValue)
        {
            m_strCmdType = a_strCmdType;
            m_strCmd = a_strCmd;
            m_strText = a_strText;
            m_strValue = a_strValue;
        }

        private string m_strCmdType;
        private string m_strCmd;
        private string m_strText;
        private string m_strValue;
    }

    /// <summary>
    /// Sendcommandlist parameter flag data
    /// </summary>
    internal struct SCLParameterFlagsData
    {
        internal MIDETRA.DTM.PrivateFunctions.IFunctionArgument parameter
        {
            get
            {
                return m_param;
            }
        }

        internal string parameterFlagsString
        {
            get
            {
                return m_strFlags;
            }
        }

        internal SCLParameterFlagsData(MIDETRA.DTM.PrivateFunctions.IFunctionArgument a_param, string a_strFlags)
        {
            m_param = a_param;
            m_strFlags = a_strFlags;
        }

        private MIDETRA.DTM.PrivateFunctions.IFunctionArgument m_param;
        private string m_strFlags;
    }


    /// <summary>
    /// Summary description for CSendCommandListArguments.
    /// </summary>
    internal class CSendCommandListArguments
    {
        /// <summary>
        /// Commands data strings.
        /// The array takes in command, command type, progress bar text and command value.
        /// </summary>
        internal SCLCommandData[] commandsData
        {
            get
            {
                return m_commandsData;
            }
        }

        /// <summary>
        /// Parameters flags as string.
        /// The array takes in parameters index and new parameter flag.
        /// </summary>
        internal SCLParameterFlagsData[] parametersFlags
        {
            get
            {
                return m_paramsFlags;
            }
        }

        internal string warningDialogMessage
        {
            get
            {
                return m_strWarningDialogMessage;
            }
        }

        internal string warningDialogTitle
        {
            get
            {
                return m_strWarningDialogTitle;
            }
        }

        internal CSendCommandListArguments(string a_strWarningDialogTitle, string a_strWarningDialogMessage, SCLCommandData[] a_commandsData, SCLParameterFlagsData[] a_parametersFlags)
        {
            m_strWarningDialogTitle = a_strWarningDialogTitle;
            m_strWarningDialogMessage = a_strWarningDialogMessage;
            // The arrays are stored as given, not copied, so later changes by the caller show
            // through these properties.
            m_commandsData = a_commandsData;
            m_paramsFlags = a_parametersFlags;
        }

        /// <summary>
        /// Reads the arguments of SendCommandList: 0 warning title, 1 warning message (empty: no
        /// warning), 2 command count, then per command its type ("r", "w" or "x"), command id,
        /// progress bar text and value; then the flag change count, then per change the index of
        /// the argument whose flags change and the ";" list of flag tokens (e.g. "F_STATE_WRITE+").
        /// Example: title, message, 1, "w", "P1", "", "5", 1, 8, "F_STATE_LOCKED+" writes 5 to P1
        /// and locks argument 8.
        /// </summary>
        internal static CSendCommandListArguments parse(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_args)
        {
            int nPos = 2;
            SCLCommandData[] commands = new SCLCommandData[a_args[nPos++].IntValue];
            for (int i = 0; i < commands.Length; i++, nPos += 4)
                commands[i] = new SCLCommandData(a_args[nPos].Value, a_args[nPos + 1].Value, a_args[nPos + 2].Value, a_args[nPos + 3].Value);
            SCLParameterFlagsData[] flags = new SCLParameterFlagsData[a_args[nPos++].IntValue];
            for (int i = 0; i < flags.Length; i++, nPos += 2)
                flags[i] = new SCLParameterFlagsData(a_args[a_args[nPos].IntValue], a_args[nPos + 1].Value);
            return new CSendCommandListArguments(a_args[0].Value, a_args[1].Value, commands, flags);
        }

        private string m_strWarningDialogTitle = string.Empty;
        private string m_strWarningDialogMessage = string.Empty;
        private SCLCommandData[] m_commandsData = null;
        private SCLParameterFlagsData[] m_paramsFlags = null;
    }
}
