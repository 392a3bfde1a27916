using MIDETRA.DTM.PrivateFunctions;
using IXRIRIO.DTMCommonTools;

namespace IXRIRIO.DTM3730_X
{
    /// <summary>
    /// collection of (multiple-use) boolean postEdit functions.
    /// </summary>
    public class CPostEditSmallFunctions
    {
        /// <summary>
        /// if one boolean option depends on another one, this function makes sure that they stay consistent.
        /// </summary>
        /// <param name="a_data">
        /// 0: controlling value: if it is 1 and value 1 is 7, value 1 is reset
        /// 1: value to be reset</param>
        /// <returns>true</returns>
        public static bool correctBinary(IFunctionArgument[] a_data, IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            if (a_data[0].IntValue == 1 && a_data[1].IntValue == 7)
            {
                a_data[1].IntValue = 0;
            }
            return true;
        }// end correctBinary

        /// <summary>
        /// Set characteristichHeight default value based on the visibility of characteristicHeight and favouredNominalRange.
        /// </summary>
        /// <param name="a_data">
        /// Order(Value):
        ///   0:characteristicHeight (result)
        ///   1:old characteristicHeight
        ///   2:favouredNominalRange
        ///   3:visibility setCharacteristicHeight
        ///   4:visibility favouredNominalRange
        /// </param>
        /// <param name="a_appEnv">Not used, just to get correct function-parameters</param>
        /// <returns>always true</returns>
        public static bool setCharacteristicHeight(IFunctionArgument[] a_data, IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            double oldCHValue = a_data[1].DoubleValue;
            double favNomRangeValue = a_data[2].DoubleValue;
            int visibilityCharHeight = a_data[3].IntValue;
            int visibilityFavNomRange = a_data[4].IntValue;

            if (visibilityCharHeight == 0)
            {
                a_data[0].DoubleValue = 100;
            }
            else
            {
                if (visibilityFavNomRange == 0 || visibilityFavNomRange == 255)
                {
                    a_data[0].DoubleValue = oldCHValue;
                }
                else
                {
                    a_data[0].DoubleValue = favNomRangeValue;
                }//else-block(visibilityFavNomRange)
            }//else-block(visibilityCharHeight)
            return true;
        }//end setCharacteristicHeight

        /// <summary>
        /// if changes at setCharacteristicHeigt are made, set the valuse of favouredNominalRange appropiriate
        /// </summary>
        /// <param name="a_data">contains the necessary informations to set DefaultValue correct</param>
        /// <param name="a_appEnv">Not used, just to get correct function-parameters</param>
        /// <returns>returns always true if no error occurs</returns>
        public static bool setFavouredNominalRangeDefaultValue(IFunctionArgument[] a_data, IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            int isSetCharHeightDefSelected = a_data[0].IntValue;
            double homeValue = a_data[1].DoubleValue;
            bool isVisibleSetUpperRangeValue = a_data[2].IntValue != 0 && a_data[2].IntValue != 255;
            int numeralSize = a_data[3].IntValue;
            double oldValue = a_data[4].DoubleValue;

            if (!isVisibleSetUpperRangeValue)
            {
                if (isSetCharHeightDefSelected == 0)
                {
                    homeValue = 100;
                }
                else
                {
                    homeValue = oldValue;
                }//else-block(isSetCharHeightDefSelected)

                if (numeralSize == 0)
                {
                    homeValue = oldValue;
                }//if-block(numeralSize)
            }//if-block(isVisibleSetUpperRangeValue)
            a_data[1].DoubleValue = homeValue;
            return true;
        }//end setFavouredNominalRangeDefaultValue

        public static bool setNominalRangeLimitDefaultValue(IFunctionArgument[] a_data, IAppEnvironment a_appEnv)
        {
            CCommon.logCall(a_data);
            int NumeralSizeController_Value = a_data[0].IntValue;
            double FavouredNominalRangeValue = a_data[3].DoubleValue;
            double CharacteristicHeightValue = a_data[4].DoubleValue;
            int DefaultSetCharacteristicHeightValue = a_data[5].IntValue;

            a_data[1].DoubleValue = 0;
            if (DefaultSetCharacteristicHeightValue == 0)
            {
                a_data[2].DoubleValue = 100;
            }
            else
            {
                if (NumeralSizeController_Value != 1)
                {
                    a_data[2].DoubleValue = FavouredNominalRangeValue;
                }
                else
                {
                    a_data[2].DoubleValue = CharacteristicHeightValue;
                }
            }
            return true;
        }//end setNominalRangeLimitDefaultValue
    }//end of class CPostEditSmallFunctions
}
