using System;
using MIDETRA.DTM.PrivateFunctions;
using System.Windows.Forms;

namespace IXRIRIO.DTMCommonTools
{
    /// <summary>
    /// A Dummy interface for an extern OCX.
    /// </summary>
    public class CDummyIExternGUIControl : IExternGUIControl
    {
        string m_strName;
        Control m_control;

        public bool Locked
        {
            set
            {
            }
            get
            {
                return false;
            }
        }

        /// <summary>
        /// The constructor
        /// </summary>
        /// <param name="a_strName"></param>
        public CDummyIExternGUIControl(string a_strName)
        {
            m_strName = a_strName;
            Button button = new Button();
            button.Text = m_strName;
            button.Click += new System.EventHandler(this.b_Click);
            m_control = button;
        }

        private void b_Click(object sender, System.EventArgs e)
        {
            if (updateDataEvent != null)
            {
                updateDataEvent(this, System.EventArgs.Empty);
            }
        }

        /// <summary>
        /// Close the tree property instance
        /// </summary>
        /// <returns>bool indicating success</returns>
        public bool Close()
        {
            m_control.Visible = false;
            m_control.Dispose();
            return true;
        }

        /// <summary>
        /// Gets the extern GUI control as Control
        /// </summary>
        public Control ExternControl
        {
            get
            {
                return m_control;
            }
        }

        /// <summary>
        /// Sets the language of the extern control
        /// </summary>
        /// <param name="a_strLanguage"></param>
        public void SetLanguage(string a_strLanguage)
        {
        }

        /// <summary>
        /// Function is called if the value was changed in the Extern Control
        /// </summary>
        /// <param name="a_parameters">array of IFunctionArguments; e.g. TreeItems and Parameters as they are linked with this extern control</param>
        public void UpdateDataFromExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env)
        {
            if (a_parameters != null)
            {
            }
        }

        /// <summary>
        /// Function is called if the value of a parameter was changed and the extern control has to be updated
        /// </summary>
        /// <param name="a_parameters">array of IFunctionArguments; e.g. TreeItems and Parameters as they are linked with this extern control</param>
        public void UpdateDataToExternalControl(IFunctionArgument[] a_parameters, IAppEnvironment a_env)
        {
        }

        /// <summary>
        /// Function is called if the update button in the property tree is pressed or UpdateDataFromExternalControl() invoked
        /// </summary>
        public event UpdateDataEventHandler updateDataEvent;
    }
}
