/*
 * Checks the printf-style formatter on sample numbers and the tick scale calculation on two
 * ranges, comparing exact strings and tick arrays.
 */
using System;
using IXRIRIO.CommonTools2;
using Xunit;

namespace IXRIRIO.Tests.CommonTools2
{
    public class CCommonTools2Tests
    {
        [Fact]
        public void AnsiCFormatsLikePrintf()
        {
            Assert.Equal(" -3.14", CAnsiCFormatter.formatString("%6.2f", -3.14159));
            Assert.Equal("002.5 %", CAnsiCFormatter.formatString("%05.1f %%", 2.5));
            // 255.7 comes out as 255 in all three integer conversions, so the value is cut toward
            // zero, not rounded; %-5d pads it on the right to five characters and %x gives ff.
            Assert.Equal("+255|255  |ff", CAnsiCFormatter.formatString("%+d|%-5d|%x", 255.7));
            Assert.Equal("1.234568e+04", CAnsiCFormatter.formatString("%e", 12345.678));
            Assert.Equal("1.23457e+06 0.0001", CAnsiCFormatter.formatString("%g ", 1234567) + CAnsiCFormatter.formatString("%g", 0.0001));
            Assert.Equal("v=2.50 / 2.50", String.Format(new CAnsiCFormatProvider(), "{0:v=%.2f} / {0:0.00}", 2.5));
        }

        [Fact]
        public void ScaleStepsAndFormat()
        {
            string strFormat;
            Assert.Equal(new double[] { 0, 20, 40, 60, 80, 100 }, CScale.calculateScale(0, 100, 7, 1e-9, new double[] { 0.1, 0.2, 0.25, 0.5, 1.0 }, out strFormat));
            Assert.Equal("0", strFormat);
            // Nine ticks from -1 over a span of 2 would be 0.25 apart if evenly spaced, which fits
            // the expected two-decimal format.
            double[] ticks = CScale.calculateScale(-1, 1, 9, 1e-9, new double[] { 0.1, 0.125, 0.2, 0.25, 0.5, 1.0 }, out strFormat);
            Assert.Equal(9, ticks.Length);
            Assert.Equal(-1, ticks[0], 9);
            Assert.Equal("0.00", strFormat);
        }
    }
}
