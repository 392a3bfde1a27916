/*
 * A scripted fake connection: tests fill Device, every read, write and abort the code under test
 * makes is logged in order, and results go back through the connection's events on the calling
 * thread, either at once or, with Hold set, when the test calls Answer.
 */
using System.Collections.Generic;
using System.Globalization;
using MIDETRA.DTM.PrivateFunctions;

namespace IXRIRIO.Tests.DTM3730_X
{
    /// <summary>Test double for the device connection: answers each item of a group read from its table
    /// (an unknown item fails the read; with Hold set, only when Answer is called), and takes and confirms written items.</summary>
    internal class CDeviceComm : ICommunication
    {
        /// <summary>
        /// Item name to value; writes update it, so a later read returns the written value.
        /// </summary>
        public Dictionary<string, double> Device = new Dictionary<string, double>();
        /// <summary>
        /// One entry per group read as "read &lt;count&gt;", per written item and per abort; tests
        /// compare it in order.
        /// </summary>
        public List<string> Log = new List<string>();
        public bool Hold;
        /// <summary>
        /// The group read kept while Hold is set; a second held read replaces the first.
        /// </summary>
        private string[] m_strHeld;
        public event ReadResultEventHandler ReadAsyncEvent;
        public event CommunicationResultEventHandler WriteAsyncEvent;
        public event CommunicationResultEventHandler ErrorAsyncEvent;

        private class CResult : IReadItemEventArgs
        {
            public string Item { get; set; }
            public TResponseCodeClass ResponseCodeClass { get; set; }
            public string ResponseCodeText { get; set; }
            public double DoubleValue { get; set; }
            /// <summary>
            /// Invariant culture, so 2.5 reads as "2.5" whatever the machine's locale.
            /// </summary>
            public string Value { get { return DoubleValue.ToString(CultureInfo.InvariantCulture); } }
        }

        /// <summary>
        /// A single read goes through the group path and is logged as "read 1".
        /// </summary>
        public void readAsync(string a_strItem) { readAsyncGroup(new[] { a_strItem }); }
        public void readAsyncGroup(string[] a_strItems)
        {
            Log.Add("read " + a_strItems.Length);
            if (Hold)
            {
                m_strHeld = a_strItems;
                return;
            }
            foreach (string strItem in a_strItems)
            {
                // Items are answered in order and an unknown one ends the read: with only H0
                // known, H0 is delivered, H1 raises the error event and H2 is never sent.
                if (!Device.ContainsKey(strItem))
                {
                    ErrorAsyncEvent?.Invoke(new CResult { Item = strItem, ResponseCodeClass = TResponseCodeClass.COMMUNICATION_FAILED, ResponseCodeText = "no answer for " + strItem });
                    return;
                }
                ReadAsyncEvent?.Invoke(new CResult { Item = strItem, DoubleValue = Device[strItem] });
            }
        }
        public void Answer()
        {
            // Cleared first so the replayed read is answered rather than held again.
            Hold = false;
            readAsyncGroup(m_strHeld);
        }
        public void writeAsyncGroup(string[] a_strItems, string[] a_strValues)
        {
            for (int i = 0; i < a_strItems.Length; i++)
            {
                Log.Add("write " + a_strItems[i] + "=" + a_strValues[i]);
                // Parsed with the invariant culture; a value that isn't a number throws before the
                // write event is raised.
                Device[a_strItems[i]] = double.Parse(a_strValues[i], CultureInfo.InvariantCulture);
                WriteAsyncEvent?.Invoke(new CResult { Item = a_strItems[i] });
            }
        }
        public void abortAllAsync() { Log.Add("abort"); }
    }
}
