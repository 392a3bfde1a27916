/*
 * Converts values between a stored form and display text. Most methods read a_data[0].IntValue and
 * take one direction when it is above zero and the reverse direction otherwise, so both branches
 * of a method must agree on the argument layout. The value-mapping methods format k times the
 * value and look up labels in trailing groups of arguments. Their reverse branches divide by k and
 * map a label back to its number. Numeric results of reverse branches use round-trip "r"
 * formatting in the invariant culture.
 */
using System;
using MIDETRA.DTM.PrivateFunctions;
using System.Globalization;
using System.IO;
using IXRIRIO.CommonTools2;
using System.Windows.Forms;

namespace IXRIRIO.DTMCommonTools
{
    public class CConvert
    {
        /// <summary>
        /// The fill character comes from a_data[3]: either its first character or, when the text
        /// starts with 0x, the character whose code is that hexadecimal number (Convert.ToInt16
        /// with base 16 accepts the 0x prefix). a_data[3] must not be empty, because its first
        /// character is read before the prefix test.
        /// </summary>
        public static string ConvertFilterSequence(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            if (a_data[0].IntValue > 0)
            {
                char foreignTrimChar = a_data[3].Value[0];
                if (a_data[3].Value.ToLower().StartsWith("0x"))
                {
                    foreignTrimChar = Convert.ToChar(Convert.ToInt16(a_data[3].Value, 16));
                }
                // Trailing copies of the fill character are removed, then the text is cut at the
                // first NUL, so "AB\0xy  " with a space fill gives "AB".
                string strNewValue = a_data[1].Value.TrimEnd(foreignTrimChar);
                if (strNewValue.IndexOf('\0') >= 0)
                {
                    strNewValue = strNewValue.Substring(0, strNewValue.IndexOf('\0'));
                }
                return strNewValue;
            }
            else
            {
                char foreignTrimChar = a_data[3].Value[0];
                if (a_data[3].Value.ToLower().StartsWith("0x"))
                {
                    foreignTrimChar = Convert.ToChar(Convert.ToInt16(a_data[3].Value, 16));
                }
                int length = a_data[2].IntValue;
                // The text is padded on the right up to the length in a_data[2]. Math.Max keeps
                // the pad count at zero when the text is already longer, and longer text is never
                // cut. For example, "AB" with length 5 and fill '*' gives "AB***".
                return a_data[1].Value + new string(foreignTrimChar, Math.Max(0, length - a_data[1].Value.Length));
            }
        }

        /// <summary>
        /// An optional third argument is a scale factor. The forward branch divides by it and the
        /// reverse branch multiplies by it, so the two branches undo each other. Empty input gives
        /// an empty result in both directions.
        /// </summary>
        public static string ConvertSecondsToTime(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            if (a_data[0].IntValue > 0)
            {
                if (a_data[1].Value == "")
                    return "";
                double factor = 1.0;
                if (a_data.Length == 3)
                {
                    factor = a_data[2].DoubleValue;
                }
                // The cast to long truncates toward zero, and whole seconds become ticks at
                // 10,000,000 per second. For example, 90000 with factor 1000 gives 90 s, shown as
                // 00:01:30.
                long nValue = (long)((a_data[1].DoubleValue) / factor);
                TimeSpan ts = new TimeSpan(nValue * 10000000L);
                return ts.ToString();
            }
            else
            {
                if (a_data[1].Value == "")
                    return "";

                double factor = 1.0;
                if (a_data.Length == 3)
                {
                    factor = a_data[2].DoubleValue;
                }
                // TimeSpan.Parse uses the current culture and throws on text it cannot read. For
                // example, "01:02:05" gives 3725 seconds, which is then multiplied by the factor.
                TimeSpan ts = (TimeSpan)TimeSpan.Parse(a_data[1].Value);
                double outputdouble = (double)ts.TotalSeconds;
                outputdouble *= factor;
                return outputdouble.ToString("r", CultureInfo.InvariantCulture);
            }
        }

        public static string ConvertStatus(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            return "ConvertStatus";
        }

        /// <summary>
        /// Joins codes from a table in an XML file under AppPath (file a_data[2], table a_data[3]),
        /// separating them with ';'. A row's Code is added when every bit of its BitMask is set in
        /// the status a_data[1]. For example, status 5 with masks 1, 4 and 6 yields the codes for 1
        /// and 4, because 5 &amp; 6 is 4, not 6. No match gives "".
        /// </summary>
        public static string ConvertStatusBytes(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_applicationInfo)
        {
            int nStatus = a_data[1].IntValue;
            string strAppPath = a_applicationInfo.AppPath;
            string strFile = a_data[2].Value;
            string strTableName = a_data[3].Value;

            string strReturn = "";
            TurboDataSet.CTurboDataSet ds = new TurboDataSet.CTurboDataSet();
            ds.readXml(Path.Combine(strAppPath, strFile));
            TurboDataSet.CTurboDataTable tblCodes = ds.getTable(strTableName);
            // sort(0) runs before the scan, and the sorted order is the order in which matching
            // codes are joined.
            tblCodes.sort(0);
            for (int nRow = 0; nRow < tblCodes.getRowCount(); nRow++)
            {
                string[] strData = tblCodes.getRow(nRow);
                string strBitMask = strData[tblCodes.indexOfColumn("BitMask")];
                int nBitMask = 0;
                if (strBitMask.ToLower().StartsWith("0x"))
                {
                    //integer
                    nBitMask = Convert.ToInt32(strBitMask.Substring(2), 16);
                }
                else
                {
                    nBitMask = Int32.Parse(strBitMask);
                }
                string strCode = strData[tblCodes.indexOfColumn("Code")];
                if (nBitMask != 0)
                {
                    if ((nStatus & nBitMask) == nBitMask)
                    {
                        if (strReturn != "")
                            strReturn += ";";
                        strReturn += strCode;
                    }
                }
                else
                {
                    // A zero mask matches only status 0, and its code replaces the result, so the
                    // last zero-mask row wins. With status 0 no non-zero mask can match, so
                    // nothing else is in the result.
                    if (nStatus == 0)
                    {
                        strReturn = strCode;
                    }
                }
            }
            return strReturn;
        }

        /// <summary>
        /// Computes y = k*x + offset forward and x = (y - offset) / k in reverse. For example, with
        /// k 2 and offset 1, 3 becomes 7 and 7 becomes 3.
        /// </summary>
        public static string ConvertLinearFunction(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            double dValue = a_data[1].DoubleValue;
            string strFormat = a_data[2].Value;
            double k = a_data[3].DoubleValue;
            double offset = a_data[4].DoubleValue;
            if (a_data[0].IntValue > 0)
            {
                dValue = k * dValue + offset;
                return CAnsiCFormatter.formatString(strFormat, dValue);
            }
            else
            {
                // A zero k cannot be inverted, so the reverse branch returns "" instead of
                // dividing by zero.
                if (k == 0.0)
                {
                    return "";
                }
                dValue = (dValue - offset) / k;
                return dValue.ToString("r", System.Globalization.NumberFormatInfo.InvariantInfo);
            }
        }


        /// <summary>
        /// a_data[4] counts the pairs of number and label that start at a_data[5]. With a count of
        /// 2, the pairs sit at 5,6 and 7,8.
        /// </summary>
        public static string ConvertValueEx(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            if (a_data[0].IntValue > 0)
            {
                string strTextValue = a_data[1].Value;
                string strFormat = a_data[2].Value;
                double k = a_data[3].DoubleValue;
                int nCount = a_data[4].IntValue;
                double dValue = a_data[1].DoubleValue;
                strTextValue = String.Format(new CAnsiCFormatProvider(), "{0:" + strFormat + "}", k * dValue);
                for (int i = (0); i < nCount; i++)
                {
                    double iCond = a_data[5 + i * 2].DoubleValue;
                    string strValue = a_data[6 + i * 2].Value;
                    // The raw value, not k times it, is compared within 1e-7. The loop does not
                    // stop at a match, so the last matching pair's label wins, and the formatted
                    // text remains the result when no pair matches.
                    if (Math.Abs(dValue - iCond) < 0.0000001)
                    {
                        strTextValue = strValue;
                    }
                }
                return strTextValue;
            }
            else
            {
                string strTextValue = a_data[1].Value;
                string strFormat = a_data[2].Value;
                double k = a_data[3].DoubleValue;
                int nCount = a_data[4].IntValue;
                // A zero k returns null here, not the "" that ConvertLinearFunction returns.
                if (k == 0.0)
                {
                    return null;
                }
                // The text's number is divided by k. An exactly matching label then replaces that
                // result with the pair's raw number, and a later match overrides an earlier one.
                double dValue = a_data[1].DoubleValue / k;
                for (int i = (0); i < nCount; i++)
                {
                    double iCond = a_data[5 + i * 2].DoubleValue;
                    string strValue = a_data[6 + i * 2].Value;
                    if (strTextValue == strValue)
                    {
                        dValue = iCond;
                    }
                }
                strTextValue = dValue.ToString("r", CultureInfo.InvariantCulture);
                return strTextValue;
            }
        }

        /// <summary>
        /// Works like ConvertValueEx, except that a_data[2] receives an icon index and the rest is
        /// shifted: format in a_data[3], k in a_data[4], count in a_data[5], then triples of
        /// number, label and icon from a_data[6].
        /// </summary>
        public static string ConvertValueExIcon(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            if (a_data[0].IntValue > 0)
            {
                string strTextValue = a_data[1].Value;
                MIDETRA.DTM.PrivateFunctions.IFunctionArgument StateIcon = a_data[2];
                string strFormat = a_data[3].Value;
                double k = a_data[4].DoubleValue;
                int nCount = a_data[5].IntValue;
                double dValue = a_data[1].DoubleValue;
                strTextValue = String.Format(new CAnsiCFormatProvider(), "{0:" + strFormat + "}", k * dValue);
                for (int i = (0); i < nCount; i++)
                {
                    double iCond = a_data[6 + i * 3].DoubleValue;
                    string strValue = a_data[7 + i * 3].Value;
                    int nIconIndex = a_data[8 + i * 3].IntValue;
                    // The first matching triple wins: it sets the icon and returns its label at
                    // once. Without a match the icon is left unchanged.
                    if (Math.Abs(dValue - iCond) < 0.0000001)
                    {
                        StateIcon.IconIndex = nIconIndex;
                        return strValue;
                    }
                }
                return strTextValue;
            }
            else
            {
                string strTextValue = a_data[1].Value;
                double k = a_data[4].DoubleValue;
                int nCount = a_data[5].IntValue;
                if (k == 0.0)
                {
                    return null;
                }
                double dValue = a_data[1].DoubleValue / k;
                for (int i = (0); i < nCount; i++)
                {
                    double iCond = a_data[6 + i * 3].DoubleValue;
                    string strValue = a_data[7 + i * 3].Value;
                    if (strTextValue == strValue)
                    {
                        dValue = iCond;
                    }
                }
                strTextValue = dValue.ToString("r", CultureInfo.InvariantCulture);
                return strTextValue;
            }
        }
        /// <summary>
        /// Uses ranges instead of exact numbers. Groups of four start at a_data[6]: lower bound,
        /// upper bound, label and icon index.
        /// </summary>
        public static string ConvertValueExFieldIcon(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            if (a_data[0].IntValue > 0)
            {
                string strTextValue = a_data[1].Value;
                MIDETRA.DTM.PrivateFunctions.IFunctionArgument StateIcon = a_data[2];
                string strFormat = a_data[3].Value;
                double k = a_data[4].DoubleValue;
                int nCount = a_data[5].IntValue;
                double dValue = a_data[1].DoubleValue;
                strTextValue = String.Format(new CAnsiCFormatProvider(), "{0:" + strFormat + "}", dValue * k);
                //start at 6
                int pPos = 6;
                for (int i = 1; i <= nCount; i++)
                {
                    double dCond1 = a_data[pPos].DoubleValue;
                    pPos++;
                    double dCond2 = a_data[pPos].DoubleValue;
                    pPos++;
                    string strValue = a_data[pPos].Value;
                    pPos++;
                    int nIconIndex = a_data[pPos].IntValue;
                    pPos++;
                    // Bounds are inclusive, and the first range that holds the raw value wins. An
                    // empty label keeps the formatted text but still sets the icon. For example,
                    // range 10..20 turns 15 into its label.
                    if (dValue >= dCond1 && dValue <= dCond2)
                    {
                        if (strValue == "")
                        {
                            strValue = strTextValue;
                        }
                        StateIcon.IconIndex = nIconIndex;
                        strTextValue = strValue;
                        break;
                    }
                }
                return strTextValue;
            }
            else
            {
                string strTextValue = a_data[1].Value;
                string strFormat = a_data[2].Value;
                double k = a_data[4].DoubleValue;
                int nCount = a_data[5].IntValue;
                if (k == 0.0)
                {
                    return null;
                }
                double dValue = a_data[1].DoubleValue / k;
                //start at 6
                int pPos = 6;
                for (int i = 1; i <= nCount; i++)
                {
                    double dCond1 = a_data[pPos].DoubleValue;
                    pPos++;
                    double dCond2 = a_data[pPos].DoubleValue;
                    pPos++;
                    string strValue = a_data[pPos].Value;
                    pPos++;
                    int nIconIndex = a_data[pPos].IntValue;
                    pPos++;
                    // Groups with an empty label cannot be matched from text and are skipped. A
                    // matching label becomes the midpoint of its range (10..20 gives 15), and the
                    // last match wins.
                    if (strValue.Length > 0 && strTextValue == strValue)
                    {
                        dValue = (dCond1 + dCond2) / 2.0f;
                    }
                }
                strTextValue = dValue.ToString("r", CultureInfo.InvariantCulture);
                return strTextValue;
            }
        }
    }
}
