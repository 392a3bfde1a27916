/*
 * Calls the CConvert, CRange and CMath functions directly with CArg cells and a fresh CEnv and
 * compares the returned text or the changed cells. In most conversions the first argument gives
 * the direction: 1 is device value to display text and 0 is the way back.
 */
using System.IO;
using IXRIRIO.DTMCommonTools;
using Xunit;

namespace IXRIRIO.Tests.DTMCommonTools
{
    public class CConvertTests
    {
        [Fact]
        public void FilterSequenceTrimsAndPads()
        {
            // Direction 1 strips the trailing fill character: "ABC###" with filler "#" gives
            // "ABC".
            Assert.Equal("ABC", CConvert.ConvertFilterSequence(CArg.of(1, "ABC###", 6, "#"), new CEnv()));
            // The filler is given in hex here. The expected text also stops at the embedded NUL,
            // so "x" is dropped as well.
            Assert.Equal("AB", CConvert.ConvertFilterSequence(CArg.of(1, "AB\0x  ", 6, "0x20"), new CEnv()));
            // Direction 0 pads to the length of 6. An input that is already longer is expected
            // back unchanged rather than cut.
            Assert.Equal("ABC###", CConvert.ConvertFilterSequence(CArg.of(0, "ABC", 6, "#"), new CEnv()));
            Assert.Equal("ABCDEFG", CConvert.ConvertFilterSequence(CArg.of(0, "ABCDEFG", 6, "#"), new CEnv()));
        }

        [Fact]
        public void SecondsToTimeAndBack()
        {
            // 90061 s is 86400 + 3600 + 60 + 1, which is 1 day, 1 hour, 1 minute and 1 second.
            Assert.Equal("1.01:01:01", CConvert.ConvertSecondsToTime(CArg.of(1, 90061), new CEnv()));
            // The expected "00:01:40" is 100 s, which is 1000 divided by the third argument of 10.
            Assert.Equal("00:01:40", CConvert.ConvertSecondsToTime(CArg.of(1, 1000, 10), new CEnv()));
            Assert.Equal("90061", CConvert.ConvertSecondsToTime(CArg.of(0, "1.01:01:01"), new CEnv()));
        }

        [Fact]
        public void StatusBytesFromTableUnderAppPath()
        {
            // A unique temporary directory serves as AppPath, so the table file name in the
            // arguments is found under it and parallel runs don't clash.
            string dir = Path.Combine(Path.GetTempPath(), "dtmct_" + System.Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            File.WriteAllText(Path.Combine(dir, "status.xml"), "<?xml version=\"1.0\"?><S>"
                + "<Codes><BitMask>0x1</BitMask><Code>Low</Code></Codes>"
                + "<Codes><BitMask>4</BitMask><Code>Fault</Code></Codes>"
                + "<Codes><BitMask>0</BitMask><Code>OK</Code></Codes></S>");
            CEnv env = new CEnv { AppPath = dir };

            // 7 has bits 1, 2 and 4 set. The masks 0x1 and 4 match, and their codes are joined
            // with ";".
            Assert.Equal("Low;Fault", CConvert.ConvertStatusBytes(CArg.of(1, 7, "status.xml", "Codes"), env));
            // A value of 0 sets no bit, so it is expected to match the entry with mask 0.
            Assert.Equal("OK", CConvert.ConvertStatusBytes(CArg.of(1, 0, "status.xml", "Codes"), env));
            Assert.Equal("ConvertStatus", CConvert.ConvertStatus(CArg.of(1, 0), env));
            Directory.Delete(dir, true);
        }

        [Fact]
        public void LinearFunctionBothWays()
        {
            // Forward: 2 × 3 + 1 = 7, formatted with "%.1f".
            Assert.Equal("7.0", CConvert.ConvertLinearFunction(CArg.of(1, 2, "%.1f", 3, 1), new CEnv()));
            // Reverse: (7 − 1) / 3 = 2.
            Assert.Equal("2", CConvert.ConvertLinearFunction(CArg.of(0, 7, "%.1f", 3, 1), new CEnv()));
            // With a factor of 0 the reverse has no result, and an empty string is expected.
            Assert.Equal("", CConvert.ConvertLinearFunction(CArg.of(0, 7, "%.1f", 0, 1), new CEnv()));
        }

        [Fact]
        public void ValueWithIconBothWays()
        {
            // direction, value, icon cell, format, factor, count, then (condition, text, icon) triples
            CArg[] args = CArg.of(1, 2, "", "%.1f", 1, 2, 1, "one", 5, 2, "two", 6);
            // Value 2 matches the second triple, so its text is returned and its icon 6 is written
            // into the icon cell, argument 2.
            Assert.Equal("two", CConvert.ConvertValueExIcon(args, new CEnv()));
            Assert.Equal(6, args[2].Icon);
            // 3 matches no condition, so the value is formatted with "%.1f" instead.
            args[1].Value = "3";
            Assert.Equal("3.0", CConvert.ConvertValueExIcon(args, new CEnv()));

            // In direction 0 a text is mapped back to its condition value, and an unmatched value
            // passes through as it is.
            args[0].Value = "0";
            args[1].Value = "two";
            Assert.Equal("2", CConvert.ConvertValueExIcon(args, new CEnv()));
            args[1].Value = "4";
            Assert.Equal("4", CConvert.ConvertValueExIcon(args, new CEnv()));

            // ValueEx: (condition, text) pairs; FieldIcon: (from, to, text, icon) ranges
            Assert.Equal("off", CConvert.ConvertValueEx(CArg.of(1, 0, "%.0f", 1, 1, 0, "off"), new CEnv()));
            CArg[] field = CArg.of(1, 15, "", "%.0f", 1, 1, 10, 20, "mid", 3);
            // 15 lies in the range 10..20, so the range's text "mid" and its icon 3 are expected.
            Assert.Equal("mid", CConvert.ConvertValueExFieldIcon(field, new CEnv()));
            Assert.Equal(3, field[2].Icon);
        }

        [Fact]
        public void RangesExtendAndPick()
        {
            // The span 10..20 is 10 wide, and 10 % of it widens each end by 1.
            Assert.Equal("9..21", CRange.RangeExtendInPercent(CArg.of(10, 20, 10), new CEnv()));
            // 15 lies in the second of the 2 ranges, 12..20.
            Assert.Equal("12..20", CRange.RangeMultiple(CArg.of(15, 2, 0, 10, 12, 20), new CEnv()));
            // 30 lies in neither range, and the first range is expected.
            Assert.Equal("0..10", CRange.RangeMultiple(CArg.of(30, 2, 0, 10, 12, 20), new CEnv()));
        }

        [Fact]
        public void MathOnArguments()
        {
            Assert.Equal("6.5", CMath.MathADD(CArg.of(1, 2, 3.5), new CEnv()));
            // Subtraction and division run left to right: 10 − 3 − 2 = 5 and 10 / 2 / 2 = 2.5.
            Assert.Equal("5", CMath.MathSUB(CArg.of(10, 3, 2), new CEnv()));
            Assert.Equal("2.5", CMath.MathDIV(CArg.of(10, 2, 2), new CEnv()));
            Assert.Equal("24", CMath.MathMUL(CArg.of(2, 3, 4), new CEnv()));
            CArg[] set = CArg.of(1, 2, 5, "", "");
            CMath.MathSETEx(set, new CEnv());
            Assert.Equal("5", set[4].Value);
            // The last two cells, −1 and 11, are expected to be clamped into the range 0..10 given
            // by the second and third cells.
            CArg[] trunc = CArg.of(0, 10, 2, -1, 11);
            CMath.MathTruncateSetEx(trunc, new CEnv());
            Assert.Equal(new[] { 0.0, 10.0 }, new[] { trunc[3].DoubleValue, trunc[4].DoubleValue });
        }
    }
}
