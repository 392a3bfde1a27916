using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows.Forms;
using MIDETRA.DTM.PrivateFunctions;

namespace IXRIRIO.Tests.DTMCommonTools
{
    /// <summary>Test double for a driver's function argument: one value cell; empty or text counts as 0 in the number views.</summary>
    internal class CArg : IFunctionArgument
    {
        public CArg(object a_value, string a_strID = "")
        {
            // Invariant culture keeps "3.5" from becoming "3,5" on machines with other regional
            // settings.
            Value = Convert.ToString(a_value, CultureInfo.InvariantCulture);
            ID = a_strID;
        }
        public string Value { get; set; }
        public int IntValue
        {
            // Casting truncates toward zero, so 2.9 gives 2 and −2.9 gives −2.
            get { return (int)DoubleValue; }
            set { Value = value.ToString(CultureInfo.InvariantCulture); }
        }
        public double DoubleValue
        {
            // Empty or non-numeric text reads as 0 instead of throwing.
            get { double d; return double.TryParse(Value, NumberStyles.Float, CultureInfo.InvariantCulture, out d) ? d : 0.0; }
            // The "r" round-trip format lets the stored text parse back to exactly the same
            // double.
            set { Value = value.ToString("r", CultureInfo.InvariantCulture); }
        }
        public TParameterFlags ParameterFlags { get; set; }
        public TTreeItemFlags TreeItemFlags { get; set; }
        public string ID { get; private set; }
        /// <summary>
        /// Stays −1 until a function sets IconIndex, so tests can tell whether an icon was
        /// assigned.
        /// </summary>
        public int Icon = -1;
        public int IconIndex { set { Icon = value; } }

        /// <summary>Arguments from plain values, as a driver hands them in.</summary>
        public static CArg[] of(params object[] a_values)
        {
            return Array.ConvertAll(a_values, v => new CArg(v));
        }
    }

    /// <summary>Test double for the driver environment: records messages and answers with a preset result.</summary>
    internal class CEnv : IAppEnvironment
    {
        public string VersionInformationName { get; set; } = "TestModule";
        public string SystemTag { get; set; } = "TAG1";
        public string Language { get; set; } = "eng";
        public bool PrivateDialogEnabled { get; set; } = true;
        public string AppPath { get; set; } = "";
        public ICommunication Communication { get; set; }
        public DialogResult Answer = DialogResult.OK;
        public List<string> Messages = new List<string>();
        public DialogResult ShowMessage(string a_strText, string a_strCaption, MessageBoxButtons a_buttons, MessageBoxIcon a_icon, MessageBoxDefaultButton a_default)
        {
            // Only the text is recorded; the caption, buttons, icon and default button are
            // ignored.
            Messages.Add(a_strText);
            return Answer;
        }
    }

    /// <summary>Test double for the device connection: answers reads from a table at once, records groups.</summary>
    internal class CComm : ICommunication
    {
        public Dictionary<string, string> Device = new Dictionary<string, string>();
        public List<string> Log = new List<string>();
        public event ReadResultEventHandler ReadAsyncEvent;
        public event CommunicationResultEventHandler WriteAsyncEvent;
        public event CommunicationResultEventHandler ErrorAsyncEvent;

        private class CResult : IReadItemEventArgs
        {
            public string Item { get; set; }
            public TResponseCodeClass ResponseCodeClass { get; set; }
            public string ResponseCodeText { get; set; }
            public string Value { get; set; }
            public double DoubleValue { get { return double.Parse(Value, CultureInfo.InvariantCulture); } }
        }

        public void readAsync(string a_strItem)
        {
            Log.Add("read " + a_strItem);
            if (Device.ContainsKey(a_strItem))
                ReadAsyncEvent(new CResult { Item = a_strItem, Value = Device[a_strItem] });
            else
                ErrorAsyncEvent(new CResult { Item = a_strItem, ResponseCodeClass = TResponseCodeClass.Error, ResponseCodeText = "no such item" });
        }
        /// <summary>
        /// Group reads are only logged and raise no events.
        /// </summary>
        public void readAsyncGroup(string[] a_strItems) { Log.Add("read " + string.Join(",", a_strItems)); }
        public void writeAsyncGroup(string[] a_strItems, string[] a_strValues)
        {
            // Items and values are paired by index, so both arrays are expected to have the same
            // length.
            for (int i = 0; i < a_strItems.Length; i++)
                Log.Add("write " + a_strItems[i] + "=" + a_strValues[i]);
        }
        public void abortAllAsync() { Log.Add("abort"); }
    }
}
