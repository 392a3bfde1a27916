/*
 * Runs SendCommandList against the CEnv and CComm doubles. The preset dialog answer decides
 * whether anything happens at all, and CComm.Log shows which commands reached the device and in
 * what order.
 */
using System.Windows.Forms;
using IXRIRIO.DTMCommonTools;
using MIDETRA.DTM.PrivateFunctions;
using Xunit;

namespace IXRIRIO.Tests.DTMCommonTools
{
    public class CCommunicationFunctionsTests
    {
        // title, message, 2 commands (type, id, progress text, value), 1 flag change (argument index, flags), the flagged argument
        private static CArg[] args(string a_strMessage)
        {
            // The flag change points at argument index 14, which is the trailing "target" cell, so
            // the test can read its flags back afterwards. Each flag name ends in "+", and the
            // test expects those flags to be set.
            return CArg.of("Caution", a_strMessage, 2, "w", "P1", "", "5", "r", "P2", "", "", 1, 14, "F_STATE_WRITE+;F_STATE_LOCKED+", "target");
        }

        [Fact]
        public void SendCommandListConfirmsChangesFlagsWritesThenReads()
        {
            CComm comm = new CComm();
            CEnv env = new CEnv { Communication = comm, Answer = DialogResult.Yes };
            CArg[] a = args("Really?");

            Assert.True(CCommunicationFunctions.SendCommandList(a, env));
            Assert.Equal("Really?", env.Messages[0]);
            Assert.Equal(TParameterFlags.F_STATE_WRITE | TParameterFlags.F_STATE_LOCKED, a[14].ParameterFlags);
            // "w" is expected to become a write carrying the command's value and "r" a plain read,
            // both logged in list order.
            Assert.Equal(new[] { "write P1=5", "read P2" }, comm.Log);
        }

        [Fact]
        public void SendCommandListDeclinedSendsNothing()
        {
            CComm comm = new CComm();
            CArg[] a = args("Really?");
            Assert.False(CCommunicationFunctions.SendCommandList(a, new CEnv { Communication = comm, Answer = DialogResult.No }));
            Assert.Empty(comm.Log);
            // A No answer must stop the flag change as well as the sending, so the flags are still
            // None.
            Assert.Equal(TParameterFlags.None, a[14].ParameterFlags);
        }
    }
}
