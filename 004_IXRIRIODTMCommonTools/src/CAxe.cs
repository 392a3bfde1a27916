/*
 * Describes one chart axis: its real value range, its labels and unit, and the tick values
 * (scales) drawn along it. Numeric axes get their ticks from CScale.calculateScale whenever the
 * range changes. They adopt the format that call suggests unless a printf-style format containing
 * "%" was set, and formatValue then renders values with either CAnsiCFormatter or double.ToString.
 * Axes built from segment names skip that calculation and use the segment indices as ticks, and
 * centerBarGraphs adds one more tick so bars sit between them. The initial range kept from
 * construction drives the conversion between relative 0..1 values and absolute values.
 */
using System;
using IXRIRIO.CommonTools2;


namespace IXRIRIO.DTMCommonTools
{
    public class CAxe
    {
        private double m_fMin = 0.0;
        private double m_fMax = 100.0;

        /// <summary>
        /// Tick values along the axis; min, max and width read its first and last entries, not the
        /// real range.
        /// </summary>
        private double[] m_fScales;

        private string m_strName = "";
        private string m_strShortName = "";
        private string m_strUnit = "";
        private string m_strFormat = "";
        private string[] m_strSegmentNames;

        /// <summary>
        /// Range as given at construction; setRealMin and setRealMax do not change it, so
        /// convertRelativData keeps mapping onto this original range.
        /// </summary>
        private double m_fInitMin = 0.0;
        private double m_fInitMax = 100.0;

        /// <summary>
        /// Set only by the segment-name constructor; it makes setScaleCount do nothing and makes
        /// formatScaleIndex return segment names.
        /// </summary>
        private bool m_bNamedDist = false;

        private bool m_bCenterBarGraphs = false;

        public CAxe(double a_fMin, double a_fMax)
        {
            this.m_fMin = a_fMin;
            this.m_fMax = a_fMax;
            this.m_fInitMax = a_fMax;
            this.m_fInitMin = a_fMin;
            this.setScaleCount(7);
        }

        public CAxe(double a_fMin, double a_fMax, string a_strName, string a_strShortName, string a_strUnit)
        {
            this.m_fMin = a_fMin;
            this.m_fMax = a_fMax;
            this.m_fInitMax = a_fMax;
            this.m_fInitMin = a_fMin;
            this.m_strName = a_strName;
            this.m_strShortName = a_strShortName;
            this.m_strUnit = a_strUnit;
            this.setScaleCount(7);
        }

        public CAxe(string a_strName, string a_strShortName, string a_strUnit, string[] a_strSegmentNames)
        {
            this.m_fMin = 0.0;
            this.m_fMax = a_strSegmentNames.Length - 1;
            this.m_fInitMax = 0.0;
            this.m_fInitMin = a_strSegmentNames.Length - 1;
            this.m_strName = a_strName;
            this.m_strShortName = a_strShortName;
            this.m_strUnit = a_strUnit;
            m_bNamedDist = true;


            // One extra slot holds an empty string, so that when centerBarGraphs adds a tick at
            // index n for n names, formatScaleIndex still finds a label; names A, B, C give
            // entries A, B, C and "".
            this.m_strSegmentNames = new string[a_strSegmentNames.Length + 1];
            for (int i = 0; i < a_strSegmentNames.Length; i++)
            {
                this.m_strSegmentNames[i] = a_strSegmentNames[i];
            }
            this.m_strSegmentNames[a_strSegmentNames.Length] = "";


            // Ticks are the indices 0..n-1, one per segment; with three names the scales are 0, 1,
            // 2.
            this.m_fScales = new double[a_strSegmentNames.Length];
            for (int i = 0; i < m_fScales.Length; i++)
            {
                m_fScales[i] = i;
            }
        }

        /// <summary>
        /// Only meaningful for axes built from segment names, because the setter sizes the scales
        /// from m_strSegmentNames, which the other constructors leave null. True gives n+1 ticks
        /// (0..n) so each bar sits between two ticks; false goes back to n ticks.
        /// </summary>
        public bool centerBarGraphs
        {
            get { return m_bCenterBarGraphs; }
            set
            {
                // An unchanged value returns early, so the scales are not rebuilt.
                if (value == m_bCenterBarGraphs)
                    return;

                if (value)
                {
                    m_fScales = new double[m_strSegmentNames.Length];
                }
                else
                {
                    m_fScales = new double[m_strSegmentNames.Length - 1];
                }
                for (int i = 0; i < m_fScales.Length; i++)
                {
                    m_fScales[i] = i;
                }

                m_bCenterBarGraphs = value;
            }

        }

        public double min
        {
            get { return m_fScales[0]; }
        }

        public double max
        {
            get { return m_fScales[m_fScales.Length - 1]; }
        }

        public string[] segmentNames
        {
            get { return m_strSegmentNames; }
        }

        public double realMin
        {
            get { return m_fMin; }
        }

        public double realMax
        {
            get { return m_fMax; }
        }

        public string name
        {
            set { m_strName = value; }
            get { return m_strName; }
        }

        public string shortName
        {
            set { m_strShortName = value; }
            get { return m_strShortName; }
        }

        public string unit
        {
            set { m_strUnit = value; }
            get { return m_strUnit; }
        }

        /// <summary>
        /// Span between the first and last tick rather than between realMin and realMax.
        /// </summary>
        public double width
        {
            get { return max - min; }
        }

        /// <summary>
        /// Each setter recomputes the ticks with seven as the requested count; on a segment-name
        /// axis only the stored value changes.
        /// </summary>
        public void setRealMax(double a_fMax)
        {
            m_fMax = a_fMax;
            setScaleCount(7);
        }

        public void setRealMin(double a_fMin)
        {
            m_fMin = a_fMin;
            setScaleCount(7);
        }

        /// <summary>
        /// Does nothing on segment-name axes. Otherwise a reversed range is swapped first, so
        /// setting max below min leaves realMin and realMax exchanged: min 10 and max 0 become min
        /// 0 and max 10.
        /// </summary>
        public void setScaleCount(int a_nCount)
        {
            if (m_bNamedDist)
                return;

            if (m_fMax < m_fMin)
            {
                double tmp = m_fMax;
                m_fMax = m_fMin;
                m_fMin = tmp;
            }
            string strFormat;
            // Candidate step factors and a small tolerance go to CScale.calculateScale, which also
            // returns a suggested .NET format string.
            m_fScales = CScale.calculateScale(m_fMin, m_fMax, a_nCount, 0.000000001, new double[] { 0.1, 0.2, 0.25, 0.5, 1.0 }, out strFormat);

            // A user format containing "%" is kept; any other format, including one set through
            // the format property, is overwritten by the suggestion.
            if (m_strFormat.IndexOf("%") < 0)
                m_strFormat = strFormat;
        }

        public double[] scales
        {
            get { return m_fScales; }
        }

        public string format
        {
            get { return m_strFormat; }
            set { m_strFormat = value; }
        }

        /// <summary>
        /// Linear map from 0..1 onto the initial range: with initial min 0 and max 100, 0.25 gives
        /// 25.
        /// </summary>
        public double convertRelativData(double a_fRelativ)
        {
            return (m_fInitMax - m_fInitMin) * a_fRelativ + m_fInitMin;
        }

        /// <summary>
        /// Inverse of convertRelativData: for the range 0..100, 25 gives 0.25. An initial range of
        /// zero width divides by zero, giving infinity or NaN.
        /// </summary>
        public double convertRelativDataBack(double a_fAbsolute)
        {
            return (a_fAbsolute - m_fInitMin) / (m_fInitMax - m_fInitMin);
        }

        /// <summary>
        /// A "%" marks an ANSI C style format for CAnsiCFormatter; anything else is treated as a
        /// .NET numeric format.
        /// </summary>
        public string formatValue(double a_fValue)
        {
            if (m_strFormat.IndexOf("%") >= 0)
                return CAnsiCFormatter.formatString(m_strFormat, a_fValue);
            else
                return a_fValue.ToString(m_strFormat);
        }

        /// <summary>
        /// Indexes the segment names on segment-name axes and the ticks otherwise; the index must
        /// stay within the matching array.
        /// </summary>
        public string formatScaleIndex(int a_nIndex)
        {
            if (m_bNamedDist)
                return m_strSegmentNames[a_nIndex];
            else
                return formatValue(m_fScales[a_nIndex]);
                
        }
    }
}
