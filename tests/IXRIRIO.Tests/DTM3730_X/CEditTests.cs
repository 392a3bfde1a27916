/*
 * Calls the post-edit functions of CEdit and CPostEditSmallFunctions directly with hand-built
 * argument lists and checks the values and parameter flags they leave behind. The characteristic
 * tests use a 25-argument table, and the per-device test relies on an edited table being kept per
 * system tag.
 */
using System;
using System.Linq;
using IXRIRIO.DTM3730_X;
using IXRIRIO.Tests.DTMCommonTools;
using MIDETRA.DTM.PrivateFunctions;
using Xunit;

namespace IXRIRIO.Tests.DTM3730_X
{
    public class CEditTests
    {
        /// <summary>hot parameter, curve type, point count 11 and 11 x/y pairs</summary>
        private static CArg[] table(int a_nHot, int a_nType)
        {
            // Layout: 0 hot parameter, 1 curve type, 2 point count, then point k's x at 3 + 2k and
            // y at 4 + 2k, so args[5] and args[6] are point 1 and args[7] is the x of point 2.
            return CArg.of(new object[] { a_nHot, a_nType, 11 }.Concat(Enumerable.Repeat((object)0, 22)).ToArray());
        }

        [Theory]
        [InlineData("PostEditInternalCharacteristic", 3)]
        [InlineData("PostEditInternalCharacteristicHART", 10)]
        [InlineData("PostEditInternalCharacteristicFF", 10)]
        public void CharacteristicTypeFillsItsTable(string a_strFunction, int a_nButterfly)
        {
            // Binds the static CEdit method of that name; CreateDelegate throws if the name is
            // missing or the signature differs.
            var f = (Func<IFunctionArgument[], IAppEnvironment, bool>)Delegate.CreateDelegate(
                typeof(Func<IFunctionArgument[], IAppEnvironment, bool>), typeof(CEdit), a_strFunction);
            // Type 3 for the first function and type 10 for the HART and FF variants both give the
            // linear butterfly values checked below.
            CArg[] args = table(-1, a_nButterfly);
            Assert.True(f(args, new CEnv()));
            Assert.Equal(1.6, args[5].DoubleValue);     // linear butterfly, point 1
            Assert.Equal(8.6, args[6].DoubleValue);

            args = table(-1, 0);
            // A point count of 10 instead of 11 makes the function return false.
            args[2].IntValue = 10;
            Assert.False(f(args, new CEnv()));
        }

        [Fact]
        public void UserTableIsKeptPerDevice()
        {
            CEnv devA = new CEnv { SystemTag = "UserTableA" }, devB = new CEnv { SystemTag = "UserTableB" };
            CArg[] args = table(4, 3);                  // x of point 2 edited to 33 on device A
            args[7].DoubleValue = 33;
            // The edit is made on device A only.
            CEdit.PostEditInternalCharacteristicFF(args, devA);

            args = table(-1, 3);
            CEdit.PostEditInternalCharacteristicFF(args, devA);
            Assert.Equal(33, args[7].DoubleValue);
            args = table(-1, 3);
            CEdit.PostEditInternalCharacteristicFF(args, devB);
            // Device B, never edited, gets the type's default 31.4 for the same point.
            Assert.Equal(31.4, args[7].DoubleValue);
        }

        [Fact]
        public void StartTimeOnLocksItAtOneSamplePeriod()
        {
            // Arguments: on/off flag, start time, sample period 0.25; switched on, the start time
            // is expected to become 4 and disabled.
            CArg[] args = CArg.of(1, 0, 0.25);
            CEdit.PostEditStartTimeOnOff(args, new CEnv());
            Assert.Equal(4, args[1].IntValue);
            Assert.Equal(TParameterFlags.Disabled, args[1].ParameterFlags);

            // Switched off, the start time goes back to 0 and becomes editable again.
            args[0].IntValue = 0;
            CEdit.PostEditStartTimeOnOff(args, new CEnv());
            Assert.Equal(0, args[1].IntValue);
            Assert.Equal(TParameterFlags.None, args[1].ParameterFlags);
        }

        [Fact]
        public void DependentDefaultsFollowTheirControllingValues()
        {
            CArg[] args = CArg.of(1, 7);
            // With the first value 1, the second, 7, is expected to be reset to 0.
            CPostEditSmallFunctions.correctBinary(args, new CEnv());
            Assert.Equal(0, args[1].IntValue);

            args = CArg.of(0, 80, 90, 1, 1);            // height visible, favoured range visible: takes the favoured range
            CPostEditSmallFunctions.setCharacteristicHeight(args, new CEnv());
            Assert.Equal(90, args[0].DoubleValue);

            args = CArg.of(0, 50, 0, 1, 70);            // upper range hidden, default not selected: home goes to 100
            CPostEditSmallFunctions.setFavouredNominalRangeDefaultValue(args, new CEnv());
            Assert.Equal(100, args[1].DoubleValue);

            args = CArg.of(1, 5, 0, 60, 80, 1);         // numeral size controller 1: the limit takes the characteristic height
            CPostEditSmallFunctions.setNominalRangeLimitDefaultValue(args, new CEnv());
            Assert.Equal(0, args[1].DoubleValue);
            Assert.Equal(80, args[2].DoubleValue);
        }
    }
}
