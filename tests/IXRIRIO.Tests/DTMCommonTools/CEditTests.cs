/*
 * Builds edit controls from CEdit and the pre/post edit hooks with CArg cells, then drives them
 * the way a host would. UpdateDataFromExternalControl writes the control's state back into the
 * cells, and UpdateDataToExternalControl reloads the control from them. Dialogs are answered
 * through CEnv.Answer, and device reads go through CComm.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using IXRIRIO.DTMCommonTools;
using MIDETRA.DTM.PrivateFunctions;
using Xunit;

namespace IXRIRIO.Tests.DTMCommonTools
{
    public class CEditTests
    {
        private static Control find(IExternGUIControl a_ctl, string a_strName)
        {
            // Controls.Find searches the whole control tree. A name that is not found gives an
            // empty array, so [0] throws.
            return a_ctl.ExternControl.Controls.Find(a_strName, true)[0];
        }

        [Fact]
        public void EditBitFieldShowsBitsAndFlagsInvalidCombination()
        {
            // value 3, title, 3 bits (number, text), 2 valid combinations: 1 and 4|1
            CArg[] args = CArg.of(3, "Alarms", 3, 0, "Low", 1, "High", 2, "Fault", 2, 1, 5);
            IExternGUIControl ctl = CEdit.EditBitField(args, new CEnv { SystemTag = "bitfield" });

            Assert.True(((CheckBox)find(ctl, "0")).Checked);
            Assert.True(((CheckBox)find(ctl, "1")).Checked);
            Assert.False(((CheckBox)find(ctl, "2")).Checked);
            ctl.UpdateDataFromExternalControl(args, new CEnv());
            Assert.Equal(3, args[0].IntValue);
            // Writing back keeps the value but marks it OutOfAllowedRange, because 3 is not an
            // allowed combination.
            Assert.Equal(TParameterFlags.OutOfAllowedRange, args[0].ParameterFlags);

            // 5 is an allowed combination, so reloading checks bit 2 and clears the flag again.
            args[0].IntValue = 5;
            ctl.UpdateDataToExternalControl(args, new CEnv());
            Assert.True(((CheckBox)find(ctl, "2")).Checked);
            Assert.Equal(TParameterFlags.None, args[0].ParameterFlags);
            ctl.Close();
        }

        private static CArg[] lineArgs(double a_fDeltaX, int a_nMinPoints, params double[] a_points)
        {
            // The 21 fixed cells end with the axis ranges 0..100, the minimum and maximum point
            // counts (the maximum is 10), the x spacing, and finally the point count in cell 20.
            object[] v = { "curve.xml", "", "", "", "", "x", "mm", "", "y", "%", "%.1f", "%.1f",
                0, 100, 0, 100, a_nMinPoints, 10, a_fDeltaX, 0, a_points.Length / 2 };
            // Room for 10 x/y pairs follows from cell 21, with x and y interleaved. Cells beyond
            // the given points stay empty strings.
            CArg[] args = new CArg[21 + 2 * 10];
            for (int i = 0; i < args.Length; i++)
                args[i] = new CArg(i < v.Length ? v[i] : (i - 21 < a_points.Length ? (object)a_points[i - 21] : ""));
            return args;
        }

        [Fact]
        public void EditLineXYSortsTopsUpToMinimumAndWritesBack()
        {
            // The two points (10,20) and (0,0) arrive unsorted and are one short of the minimum of
            // 3.
            CArg[] args = lineArgs(0.5, 3, 10, 20, 0, 0);
            IExternGUIControl ctl = CEdit.EditLineXY(args, new CEnv());

            ctl.UpdateDataFromExternalControl(args, new CEnv());
            Assert.Equal(3, args[20].IntValue);
            // The points are expected sorted by x, with the midpoint (5,10) added between the two
            // to reach 3 points.
            Assert.Equal(new[] { "0", "0", "5", "10", "10", "20" }, args.Skip(21).Take(6).Select(a => a.Value));
            ctl.Close();
        }

        [Fact]
        public void EditLineXYDropsPointTooNearWithTranslatedMessage()
        {
            // 0.2 − 0 is below the x spacing of 0.5, so the point (0.2,1) is dropped when the
            // control loads.
            CArg[] args = lineArgs(0.5, 2, 0, 0, 0.2, 1, 10, 20);
            IExternGUIControl ctl = CEdit.EditLineXY(args, new CEnv());

            Assert.Equal("A point was too near to its neighbour and has been removed.", find(ctl, "m_ctrlErrorLabel").Text);
            ctl.UpdateDataFromExternalControl(args, new CEnv());
            Assert.Equal(2, args[20].IntValue);
            // Cell 23 is the second point's x, which is now the point that was third.
            Assert.Equal("10", args[23].Value);
        }

        [Fact]
        public void EditTimeSpanSplitsValueAndClampsToMaximum()
        {
            // value in seconds, modifier, min, max, enabled fields
            CArg[] args = CArg.of(90061, 1, 0, 100000, "DHMS");
            IExternGUIControl ctl = CEdit.EditTimeSpan(args, new CEnv());
            Assert.Equal(1m, ((NumericUpDown)find(ctl, "m_ctrlDaysNumericUpDown")).Value);
            Assert.Equal(1m, ((NumericUpDown)find(ctl, "m_ctrlSecondsNumericUpDown")).Value);
            Assert.Equal("Hours", find(ctl, "m_ctrlHoursLabel").Text);

            ((NumericUpDown)find(ctl, "m_ctrlHoursNumericUpDown")).Value = 5;
            // With 5 hours the span is 86400 + 18000 + 60 + 1 = 104461 s, which is above the
            // maximum, so 100000 s is written back.
            ctl.UpdateDataFromExternalControl(args, new CEnv());
            Assert.Equal("100000", args[0].Value);
            // 100000 s is 1 day and 13600 s, which is 3 h 46 min 40 s.
            Assert.StartsWith("The time span is above the maximum of 1.03:46:40", find(ctl, "m_ctrlStatusLabel").Text);

            // the host reloads with a new range that the value lies in, above the old maximum
            ctl.UpdateDataToExternalControl(CArg.of(200000, 1, 150000, 300000, "DHMS"), new CEnv());
            // The clamp uses the range from the last reload, so 200000 stays as it is even though
            // the old maximum was 100000.
            ctl.UpdateDataFromExternalControl(args, new CEnv());
            Assert.Equal("200000", args[0].Value);
        }

        [Fact]
        public void ArithmeticWritesIntoFirstArgument()
        {
            // The result goes into the empty first cell: 2 × 3 × 4 = 24 and 10 − 3 − 2 = 5.
            CArg[] mul = CArg.of("", 2, 3, 4);
            Assert.True(CEdit.MathMULEdit(mul, new CEnv()));
            Assert.Equal(24, mul[0].DoubleValue);
            CArg[] sub = CArg.of("", 10, 3, 2);
            Assert.True(CEdit.MathSUBEdit(sub, new CEnv()));
            Assert.Equal(5, sub[0].DoubleValue);
        }

        [Fact]
        public void ConfirmationsAskAndAbort()
        {
            CEnv env = new CEnv { Answer = DialogResult.Cancel };
            // The answer is ignored here, so the call returns true. Only the text before "\r" is
            // shown.
            Assert.True(CEdit.modifiedValueMessageBox(CArg.of(1, 2, "Changed\rDetails"), env));
            Assert.Equal("Changed", env.Messages[0]);
            // When the first two cells differ, the Cancel answer aborts the write. When they are
            // equal, as in the next call, it is expected to go ahead.
            Assert.False(CEdit.PostEditBeforeWrite(CArg.of(1, 2, "Write?"), env));
            Assert.True(CEdit.PostEditBeforeWrite(CArg.of(2, 2, "Write?"), env));

            CComm comm = new CComm();
            comm.Device["P1"] = "2";
            env = new CEnv { Communication = comm };
            // one identifier read from the device, one condition 1..3 with its message, no continue message
            Assert.False(CEdit.preActionAbortMessageBox(CArg.of(1, "P1", "r", 1, 1, 3, "Valve moving", ""), env));
            Assert.Equal("Valve moving", env.Messages[0]);
            comm.Device["P1"] = "7";
            Assert.True(CEdit.preActionAbortMessageBox(CArg.of(1, "P1", "r", 1, 1, 3, "Valve moving", ""), env));
            env.Answer = DialogResult.Cancel;
            // P1 now reads 7, outside the range, but the continue question "Go on?" is answered
            // with Cancel.
            Assert.False(CEdit.preActionAbortMessageBox(CArg.of(1, "P1", "r", 1, 1, 3, "Valve moving", "Go on?"), env));
            // a number in the type field is the value itself
            Assert.False(CEdit.preActionAbortMessageBox(CArg.of(1, "P1", 2, 1, 1, 3, "Valve moving", ""), env));
        }

        [Fact]
        public void PreActionAbortShowsReadErrorAndRefusesOffline()
        {
            CEnv env = new CEnv { Communication = new CComm() };
            // CComm raises its error event for an unknown item, and that error text is what the
            // user sees.
            Assert.False(CEdit.preActionAbortMessageBox(CArg.of(1, "P9", "r", 0, ""), env));
            Assert.Equal("no such item", env.Messages[0]);
            // Without a communication object the action is refused.
            Assert.False(CEdit.preActionAbortMessageBox(CArg.of(1, "P9", "r", 0, ""), new CEnv()));
        }

        [Fact]
        public void FlagLogicHighlightsChangeAndSetsFlagsByCondition()
        {
            CArg[] alarm = CArg.of(5, 4);
            // A value that differs from the second cell is highlighted, and the flag is cleared
            // once the two are equal.
            CEdit.PostEditAlarmSet(alarm, new CEnv());
            Assert.Equal(TParameterFlags.highlight, alarm[0].ParameterFlags);
            alarm[1].Value = "5";
            CEdit.PostEditAlarmSet(alarm, new CEnv());
            Assert.Equal(TParameterFlags.None, alarm[0].ParameterFlags);

            // 1 group: value, 1 field, the field, 1 condition 0..10 with its flags, then the default flags
            CArg[] args = CArg.of(1, 5, 1, "field", 1, 0, 10, "E_ReadOnly+;T_disabled+", "E_ReadOnly-|T_disabled-");
            Assert.True(CEdit.prePostSetFlags(args, new CEnv()));
            Assert.Equal(TParameterFlags.ReadOnly, args[3].ParameterFlags);
            Assert.Equal(TTreeItemFlags.disabled, args[3].TreeItemFlags);
            args[1].Value = "20";
            // 20 lies outside 0..10, so the defaults clear both flags.
            CEdit.prePostSetFlags(args, new CEnv());
            Assert.Equal(TParameterFlags.None, args[3].ParameterFlags);
            Assert.Equal(TTreeItemFlags.None, args[3].TreeItemFlags);
        }

        [Fact]
        public void ValueHelpers()
        {
            CArg[] copy = CArg.of("abc", "");
            Assert.True(CEdit.PostEditCopyDataToData(copy, new CEnv()));
            Assert.Equal("abc", copy[1].Value);

            CArg[] inf = CArg.of("");
            inf[0].DoubleValue = double.NegativeInfinity;
            CEdit.setInfinityToLimitValue(inf, new CEnv());
            // Negative infinity is replaced by the lowest float value.
            Assert.Equal(Single.MinValue, inf[0].DoubleValue);
            Assert.True(CEdit.setPathName(CArg.of("C:/x"), new CEnv()));

            CArg[] sub = CArg.of("SN12,5kg", 2, 4, 2);
            // The arguments after the value give start 2 and length 4, which cuts "12,5" out of
            // the text.
            Assert.True(CEdit.substringValueAndConvert(sub, new CEnv()));
            Assert.Equal(25, sub[0].DoubleValue);
            // "SN1" is too short for that substring, so the call returns false.
            Assert.False(CEdit.substringValueAndConvert(CArg.of("SN1", 2, 4, 2), new CEnv()));
        }
    }
}
