/*
 * Looks up each limit function of CRange by its name with Delegate.CreateDelegate, so every named
 * method must be static, take (IFunctionArgument[], IAppEnvironment) and return string. A missing
 * name or a different signature makes CreateDelegate throw, and that case fails.
 */
using System;
using IXRIRIO.DTM3730_X;
using IXRIRIO.Tests.DTMCommonTools;
using MIDETRA.DTM.PrivateFunctions;
using Xunit;

namespace IXRIRIO.Tests.DTM3730_X
{
    public class CRangeTests
    {
        // each limit as the driver calls it: by name, on its argument list
        [Theory]
        [InlineData("evaluateToleranceBand", "50..650", 300, 0, 100, 100, 5)]
        [InlineData("evaluateStepHeight", "25..975", 300, 0, 100, 100, 5)]
        [InlineData("MAX_BLOCKIERSTELLUNG", "15", 50, 30)]
        [InlineData("MAX_WSTART", "75", 120)]
        [InlineData("MAX_XRangeAnfang", "80", 150)]
        [InlineData("MAX_XRangeEnd", "40", 0, 80, 90, 0, 40)]
        [InlineData("MAX_XRangeStartPercent", "44", 60, 80, 1, 0, 0)]
        [InlineData("MIN_WENDE", "25", -30)]
        [InlineData("MIN_XRangeEnde", "100", 90)]
        [InlineData("MIN_XRangeEndPercent", "38", 20, 80, 1, 90, 1, 60)]
        public void LimitIsEvaluatedFromTheArguments(string a_strFunction, string a_strExpected, params object[] a_args)
        {
            var f = (Func<IFunctionArgument[], IAppEnvironment, string>)Delegate.CreateDelegate(
                typeof(Func<IFunctionArgument[], IAppEnvironment, string>), typeof(CRange), a_strFunction);
            // The params values become CArg cells. A CArg[] is accepted where IFunctionArgument[]
            // is expected through array covariance, and the returned text must match exactly.
            Assert.Equal(a_strExpected, f(CArg.of(a_args), new CEnv()));
        }
    }
}
