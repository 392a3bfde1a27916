/*
 * Calls the global validation functions with hand-built argument lists and checks the clamped
 * values and the flags they set; each test's comment gives the argument order.
 */
using IXRIRIO.DTM3730_X;
using IXRIRIO.Tests.DTMCommonTools;
using MIDETRA.DTM.PrivateFunctions;
using Xunit;

namespace IXRIRIO.Tests.DTM3730_X
{
    public class CGlobalTests
    {
        [Fact]
        public void GlobalValidateClampsAndLocksForPositionerUpTo4()
        {
            // comm type, value, min, max, characteristic, overrange, priority, limit curves 7/8, start time, its flag, sample rate
            CArg[] args = CArg.of(1, 150, 0, 120, 0, 0, 1, 0, 0, 5, 1, 0.1);
            // The value 150 is above the maximum 120, so it is clamped to 120; with priority 1 the
            // value is locked, limit curve 7 is hidden and the start time flag goes from 1 to 0.
            Assert.True(CGlobal.globalValidate(args, new CEnv()));
            Assert.Equal(120, args[1].DoubleValue);
            Assert.Equal(TParameterFlags.ReadOnly | TParameterFlags.Disabled, args[1].ParameterFlags);
            Assert.Equal(TParameterFlags.Hidden, args[7].ParameterFlags);
            Assert.Equal(0, args[10].IntValue);

            // characteristic off with priority 0: the value goes to the maximum
            args = CArg.of(1, 50, 0, 120, 0, 0, 0, 0, 0, 20, 0, 0.1);
            CGlobal.globalValidate(args, new CEnv());
            Assert.Equal(120, args[1].DoubleValue);
            Assert.Equal(TParameterFlags.Disabled, args[9].ParameterFlags);
            Assert.Equal(1, args[10].IntValue);
        }

        [Fact]
        public void GlobalValidateTV4StyleClampsAndSetsFlagsFromPositioner5()
        {
            // 0xFF counts as characteristic off; priority 3 shows the limit curves read-only
            CArg[] args = CArg.of(1, -5, 0, 100, 0xFF, 0, 3, 0, 0, 100, 1, 8, 0);
            Assert.True(CGlobal.globalValidateTV4Style(args, new CEnv()));
            // -5 is below the minimum 0, so it is clamped to 0 and stays editable.
            Assert.Equal(0, args[1].DoubleValue);
            Assert.Equal(TParameterFlags.None, args[1].ParameterFlags);
            Assert.Equal(TParameterFlags.ReadOnly, args[8].ParameterFlags);
            Assert.Equal(TParameterFlags.Disabled, args[12].ParameterFlags);
        }

        [Fact]
        public void UpdateAfterUploadShowsOutputInAOModeAndLocksLongEditTime()
        {
            // Communication mode 3 with an edit time of 40000.
            CArg[] args = CArg.of(3, 0, "", "", 40000, 0);
            args[2].ParameterFlags = TParameterFlags.Hidden;
            // The hidden output becomes read-only, the edit time is disabled and the flag after it
            // is set to 1.
            Assert.True(CGlobal.UpdateAfterUpload(args, new CEnv()));
            Assert.Equal(TParameterFlags.ReadOnly, args[2].ParameterFlags);
            Assert.Equal(TParameterFlags.Disabled, args[4].ParameterFlags);
            Assert.Equal(1, args[5].IntValue);

            args = CArg.of(2, 0, "", "");
            // In mode 2 the field at index 3 is expected to be hidden.
            CGlobal.UpdateAfterUpload(args, new CEnv());
            Assert.Equal(TParameterFlags.Hidden, args[3].ParameterFlags);
        }
    }
}
