using System.Windows.Forms;

namespace MIDETRA.DTM.PrivateFunctions
{
    /// <summary>
    /// What the driver tells its private functions about itself and its host.
    /// </summary>
    public interface IAppEnvironment
    {
        /// <summary>The driver's module name (also the caption of its messages).</summary>
        string VersionInformationName { get; }
        /// <summary>The system tag of the device instance.</summary>
        string SystemTag { get; }
        /// <summary>The user interface language, a three-letter code.</summary>
        string Language { get; }
        /// <summary>Whether the function may show dialogs of its own.</summary>
        bool PrivateDialogEnabled { get; }
        /// <summary>The driver's installation folder.</summary>
        string AppPath { get; }
        /// <summary>The connection to the device; null while offline.</summary>
        ICommunication Communication { get; }
        /// <summary>Shows a message box through the host.</summary>
        DialogResult ShowMessage(string a_strText, string a_strCaption, MessageBoxButtons a_buttons, MessageBoxIcon a_icon, MessageBoxDefaultButton a_defaultButton);
    }
}
