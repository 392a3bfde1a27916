/*
 * Carries out a command list request. After an optional Yes/No warning, it changes the state flags
 * of the listed parameters, then queues the listed read and write commands in a
 * CCommunicationOptimizer bound to the application's communication. A final flush sends them.
 */
using System;
using MIDETRA.DTM.PrivateFunctions;
using System.Windows.Forms;

namespace IXRIRIO.DTMCommonTools
{
    public class CCommunicationFunctions
    {
        public static bool SendCommandList(IFunctionArgument[] a_args, IAppEnvironment a_appEnv)
        {
            CSendCommandListArguments args = CSendCommandListArguments.parse(a_args);

            // The warning appears only when private dialogs are enabled and a message is given;
            // any answer except Yes returns false before any flag is changed or anything is sent.
            if (a_appEnv.PrivateDialogEnabled &&
                args.warningDialogMessage != null &&
                args.warningDialogMessage != String.Empty)
            {
                DialogResult res = a_appEnv.ShowMessage(
                    args.warningDialogMessage,
                    args.warningDialogTitle,
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Warning,
                    MessageBoxDefaultButton.Button2);

                if (res != DialogResult.Yes)
                    return false;
            }


            foreach (SCLParameterFlagsData pfd in args.parametersFlags)
            {
                // Each flags string is a semicolon-separated list such as
                // "F_STATE_READ+;F_STATE_LOCKED-". A trailing + sets that flag and - clears it;
                // case is ignored and unknown tokens are skipped.
                foreach (string strFlag in pfd.parameterFlagsString.Split(";".ToCharArray()))
                {
                    switch (strFlag.ToUpper())
                    {
                        case "F_STATE_WRITE-":
                            pfd.parameter.ParameterFlags &= ~TParameterFlags.F_STATE_WRITE;
                            break;
                        case "F_STATE_WRITE+":
                            pfd.parameter.ParameterFlags |= TParameterFlags.F_STATE_WRITE;
                            break;
                        case "F_STATE_READ-":
                            pfd.parameter.ParameterFlags &= ~TParameterFlags.F_STATE_READ;
                            break;
                        case "F_STATE_READ+":
                            pfd.parameter.ParameterFlags |= TParameterFlags.F_STATE_READ;
                            break;
                        case "F_STATE_LOCKED-":
                            pfd.parameter.ParameterFlags &= ~TParameterFlags.F_STATE_LOCKED;
                            break;
                        case "F_STATE_LOCKED+":
                            pfd.parameter.ParameterFlags |= TParameterFlags.F_STATE_LOCKED;
                            break;
                        case "F_STATE_VISIBLE-":
                            pfd.parameter.ParameterFlags &= ~TParameterFlags.F_STATE_VISIBLE;
                            break;
                        case "F_STATE_VISIBLE+":
                            pfd.parameter.ParameterFlags |= TParameterFlags.F_STATE_VISIBLE;
                            break;
                    }
                }
            }

            CCommunicationOptimizer cmdOptim = new CCommunicationOptimizer(a_appEnv.Communication);

            foreach (SCLCommandData cmd in args.commandsData)
            {
                // Type letters are case-insensitive: x and w both queue a write with the given
                // value, and r queues a read.
                switch (cmd.commandType.ToLower())
                {
                    case "x":
                    case "w":
                        cmdOptim.addWriteCommand(cmd.command, cmd.commandValue);
                        break;
                    case "r":
                        cmdOptim.addReadCommand(cmd.command);
                        break;
                    default:
                        // Thrown before the flush, after the flag changes above have already been
                        // applied.
                        throw new ArgumentException("Unknown command type! Type \""+cmd.commandType+"\" not supported!");
                }
            }

            // Sends everything queued in the optimizer.
            cmdOptim.flush();
            
            return true;
        }
    }
}
