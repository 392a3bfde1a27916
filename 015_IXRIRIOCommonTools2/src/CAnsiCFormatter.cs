/*
 * Formats one double with a C printf-style format string. formatString copies plain text, turns
 * "%%" into "%", and reads each directive's flags, width, precision and length modifiers.
 * formatOne then renders the directive in the invariant culture: it builds an unsigned body, adds
 * the sign and pads to the width. CAnsiCFormatProvider plugs this into String.Format for format
 * items that contain '%'.
 */
using System;
using System.Globalization;
using System.Text;

namespace IXRIRIO.CommonTools2
{
    /// <summary>
    /// Formats numbers with ANSI C printf formats such as "%.2f", "%5d", "%e" or "%g %%", in the C locale
    /// (decimal point '.').
    /// </summary>
    public class CAnsiCFormatter
    {
        public static string formatString(string a_strFormat, double a_fValue)
        {
            StringBuilder sb = new StringBuilder();
            int i = 0;
            while (i < a_strFormat.Length)
            {
                char c = a_strFormat[i++];
                // A '%' that is the last character of the format is copied as it stands.
                if (c != '%' || i >= a_strFormat.Length)
                {
                    sb.Append(c);
                    continue;
                }
                if (a_strFormat[i] == '%')
                {
                    sb.Append('%');
                    i++;
                    continue;
                }
                string strFlags = "";
                while (i < a_strFormat.Length && "-+ 0#".IndexOf(a_strFormat[i]) >= 0)
                    strFlags += a_strFormat[i++];
                // readNumber returns -1 when no digits follow, and a width of -1 means no padding.
                int nWidth = readNumber(a_strFormat, ref i);
                int nPrecision = -1;
                if (i < a_strFormat.Length && a_strFormat[i] == '.')
                {
                    i++;
                    // A '.' with no digits after it means precision 0, as in C.
                    nPrecision = Math.Max(0, readNumber(a_strFormat, ref i));
                }
                // Length modifiers such as the 'l' in "%ld" are skipped, because the value is
                // always a double.
                while (i < a_strFormat.Length && "hlLqjzt".IndexOf(a_strFormat[i]) >= 0)
                    i++;
                // A directive cut off at the end of the format is rendered as 'f'.
                char conv = i < a_strFormat.Length ? a_strFormat[i++] : 'f';
                sb.Append(formatOne(conv, strFlags, nWidth, nPrecision, a_fValue));
            }
            return sb.ToString();
        }

        private static int readNumber(string a_str, ref int i)
        {
            int nStart = i;
            while (i < a_str.Length && Char.IsDigit(a_str[i]))
                i++;
            return i > nStart ? int.Parse(a_str.Substring(nStart, i - nStart)) : -1;
        }

        private static string formatOne(char a_conv, string a_strFlags, int a_nWidth, int a_nPrecision, double a_fValue)
        {
            CultureInfo ci = CultureInfo.InvariantCulture;
            string strBody;
            bool bNumber = true;
            switch (a_conv)
            {
                case 'd':
                case 'i':
                case 'u':
                    // Integer conversions cut the fraction toward zero, and a precision pads with
                    // leading zeros; e.g. "%.4d" of 42.9 gives "0042".
                    strBody = Math.Abs(Math.Truncate(a_fValue)).ToString("0", ci);
                    if (a_nPrecision > strBody.Length)
                        strBody = strBody.PadLeft(a_nPrecision, '0');
                    break;
                case 'x':
                case 'X':
                case 'o':
                    // Hex and octal cast the value to long, so negative values print as
                    // two's-complement digits. These conversions get no sign and no zero padding.
                    long n = (long)a_fValue;
                    strBody = a_conv == 'o' ? Convert.ToString(n, 8) : n.ToString(a_conv == 'x' ? "x" : "X", ci);
                    bNumber = false;
                    break;
                case 'e':
                case 'E':
                    // The exponent has at least two digits; e.g. "%.2e" of 1234.5 gives
                    // "1.23e+03".
                    strBody = Math.Abs(a_fValue).ToString((a_conv == 'e' ? "0." + new string('0', a_nPrecision < 0 ? 6 : a_nPrecision) + "e+00" : "0." + new string('0', a_nPrecision < 0 ? 6 : a_nPrecision) + "E+00"), ci);
                    if (a_nPrecision == 0)
                        strBody = strBody.Replace(".", a_strFlags.IndexOf('#') >= 0 ? "." : "");
                    break;
                case 'g':
                case 'G':
                    int nP = a_nPrecision < 0 ? 6 : Math.Max(1, a_nPrecision);
                    // As in C, the exponent form is used when the decimal exponent is below -4 or
                    // at least the precision; e.g. 1234567 at the default precision of 6 has
                    // exponent 6 and gives "1.23457e+06".
                    int nExp = a_fValue == 0 ? 0 : (int)Math.Floor(Math.Log10(Math.Abs(a_fValue)));
                    if (nExp < -4 || nExp >= nP)
                        strBody = Math.Abs(a_fValue).ToString("0." + new string('#', nP - 1) + (a_conv == 'g' ? "e+00" : "E+00"), ci);
                    else
                        strBody = Math.Abs(a_fValue).ToString("0." + new string('#', Math.Max(0, nP - 1 - nExp)), ci);
                    break;
                case 'c':
                    // 'c' uses the truncated value as a character code.
                    strBody = ((char)(int)a_fValue).ToString();
                    bNumber = false;
                    break;
                case 's':
                    // 's' prints the value's invariant text, cut to the precision when one is
                    // given.
                    strBody = a_fValue.ToString(ci);
                    if (a_nPrecision >= 0 && a_nPrecision < strBody.Length)
                        strBody = strBody.Substring(0, a_nPrecision);
                    bNumber = false;
                    break;
                default: // 'f', 'F'
                    // Any conversion letter not handled above also ends up here, with 6 decimals
                    // when no precision is given.
                    strBody = Math.Abs(a_fValue).ToString("F" + (a_nPrecision < 0 ? 6 : a_nPrecision), ci);
                    break;
            }
            string strSign = "";
            if (bNumber)
            {
                // The sign comes from the value; otherwise the '+' flag, and then the ' ' flag,
                // add one, with '+' taking precedence when both are given.
                if (a_fValue < 0)
                    strSign = "-";
                else if (a_strFlags.IndexOf('+') >= 0)
                    strSign = "+";
                else if (a_strFlags.IndexOf(' ') >= 0)
                    strSign = " ";
            }
            int nPad = a_nWidth - strSign.Length - strBody.Length;
            if (nPad <= 0)
                return strSign + strBody;
            // The '-' flag left-justifies and takes precedence over '0'.
            if (a_strFlags.IndexOf('-') >= 0)
                return strSign + strBody + new string(' ', nPad);
            // Zero padding goes between the sign and the digits; e.g. "%08.2f" of -3.14159 has
            // width 8, sign 1 and body 4, so 3 zeros give "-0003.14".
            if (a_strFlags.IndexOf('0') >= 0 && bNumber)
                return strSign + new string('0', nPad) + strBody;
            return new string(' ', nPad) + strSign + strBody;
        }
    }

    /// <summary>
    /// Lets String.Format take C formats: String.Format(new CAnsiCFormatProvider(), "{0:%.2f}", x).
    /// A format without '%' is a .NET format.
    /// </summary>
    public class CAnsiCFormatProvider : IFormatProvider, ICustomFormatter
    {
        public object GetFormat(Type a_formatType)
        {
            // Only ICustomFormatter is served, so String.Format sends every format item through
            // Format.
            return a_formatType == typeof(ICustomFormatter) ? this : null;
        }

        public string Format(string a_strFormat, object a_arg, IFormatProvider a_formatProvider)
        {
            // Format items that contain '%' are converted to double and rendered by the C
            // formatter; e.g. "{0:%5.1f}" of 2.5 gives "  2.5".
            if (a_strFormat != null && a_strFormat.IndexOf('%') >= 0)
                return CAnsiCFormatter.formatString(a_strFormat, Convert.ToDouble(a_arg, CultureInfo.InvariantCulture));
            if (a_arg is IFormattable)
                return ((IFormattable)a_arg).ToString(a_strFormat, CultureInfo.InvariantCulture);
            // A value that is not IFormattable uses its own ToString, and null becomes an empty
            // string.
            return a_arg == null ? "" : a_arg.ToString();
        }
    }
}
