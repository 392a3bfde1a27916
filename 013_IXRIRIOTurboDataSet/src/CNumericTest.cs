using System;

namespace IXRIRIO.TurboDataSet
{
    /// <summary>
    /// Class for checking numeric values.
    /// </summary>
    public class CNumericTest
    {
        /// <summary>
        /// Checks if a string is a number or not.
        /// </summary>
        /// <param name="a_strTestString">string to check.</param>
        /// <returns>true if numeric.</returns>
        public static Boolean isNumeric(string a_strTestString)
        {
            if (a_strTestString == "")
                return false;

            if (a_strTestString.IndexOfAny(m_numericCharArray) >= 0)
                return false;

            try
            {
                if (a_strTestString.Length < 9)
                {
                    UInt32.Parse(a_strTestString);
                }
                else
                {
                    UInt64.Parse(a_strTestString);
                }
            }
            catch
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Char arry with all chars that do not appear in numeric
        /// </summary>
        private static char[] m_numericCharArray;

        /// <summary>
        /// Setup the m_numericCharArray.
        /// </summary>
        static CNumericTest()
        {
            string strcharList = "";
            for (int nChar = 0; nChar < 255; ++nChar)
            {
                if (nChar < 0x30 || nChar > 0x39)
                {
                    strcharList += (char)nChar;
                }
            }
            m_numericCharArray = strcharList.ToCharArray();
        }
    }
}
