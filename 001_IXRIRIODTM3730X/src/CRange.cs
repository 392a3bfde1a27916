/*
 * Static evaluators that each read positional IFunctionArgument values and return a range limit as
 * a string. Most of them format with "r" and the invariant culture, so the text round-trips and
 * always uses a dot as decimal separator. evaluateToleranceBand and evaluateStepHeight instead
 * join two numbers with "..", and that joining uses the current culture. MAX_XRangeStartPercent
 * and MIN_XRangeEndPercent derive their margin through oneDecimalPlace.
 */
using System;
using System.Windows.Forms;
using System.Globalization;
using MIDETRA.DTM.PrivateFunctions;
using IXRIRIO.IGfTV;
using IXRIRIO.DTMCommonTools;

namespace IXRIRIO.DTM3730_X
{
    #region CRange

    /// <summary>
    /// collection of (multiple-use) possible evaluating functions.
    /// </summary>
    public class CRange
    {
        /// <summary>
        /// evaluates the tolerance band depending on two characteristic values.
        /// </summary>
        /// <param name="currentX">characteristic point offset</param>
        /// <param name="xRangeStart">smaller range limit</param>
        /// <param name="xRangeEnd">greater range limit</param>
        /// <param name="currentRange">characteristic nominal range</param>
        /// <returns>evaluated tolerance band as string</returns>
        public static string evaluateToleranceBand(IFunctionArgument[] a_data, IAppEnvironment a_appEnv)
        {
            double currentX = a_data[0].DoubleValue;
            //multiplications with 10 to avoid rounding errors
            double xRangeStart = a_data[1].DoubleValue * 10;
            double xRangeEnd = a_data[2].DoubleValue * 10;
            double currentRange = a_data[3].DoubleValue;
            double toleranceBand = a_data[4].DoubleValue * 10;

            // Each side's distance from currentX is measured to the range limit widened by half
            // the band, then doubled. currentX is used unscaled.
            double fRight = System.Math.Abs(xRangeEnd + (toleranceBand / 2) - currentX) * 2;
            double fLeft = System.Math.Abs(xRangeStart - (toleranceBand / 2) - currentX) * 2;

            // The smaller doubled distance, but at least the band, becomes the upper bound.
            // Example: x 450, limits 40 and 60, band 5 give 400, 600 and 50. Then fRight is 350
            // and fLeft is 150, so the result is "50..150".
            if (fRight > fLeft)
            {
                if (fLeft < toleranceBand)
                {
                    fLeft = toleranceBand;
                }//if-block
                return toleranceBand + ".." + fLeft;
            }//if-block
            else
            {
                if (fRight < toleranceBand)
                {
                    fRight = toleranceBand;
                }//if-block
                return toleranceBand + ".." + fRight;
            }//else-block
        }//end EvaluateToleranceBand

        /// <summary>
        /// Works on the same argument layout as evaluateToleranceBand and returns the lower and
        /// upper limit joined by "..".
        /// </summary>
        public static string evaluateStepHeight(IFunctionArgument[] a_data, IAppEnvironment a_appEnv)
        {
            double currentX = a_data[0].DoubleValue;

            //multiplications with 10 to avoid rounding errors
            double xRangeStart = a_data[1].DoubleValue * 10;
            double xRangeEnd = a_data[2].DoubleValue * 10;
            double currentRange = a_data[3].DoubleValue;
            double toleranceBand = a_data[4].DoubleValue * 10;

            // The limits move inward by half of the band minus the range. Example: limits 40 and
            // 60, range 100, band 5 become 400, 600 and 50. That gives round(425) = 425 and
            // round(575) = 575, so the result is "425..575". Math.Round rounds midpoints to even.
            double fLow = System.Math.Round(xRangeStart + (currentRange - toleranceBand) / 2);

            double fUp = System.Math.Round(xRangeEnd + (toleranceBand - currentRange) / 2);

            return fLow + ".." + fUp;
        }

        public static string MAX_BLOCKIERSTELLUNG(IFunctionArgument[] a_data, IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            double xRangeEnd = a_data[0].DoubleValue;
            double maxStroke = a_data[1].DoubleValue;
            // Takes xRangeEnd as a percentage of maxStroke: an end of 80 and a stroke of 30 give
            // 24.
            double value = maxStroke * (xRangeEnd / 100);

            return value.ToString("r", CultureInfo.InvariantCulture);
        }//end MAX_BLOCKIERSTELLUNG

        public static string MAX_WSTART(IFunctionArgument[] a_data, IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            double currentRange = a_data[0].DoubleValue;
            // The value is the range minus 25, capped at 75: a range of 60 gives 35, and 130 gives
            // 75.
            double value = currentRange - 25;

            if (value > 75)
            {
                value = 75;
            }

            return value.ToString("r", CultureInfo.InvariantCulture);
        }//end MAX_WSTART

        public static string MAX_XRangeAnfang(IFunctionArgument[] a_data, IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            double currentRange = a_data[0].DoubleValue;

            double rangeMaxAnfang;
            // The value is the smaller of the range and 100, minus 20: a range of 150 gives 80,
            // and 50 gives 30.
            if (currentRange > 100)
            {
                rangeMaxAnfang = 100;
            }
            else
            {
                rangeMaxAnfang = currentRange;
            }

            return (rangeMaxAnfang - 20).ToString("r", CultureInfo.InvariantCulture);
        }//endMAX_XRangeAnfang

        public static string MAX_XRangeEnd(IFunctionArgument[] a_data, IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            int defaultHome = a_data[0].IntValue;
            double currentRange = a_data[1].DoubleValue;
            double favouredNominalRange = a_data[2].DoubleValue;
            int numeralSizeController = a_data[3].IntValue;
            double xRangeStart = a_data[4].DoubleValue;
            double value = 0;

            // With controller 0 the value starts at 100. Otherwise it starts at the favoured range
            // when defaultHome is 1, or at the current range in any other case.
            if (numeralSizeController == 0)
            {
                value = 100;
            }
            else
            {
                if (defaultHome != 1)
                {
                    value = currentRange;
                }
                else
                {
                    value = favouredNominalRange;
                }
            }

            // With a nonzero controller, a start above the chosen value resets it to 100. With
            // controller 0 the result is at most xRangeStart, so a start of 30 gives 30.
            if (xRangeStart > value && numeralSizeController != 0)
            {
                value = 100;
            }
            if (value > xRangeStart && numeralSizeController == 0)
            {
                value = xRangeStart;
            }
            return value.ToString("r", CultureInfo.InvariantCulture);
        }//end MAX_XRangeEnd

        public static string MAX_XRangeStartPercent(IFunctionArgument[] a_data, IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            double xRangeStart = a_data[0].DoubleValue;
            double currentRange = a_data[1].DoubleValue;
            int numeralSizeController = a_data[2].IntValue;

            // The reference range is 100 for controller 0. For a nonzero controller it is entry 3
            // when entry 4 is 1, and 100 when the start exceeds it.
            if (numeralSizeController == 0)
            {
                currentRange = 100;
            }

            if (a_data[4].IntValue == 1 && numeralSizeController != 0)
            {
                currentRange = a_data[3].DoubleValue;
            }//if-block

            if (xRangeStart > currentRange && numeralSizeController != 0)
            {
                currentRange = 100;
            }//if-block

            // The limit is the start minus 20 percent of the reference, floored at 0: a start of
            // 30 with reference 100 gives 10, and a start of 15 gives 0.
            double XRangeDiff = CRange.oneDecimalPlace((currentRange * 20) / 100);
            double topLimit = xRangeStart - XRangeDiff;
            if (topLimit < 0)
            {
                topLimit = 0;
            }
            return topLimit.ToString("r", CultureInfo.InvariantCulture);
        }//end MAX_XRangeStartPercent

        public static string MIN_WENDE(IFunctionArgument[] a_data, IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            double currentRange = a_data[0].DoubleValue;
            // The value is the range plus 25, but never below 25, which only applies to negative
            // ranges.
            double value = currentRange + 25;

            if (value < 25)
            {
                value = 25;
            }

            return value.ToString("r", CultureInfo.InvariantCulture);
        }//end MIN_WENDE

        public static string MIN_XRangeEnde(IFunctionArgument[] a_data, IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            double currentRange = a_data[0].DoubleValue;

            double rangeMaxEnde;
            // The value is the smaller of the range and 80, plus 20: a range of 90 gives 100, and
            // 50 gives 70.
            if (currentRange > 80)
            {
                rangeMaxEnde = 80;
            }
            else
            {
                rangeMaxEnde = currentRange;
            }

            return (rangeMaxEnde + 20).ToString("r", CultureInfo.InvariantCulture);
        }//end MIN_XRangeEnde

        public static string MIN_XRangeEndPercent(IFunctionArgument[] a_data, IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            double xRangeEnd = a_data[0].DoubleValue;
            double currentRange = a_data[1].DoubleValue;
            int numeralSizeController = a_data[2].IntValue;
            double favouredNominalRange = a_data[3].DoubleValue;
            int setNominalValue = a_data[4].IntValue;
            double xRangeStart = a_data[5].DoubleValue;

            // The reference range is chosen as in MAX_XRangeStartPercent, except that the favoured
            // range is argument 3 and its selector is argument 4 here.
            if (numeralSizeController == 0)
            {
                currentRange = 100;
            }
            else
            {
                if (setNominalValue == 1)
                {
                    currentRange = favouredNominalRange;
                }//if-block
            }//else-block

            if (xRangeStart > currentRange && numeralSizeController != 0)
            {
                currentRange = 100;
            }//if-block

            double XRangeDiff = CRange.oneDecimalPlace((currentRange * 20) / 100);
            // The limit is the end plus 20 percent of the reference. With controller 0 and an end
            // of 10 this gives 30, and a start of 25 then turns it into 25 × 0.2 = 5.
            double topLimit = xRangeEnd + XRangeDiff;
            if (topLimit > xRangeStart && numeralSizeController == 0)
            {
                topLimit = xRangeStart * 0.2;
            }
            return topLimit.ToString("r", CultureInfo.InvariantCulture);
        }//end MIN_XRangeEndPercent

        /// <summary>
        /// rounds a number with one decimal places
        /// </summary>
        /// <param name="a_fNumber">the number as Double</param>
        /// <returns>the rounded number as Double</returns>
        public static double oneDecimalPlace(double a_fNumber)
        {
            // Truncates toward zero through an int cast rather than rounding: 12.37 gives 12.3,
            // and -1.25 gives -1.2.
            a_fNumber *= 10.0;
            int i = (int)a_fNumber;
            double d = (double)i / 10.0;
            return d;
        }
    }
    #endregion
}
