using System;
using System.Windows.Forms;

namespace MIDETRA.DTM.PrivateFunctions
{
    /// <summary>
    /// Raised by an extern control when its data changed.
    /// </summary>
    public delegate void UpdateDataEventHandler(object sender, EventArgs e);

    /// <summary>
    /// A control that a private function hands to the driver to embed in its parameter view.
    /// </summary>
    public interface IExternGUIControl
    {
        /// <summary>Closes the control.</summary>
        bool Close();
        /// <summary>The control to embed.</summary>
        Control ExternControl { get; }
        /// <summary>Sets the language (three-letter code).</summary>
        void SetLanguage(string a_strLanguage);
        /// <summary>Writes the control's data into the arguments.</summary>
        void UpdateDataFromExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env);
        /// <summary>Shows the arguments' data in the control.</summary>
        void UpdateDataToExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env);
        /// <summary>Raised when the control's data changed.</summary>
        event UpdateDataEventHandler updateDataEvent;
        /// <summary>Whether the control refuses input.</summary>
        bool Locked { get; set; }
    }
}
