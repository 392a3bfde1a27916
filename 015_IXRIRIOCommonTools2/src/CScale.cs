using System;

namespace IXRIRIO.CommonTools2
{
    /// <summary>
    /// Direction of a line drawn by the paint helpers.
    /// </summary>
    public enum TLineDirection
    {
        Horizontal,
        Vertikal
    }

    /// <summary>
    /// Scale (tick) calculation for axes and bar graphs.
    /// </summary>
    public class CScale
    {
        /// <summary>
        /// Ticks from a_fMin to a_fMax at a step of a candidate (e.g. 0.1, 0.2, 0.25, 0.5, 1) times a
        /// power of ten, the smallest step that gives at most a_nMaxCount ticks; a_strNetFormat gets
        /// the .NET number format with as many decimals as the step needs, e.g. 0..100 with 7 gives
        /// 0, 20, .., 100 and "0".
        /// </summary>
        public static double[] calculateScale(double a_fMin, double a_fMax, int a_nMaxCount, double a_fEpsilon, double[] a_fCandidates, out string a_strNetFormat)
        {
            double fRange = a_fMax - a_fMin;
            int nInt = (int)Math.Floor(Math.Log10(fRange - a_fEpsilon));
            double d = Math.Pow(10.0, nInt);
            double fStepDist = 0;
            double fFactor = fRange / (d * (a_nMaxCount - 1));
            int nCandidate = 0;
            double dTmp = Math.Pow(10.0, Math.Floor(Math.Log10(fFactor)));
            int nParts = Int32.MaxValue;

            while (nParts > a_nMaxCount)
            {
                double candidate = a_fCandidates[nCandidate] * dTmp;
                nCandidate++;
                if (nCandidate == a_fCandidates.Length)
                {
                    nCandidate = 0;
                    dTmp *= 10.0;
                }
                fStepDist = candidate * d;
                nParts = (int)Math.Ceiling(fRange / fStepDist - a_fEpsilon);
                if (Math.Abs(fRange / fStepDist - (int)(fRange / fStepDist)) < a_fEpsilon)
                    nParts++;
            }

            double[] fScales;
            if (nParts == 2)
            {
                fScales = new double[] { a_fMin, a_fMax };
            }
            else
            {
                double start = Math.Ceiling(a_fMin / fStepDist - a_fEpsilon);
                double end = Math.Floor(a_fMax / fStepDist + a_fEpsilon);
                fScales = new double[(int)(end - start) + 1];
                for (double i = start; i <= end; i = i + 1.0)
                    fScales[(int)(i - start)] = fStepDist * i;
            }

            int nPlaces = 0;
            string strVal = (Math.Abs((int)fStepDist - fStepDist)).ToString("0.#################", System.Globalization.CultureInfo.InvariantCulture);
            if (strVal.Length > 2)
                nPlaces = strVal.Length - 2;
            a_strNetFormat = "0";
            if (nPlaces > 0)
                a_strNetFormat = a_strNetFormat + "." + new String('0', nPlaces);
            return fScales;
        }
    }
}
