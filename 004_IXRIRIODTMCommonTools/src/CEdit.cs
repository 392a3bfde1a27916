/*
 * Provides helpers that run on an array of function arguments. Factories build editor controls,
 * and arithmetic helpers write their result into a_data[0]. Message-box checks can refuse an
 * operation by returning false, and other helpers set flags or values on the arguments. Several
 * methods walk the array with a running position, so counts read earlier decide where later fields
 * sit. preActionAbortMessageBox reads device values by attaching two static handlers, starting an
 * asynchronous read and blocking on a shared AutoResetEvent until a handler signals; the static
 * fields carry the result from handler to caller.
 */
using System;
using System.Threading;
using MIDETRA.DTM.PrivateFunctions;
using System.Windows.Forms;
using IXRIRIO.CommonTools2;
using System.Globalization;

namespace IXRIRIO.DTMCommonTools
{
    public class CEdit
    {
        /* Static Members */
        private static AutoResetEvent m_communicationEvent = new AutoResetEvent(false);
        /// <summary>
        /// Holds the item whose read is awaited, and the read handler ignores results for any other
        /// item. Like the fields beside it, it is static, so all calls share one pending read.
        /// </summary>
        private static string m_strCurrentReadItem = null;
        private static string m_strReadAsyncValue = "";
        /// <summary>
        /// A non-empty value after a wait means the read failed; the error handler never leaves it
        /// empty.
        /// </summary>
        private static string m_strErrorText = "";
        /* Static Members end */

        /// <summary>
        /// Function Error result. Set MessageEvent.
        /// </summary>
        /// <param name="a_EventArgs"></param>
        static void communication_ErrorAsyncEvent(MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs a_EventArgs)
        {
            // Stores the response text, substituting a fixed text when it is empty, so that a
            // non-empty m_strErrorText signals failure. It does not check which item failed, then
            // wakes the waiting caller.
            m_strErrorText = a_EventArgs.ResponseCodeText;
            if (m_strErrorText == "")
                m_strErrorText = "Unknown error.";
            m_communicationEvent.Set();
        }

        /// <summary>
        /// Function Read Result. Set MessageEvent and store the current value.
        /// </summary>
        /// <param name="a_ReadEventArgs"></param>
        static void communication_ReadAsyncEvent(MIDETRA.DTM.PrivateFunctions.IReadItemEventArgs a_ReadEventArgs)
        {
            // Results for other items are dropped without signalling, so the caller keeps waiting
            // for its own item.
            if (a_ReadEventArgs.Item != m_strCurrentReadItem)
                return;
            m_strReadAsyncValue = a_ReadEventArgs.Value;
            m_communicationEvent.Set();
        }

        public static MIDETRA.DTM.PrivateFunctions.IExternGUIControl EditBitField(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            CEditBitFieldControl externGUIControl = new CEditBitFieldControl(a_data, a_appEnv);
            return externGUIControl;
        }

        public static MIDETRA.DTM.PrivateFunctions.IExternGUIControl EditLineXY(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            // The resource manager keyed by the version name is given the environment's language
            // before the control is built.
            CStaticLanguage.getRm(a_appEnv.VersionInformationName).setLanguage(a_appEnv.Language);
            CEditLine f = new CEditLine(a_data, a_appEnv);

            return f;
        }

        public static MIDETRA.DTM.PrivateFunctions.IExternGUIControl EditTimeSpan(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            return new CEditTimeSpanControl(a_data, a_appEnv);
        }

        /// <summary>
        /// Multiplies a_data[1] onward into a_data[0]. With no operands the result is 1.0, and 2, 3
        /// and 4 give 24.
        /// </summary>
        public static bool MathMULEdit(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            double square = 1.0;
            for (int i = 1; i < a_data.Length; i++)
            {
                square *= a_data[i].DoubleValue;
            }
            a_data[0].DoubleValue = square;
            return true;
        }

        /// <summary>
        /// Subtracts a_data[2] onward from a_data[1] and stores the result in a_data[0], so 10, 3
        /// and 2 give 5. At least two arguments are needed.
        /// </summary>
        public static bool MathSUBEdit(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            double square = a_data[1].DoubleValue;
            for (int i = 2; i < a_data.Length; i++)
            {
                square -= a_data[i].DoubleValue;
            }
            a_data[0].DoubleValue = square;
            return true;
        }

        /// <summary>
        /// When the integer values of a_data[0] and a_data[1] differ, shows an information box
        /// whose two texts come from a_data[2] split at its first carriage return. It always
        /// returns true, so it never blocks the operation.
        /// </summary>
        public static bool modifiedValueMessageBox(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            if (a_data[0].IntValue != a_data[1].IntValue)
            {
                string strText, strDesc;
                splitMessageBoxText(a_data[2].Value, out strText, out strDesc);

                a_appEnv.ShowMessage(strText, strDesc, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information, MessageBoxDefaultButton.Button1);
            }
            return true;
        }

        public static bool PostEditAlarmSet(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_applicationInfo)
        {
            // Differences under 1e-10 count as unchanged, so rounding noise does not set the
            // highlight. The flag is set or cleared on every call, so it follows the current
            // state.
            bool bChanged = (Math.Abs(a_data[0].DoubleValue - a_data[1].DoubleValue) >= 1e-10);
            // 2 = highlight red
            if (bChanged)
                a_data[0].ParameterFlags |= TParameterFlags.highlight;
            else
                a_data[0].ParameterFlags &= ~TParameterFlags.highlight;
            return true;
        }

        /// <summary>
        /// Ask da user if a parameter with a flag "MessageBoxConfirmChange" is changed.
        /// </summary>
        /// <param name="a_data">Array of FunctionArguments; a_data[0] = NewValue, a_data[1] = OldValue, a_data[2] = Message to display</param>
        /// <param name="a_appEnv">IAppEnvironment reference</param>
        /// <returns>Return false if the user wants to cancel the operation</returns>
        public static bool PostEditBeforeWrite(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            // Defaults to true so that an unchanged value proceeds without a prompt.
            bool bReadPara = true;
            // Only integer values are compared. The box's default is its second button, Cancel, so
            // pressing Enter aborts.
            if (a_data[0].IntValue != a_data[1].IntValue)
            {
                // if value is changed, open a message box ( Return false if the user presses cancel = operation abort)
                bReadPara = (a_appEnv.ShowMessage(a_data[2].Value, a_appEnv.VersionInformationName, MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2) == DialogResult.OK);
            }
            return bReadPara;
        }

        /// <summary>
        /// Function that copies a data to another data
        /// </summary>
        /// <param name="a_data">Array of function arguments: a_data[0] = source data, a_data[1] = destination data </param>
        public static bool PostEditCopyDataToData(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            a_data[1].Value = a_data[0].Value;
            return true;
        }

        /// <summary>
        /// Function that opens an abort messagebox if the read value matches one of the predefined 
        /// </summary>
        /// <param name="a_data">Array of function arguments:
        /// a_data[0] = Identifier count,
        /// itarate a_data[0] times:
        ///  a_data[1] = idendifier,
        ///  a_data[2] = idendifier type (r/R for read sdp data, number for static)
        ///  a_data[3] = condition cound
        ///  iterate
        ///   a_data[4] = conditionStart
        ///   a_data[5] = conditionEnd
        ///   a_data[6] = text
        /// and finally
        ///  a_data[7] = continue, if multi-select
        ///  </param>
        public static bool preActionAbortMessageBox(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            ICommunication i_com = a_appEnv.Communication;
            // Without a communication object nothing can be read, so the action is refused.
            if (i_com == null)
                return false;

            int nCountIdentifier = a_data[0].IntValue;
            int nPosition = 1;

            // Handlers are attached on each call and detached in the finally block, so they do not
            // pile up across calls and are removed on every return path.
            i_com.ReadAsyncEvent += new MIDETRA.DTM.PrivateFunctions.ReadResultEventHandler(communication_ReadAsyncEvent);
            i_com.ErrorAsyncEvent += new MIDETRA.DTM.PrivateFunctions.CommunicationResultEventHandler(communication_ErrorAsyncEvent);
            try
            {
                // Clears any earlier signal and error so the first wait cannot end on a stale
                // result.
                m_communicationEvent.Reset();
                m_strErrorText = "";
                for (int i = 0; i < nCountIdentifier; i++)
                {
                    string strIdent = a_data[nPosition].Value;
                    nPosition++;
                    int nValue = 0;
                    String strValueOrTag = a_data[nPosition].Value;
                    nPosition++;

                    // A tag of r or R means the value is read from the device; any other tag is
                    // itself the integer value to test.
                    if (strValueOrTag.ToLower() == "r")
                    {
                        // The item name is set before readAsync so the handler can match the
                        // result. WaitOne has no timeout and blocks until either handler signals,
                        // and the AutoResetEvent resets itself for the next read.
                        m_strCurrentReadItem = strIdent;
                        i_com.readAsync(strIdent);
                        m_communicationEvent.WaitOne();

                        // if the read failes, display an error message
                        if (m_strErrorText != "")
                        {
                            a_appEnv.ShowMessage(m_strErrorText, a_appEnv.VersionInformationName, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
                            return false;
                        }

                        // if this fails, assume that the value is empty
                        try
                        {
                            // An empty or non-integer reading is treated as 0 instead of failing.
                            if (m_strReadAsyncValue != "")
                                nValue = int.Parse(m_strReadAsyncValue);
                        }
                        catch
                        {
                        }
                    }
                    else
                    {
                        // The tag argument, one position back, is read as the integer value.
                        nValue = a_data[nPosition - 1].IntValue;
                    }

                    int nConditionCount = a_data[nPosition].IntValue;
                    nPosition++;

                    for (int j = 0; j < nConditionCount; j++)
                    {
                        int nStart = a_data[nPosition].IntValue;
                        nPosition++;
                        int nEnd = a_data[nPosition].IntValue;
                        nPosition++;

                        string strMessage = a_data[nPosition].Value;
                        nPosition++;
                        // Bounds are inclusive. The first range that holds the value shows its
                        // message as an error and aborts, leaving the remaining arguments unread;
                        // for example, value 5 with range 0..10 aborts.
                        if (nValue >= nStart && nValue <= nEnd)
                        {
                            a_appEnv.ShowMessage(strMessage, a_appEnv.VersionInformationName, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
                            return false; // abort
                        }
                    }
                }

                // if multiselect, ask the user if the multiselect loop should be aborted
                string strContinueMessage;
                // An argument left over after all groups is an optional confirmation text. If it
                // is non-empty, any answer other than OK aborts.
                if (a_data.Length - 1 >= nPosition)
                {
                    strContinueMessage = a_data[nPosition].Value;
                    nPosition++;
                    if (strContinueMessage != "")
                    {
                        if (a_appEnv.ShowMessage(strContinueMessage, a_appEnv.VersionInformationName, MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1) != DialogResult.OK)
                        {
                            return false;
                        }
                    }
                }

                return true;
            }
            finally
            {
                // Removing a newly created delegate works because delegates on the same static
                // method compare equal.
                i_com.ReadAsyncEvent -= new MIDETRA.DTM.PrivateFunctions.ReadResultEventHandler(communication_ReadAsyncEvent);
                i_com.ErrorAsyncEvent -= new MIDETRA.DTM.PrivateFunctions.CommunicationResultEventHandler(communication_ErrorAsyncEvent);
            }
        }

        /// <summary>
        /// Function that sets flags depending on the value
        /// </summary>
        /// <param name="a_data">Array of function arguments. First one parameters, next one. Added each bit with its name without "E_" or "F_" and last char a flag "+" or "-" e.g. "T_disabled+"</param>
        public static bool prePostSetFlags(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            int nPosition = 1;
            // Each of the a_data[0] groups holds a value, a field count n, n target arguments and
            // a condition count. Each condition then has a start, an end and n flag texts, one per
            // target. A condition that does not hold is skipped by n positions. When none holds,
            // the n texts after the conditions are applied instead. For example, value 5 with n 1
            // and condition 0..10 carrying "T_disabled+" sets that tree flag on the target.
            for (int nCount = 0; nCount < a_data[0].IntValue; nCount++)
            {
                double dValue = a_data[nPosition].DoubleValue;
                nPosition++;
                int nFieldCount = a_data[nPosition].IntValue;
                nPosition++;
                int nFieldPosition = nPosition;
                nPosition += nFieldCount;
                int nConditionCount = a_data[nPosition].IntValue;
                nPosition++;

                bool bFound = false;
                for (int nCondition = 0; nCondition < nConditionCount; nCondition++)
                {
                    double dCondStart = a_data[nPosition].DoubleValue;
                    nPosition++;
                    double dCondEnd = a_data[nPosition].DoubleValue;
                    nPosition++;

                    // There is no break, so every matching condition applies its texts in order,
                    // and later texts can undo earlier ones.
                    if (dValue >= dCondStart && dValue <= dCondEnd) // if condition match
                    {
                        for (int nField = 0; nField < nFieldCount; nField++)
                        {
                            String strFlagVal = a_data[nPosition].Value;
                            nPosition++;

                            // process all flags in string
                            string[] flags = strFlagVal.Split(new char[] { ',', ';', '|' });
                            // One text may hold several flags separated by comma, semicolon or
                            // bar, such as "T_disabled+;E_highlight-".
                            foreach (string flag in flags)
                            {
                                string uppedFlag = flag.Trim();
                                // The last character picks the action: + adds the flag and any
                                // other character removes it. An empty entry, such as one from a
                                // trailing separator, has no last character and throws.
                                char addRem = uppedFlag[uppedFlag.Length - 1];
                                uppedFlag = uppedFlag.Substring(0, uppedFlag.Length - 1);

                                // A T_ prefix names a tree-item flag; otherwise the first two
                                // characters are dropped and the rest names a parameter flag.
                                // Enum.Parse ignores case and throws on an unknown name.
                                if (uppedFlag.StartsWith("T_"))
                                {
                                    uppedFlag = uppedFlag.Substring(2);
                                    TTreeItemFlags treeItemFlags = (TTreeItemFlags)Enum.Parse(typeof(TTreeItemFlags), uppedFlag, true);
                                    if (addRem == '+')
                                        a_data[nFieldPosition + nField].TreeItemFlags |= treeItemFlags;
                                    else
                                        a_data[nFieldPosition + nField].TreeItemFlags &= ~treeItemFlags;
                                }
                                else
                                {
                                    uppedFlag = uppedFlag.Substring(2);    // cut off "T_" or "E_"
                                    TParameterFlags paramFlags = (TParameterFlags)Enum.Parse(typeof(TParameterFlags), uppedFlag, true);
                                    if (addRem == '+')
                                        a_data[nFieldPosition + nField].ParameterFlags |= paramFlags;
                                    else
                                        a_data[nFieldPosition + nField].ParameterFlags &= ~paramFlags;
                                }
                            }
                        }
                        bFound = true;
                    }
                    else
                        nPosition += nFieldCount;
                }

                // No condition matched, so the fallback texts are applied.
                if (!bFound)
                {
                    for (int nField = 0; nField < nFieldCount; nField++)
                    {
                        String strFlagVal = a_data[nPosition].Value;
                        nPosition++;

                        // process all flags in string
                        string[] flags = strFlagVal.Split(new char[] { ',', ';', '|' });
                        foreach (string flag in flags)
                        {
                            string uppedFlag = flag.Trim();
                            char addRem = uppedFlag[uppedFlag.Length - 1];
                            uppedFlag = uppedFlag.Substring(0, uppedFlag.Length - 1);

                            if (uppedFlag.StartsWith("T_"))
                            {
                                uppedFlag = uppedFlag.Substring(2);
                                TTreeItemFlags treeItemFlags = (TTreeItemFlags)Enum.Parse(typeof(TTreeItemFlags), uppedFlag, true);
                                if (addRem == '+')
                                    a_data[nFieldPosition + nField].TreeItemFlags |= treeItemFlags;
                                else
                                    a_data[nFieldPosition + nField].TreeItemFlags &= ~treeItemFlags;
                            }
                            else
                            {
                                uppedFlag = uppedFlag.Substring(2);    // cut off "T_" or "E_"
                                TParameterFlags paramFlags = (TParameterFlags)Enum.Parse(typeof(TParameterFlags), uppedFlag, true);
                                if (addRem == '+')
                                    a_data[nFieldPosition + nField].ParameterFlags |= paramFlags;
                                else
                                    a_data[nFieldPosition + nField].ParameterFlags &= ~paramFlags;
                            }
                        }
                    }
                }
            }
            return true;
        }

        public static bool setInfinityToLimitValue(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            // Infinities are clamped to the float range, about ±3.4e38. Finite values and NaN are
            // left unchanged.
            if (double.IsPositiveInfinity(a_data[0].DoubleValue))
                a_data[0].DoubleValue = Single.MaxValue;
            else if (double.IsNegativeInfinity(a_data[0].DoubleValue))
                a_data[0].DoubleValue = Single.MinValue;
            return true;
        }//setInfinityToLimitValue()

        public static bool setPathName(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            return true;
        }

        /// <summary>
        /// Function that splits the predefined message box text at the first carriage return
        /// </summary>
        /// <param name="a_strText">text to split</param>
        /// <param name="a_strOutText">out: text</param>
        /// <param name="a_strOutDesc">out: Description</param>
        public static void splitMessageBoxText(string a_strText, out string a_strOutText, out string a_strOutDesc)
        {
            // The text is split only when the carriage return is neither the first nor the last
            // character. Otherwise the whole text is the first part and the second part is empty.
            int pos = a_strText.IndexOf('\r');
            if (pos > 0 && pos < a_strText.Length - 1)
            {
                a_strOutText = a_strText.Substring(0, pos).Replace("\r", "").Replace("\n", "");
                // The second part starts right after the carriage return, so "Title\r\nBody" gives
                // "Title" and "\nBody".
                a_strOutDesc = a_strText.Substring(pos + 1);
            }
            else
            {
                a_strOutText = a_strText;
                a_strOutDesc = "";
            }
        }

        public static bool substringValueAndConvert(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            int nStart = a_data[1].IntValue;
            int nLength = a_data[2].IntValue;
            double dFactor = a_data[3].DoubleValue;
            bool bReturn;
            // The substring must fit inside the text; a text that is too short returns false and
            // leaves a_data[0] unchanged.
            if (a_data[0].Value.Length >= nStart + nLength)
            {
                try
                {
                    // A comma counts as a decimal point and the invariant culture is used. For
                    // example, "AB12,5X" with start 2, length 4 and factor 2 gives 25, which is
                    // written back to a_data[0]. A parse error or a negative start is caught and
                    // returns false.
                    a_data[0].DoubleValue = (double.Parse(a_data[0].Value.Substring(nStart, nLength).Replace(",", "."), CultureInfo.InvariantCulture) * dFactor);
                    bReturn = true;
                }
                catch (Exception)
                {
                    bReturn = false;
                }
            }
            else
            {
                return false;
            }
            return bReturn;
        }
    }
}
