/*
 * Static helpers shared by the DTM tools. They cover a lenient number parser that accepts either a
 * comma or a dot as decimal separator, and a lookup of the resources folder either beside the
 * assembly or in the registry. They also parse '|'-separated enum flags and turn a function
 * argument into a Color. The methods keep no state and can be called in any order.
 */
using System;
using System.Diagnostics;
using MIDETRA.DTM.PrivateFunctions;
using System.Windows.Forms;
using Microsoft.Win32;
using System.Drawing;

namespace IXRIRIO.DTMCommonTools
{
    public class CCommon
    {
        #region general logging

        public static void logCall(IFunctionArgument[] a_args)
        {
            StackTrace trace = new StackTrace(true);
        }

        #endregion

        /// <summary>
        /// Returns false with 0.0 for null or blank input, for any character other than digits,
        /// signs, e, E, dot or comma, for a string without digits, or for text Double.Parse
        /// rejects. Commas become dots before the invariant parse, so "1,5" gives 1.5, while
        /// "1,000.5" becomes "1.000.5" and fails.
        /// </summary>
        public static bool tryParseDouble(string a_strValue, out double a_fDouble)
        {
            if (a_strValue == null || a_strValue.Length == 0)
            {
                a_fDouble = 0.0;
                return false;
            }

            a_strValue = a_strValue.Trim();
            if (a_strValue.Length == 0)
            {
                a_fDouble = 0.0;
                return false;
            }

            bool bContainsDigit = false;
            foreach (char c in a_strValue)
            {
                if (Char.IsDigit(c))
                {
                    bContainsDigit = true;
                    continue;
                }

                // vool. teilbedingung enhalten
                if (c == '-' || c == '+' || c == 'e' || c == 'E' || c == '.' || c == ',')
                    continue;

                // wenn hier, dann ungueltiges zeichen gefunden
                a_fDouble = 0.0;
                return false;                
            }

            // keine ziffer entahlten
            if (!bContainsDigit)
            {
                a_fDouble = 0.0;
                return false;
            }
            
    

            try
            {
                a_fDouble = Double.Parse(a_strValue.Replace(',', '.'), System.Globalization.NumberFormatInfo.InvariantInfo);
            }
            catch (Exception)
            {
                a_fDouble = 0.0;
                return false;
            }

            return true;
        }

        public static string getResourcePath(string a_strModule)
        {
            // Outside the GAC the resources folder sits next to the assembly. A path ending in
            // bin\debug, in any case, is first cut back to the project folder, so C:\x\bin\Debug
            // gives C:\x\resources\ with a trailing separator.
            if (!System.Reflection.Assembly.GetExecutingAssembly().GlobalAssemblyCache)
            {
                string strPath = System.Reflection.Assembly.GetExecutingAssembly().Location;
                strPath = System.IO.Path.GetDirectoryName(strPath);
                if (strPath.ToLower().EndsWith("bin\\debug"))
                    strPath = strPath.Substring(0, strPath.Length - ("\\bin\\debug").Length);
                strPath = System.IO.Path.Combine(strPath, "resources") + System.IO.Path.DirectorySeparatorChar;
                return strPath;
            }
            else
            {
                // When the assembly is in the GAC, the path comes from the ResourcePath value
                // under the module's key; a missing key raises an exception naming it.
                RegistryKey pKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\IXRIRIO AG\\DTMMaster\\" + a_strModule);

                if (pKey == null)
                    throw new Exception("Unable to open: HKEY_LOCAL_MACHINE\\SOFTWARE\\IXRIRIO AG\\DTMMaster\\" + a_strModule);

                string strResources = pKey.GetValue("ResourcePath").ToString();
                pKey.Close();

                return strResources;
            }
        }

        public static Enum convertEnum(Type a_enum, string a_strValue)
        {
            // Turns "A|B" into "A, B", the form Enum.Parse uses for combined flags; matching
            // ignores case, and an unknown name makes Enum.Parse throw.
            return (Enum)Enum.Parse(a_enum, a_strValue.Replace("|",", "), true);
        }

        public static Color colorFromString(IFunctionArgument a_Item)
        {
            string strValue = a_Item.Value;
            // With ten characters, chars 2-3 are alpha, 4-5 blue, 6-7 green and 8-9 red, so the
            // string is laid out as alpha, blue, green, red.
            if (strValue.ToLower().StartsWith("0x"))
            {
                if (strValue.Length == 10)
                {
                    Color col = Color.FromArgb(
                        (int)Convert.ToByte(strValue.Substring(2, 2), 16),
                        (int)Convert.ToByte(strValue.Substring(8, 2), 16),
                        (int)Convert.ToByte(strValue.Substring(6, 2), 16),
                        (int)Convert.ToByte(strValue.Substring(4, 2), 16));
                    return col;
                }
                else
                {
                    // Shorter hex values put red in the lowest byte, then green, then blue, so
                    // 0x0000FF gives pure red; alpha is always 255.
                    int nColor = Convert.ToInt32(strValue.Substring(2), 16);
                    return Color.FromArgb(
                        nColor & 0xFF,
                        (nColor >> 8) & 0xFF,
                        (nColor >> 16) & 0xFF);
                
                }
                    
            }
            else
            {
                // A name Color.FromName does not know yields alpha 0, and the argument is then
                // read as a number with the same byte order as above.
                Color col = Color.FromName(strValue);
                if (col.A == 0)
                {
                    int nColor = a_Item.IntValue;
                    return Color.FromArgb(
                        nColor & 0xFF,
                        (nColor >> 8) & 0xFF,
                        (nColor >> 16) & 0xFF);
                
                }
                return col;
            }
        }
    }
}
