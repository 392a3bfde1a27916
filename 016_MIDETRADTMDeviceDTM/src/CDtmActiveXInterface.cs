/*
 * Hosts the view a frame opens for a function, and routes every edit through the driver's data
 * model. Init binds to the driver, reads the function call and subscribes to the driver's
 * GuiEvent. It then opens a tab for each matching "gui" function whose run returns an extern
 * control. UpdateView rebuilds the parameter list from the data model's tree, enables Read and
 * Write only while the driver is communication-set or online, and sends each extern control its
 * arguments when they have changed. Edits from the text box and from extern controls both go
 * through CDtmDataModel.SetValue, so the description's rules decide, and both end in UpdateView.
 * PrepareToRelease undoes Init's subscription and reports the close to the container under the
 * invoke id made in Init.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using Jigfdt.Fdt100;
using MIDETRA.DTM.DeviceDTM.Business;
using MIDETRA.DTM.FDT.Runtime;
using MIDETRA.DTM.PrivateFunctions;
using RTDtmEventType = MIDETRA.DTM.FDT.Runtime.CRTDtmInterface.RTDtmEventType;

namespace MIDETRA.DTM.DeviceDTM.Presentation
{
    /// <summary>
    /// The driver's user interface that the frame opens for a function (see CDtmFunctionMan.GetActiveXControl):
    /// the parameters (name, value, unit) with an editor, Read and Write buttons, and on further tabs the extern
    /// controls the description names ("gui" functions without a functionId, or with the function's).
    /// </summary>
    public class CDtmActiveXInterface : UserControl, IDtmActiveXControl
    {
        /// <summary>An extern control with the function that made it.</summary>
        private class CExternControl
        {
            public CPrivateFunction Function;
            public IExternGUIControl Control;
            /// <summary>
            /// Holds the argument values and flags last sent to the control, one line per argument;
            /// null makes the next UpdateView send them again even if nothing changed.
            /// </summary>
            public string Values;
        }

        /// <summary>
        /// Null until Init succeeds and again after PrepareToRelease; OnDtmEvent and
        /// PrepareToRelease test it to tell whether the control is bound.
        /// </summary>
        private CDeviceDtm m_Dtm;
        private CDtmDataModel m_Model;
        /// <summary>
        /// Created once in Init; the close request, the close task and OnApplicationClosed must all
        /// use this same id to match up.
        /// </summary>
        private string m_InvokeId;
        private readonly List<CExternControl> m_ExternControls = new List<CExternControl>();
        private readonly TabControl m_Tabs = new TabControl();
        private readonly ListView m_Parameters = new ListView();
        private readonly TextBox m_Editor = new TextBox();
        private readonly Button m_Read = new Button();
        private readonly Button m_Write = new Button();

        public CDtmActiveXInterface()
        {
            m_Parameters.Name = "parameters";
            m_Parameters.View = View.Details;
            m_Parameters.FullRowSelect = true;
            m_Parameters.HideSelection = false;
            m_Parameters.MultiSelect = false;
            m_Parameters.Dock = DockStyle.Fill;
            m_Parameters.Columns.Add("Name", 220);
            m_Parameters.Columns.Add("Value", 120);
            m_Parameters.Columns.Add("Unit", 60);
            // A selection change copies the selected row's shown (converted) value into the editor
            // and sets whether it may be edited.
            m_Parameters.SelectedIndexChanged += delegate { ShowSelected(); };
            m_Editor.Name = "editor";
            m_Editor.Dock = DockStyle.Bottom;
            m_Editor.KeyDown += Editor_KeyDown;
            TabPage page = new TabPage("Parameters");
            page.Controls.Add(m_Parameters);
            page.Controls.Add(m_Editor);
            m_Tabs.TabPages.Add(page);
            m_Tabs.Name = "tabs";
            m_Tabs.Dock = DockStyle.Fill;
            m_Read.Name = "read";
            m_Read.Text = "Read";
            m_Read.Click += delegate { UpDownload(false); };
            m_Write.Name = "write";
            m_Write.Text = "Write";
            m_Write.Click += delegate { UpDownload(true); };
            FlowLayoutPanel buttons = new FlowLayoutPanel();
            buttons.Dock = DockStyle.Bottom;
            buttons.Height = 34;
            buttons.Controls.Add(m_Read);
            buttons.Controls.Add(m_Write);
            // The fill-docked tabs are added before the bottom-docked button panel, so the panel
            // takes its strip first and the tabs fill what is left.
            Controls.Add(m_Tabs);
            Controls.Add(buttons);
            Size = new Size(640, 480);
        }

        #region IDtmActiveXControl

        /// <summary>
        /// The frame hands in the driver and the function call: the parameters are shown and the extern
        /// controls of the function are opened on their tabs.
        /// </summary>
        public bool Init(IDtm dtm, string functionCall)
        {
            // Only a CDeviceDtm is accepted; any other IDtm makes Init return false with nothing
            // subscribed.
            m_Dtm = dtm as CDeviceDtm;
            if (m_Dtm == null)
                return false;
            CRTFunctionCall call = new CRTFunctionCall();
            // An unreadable function call fails Init before the GuiEvent subscription, so a failed
            // Init leaves nothing to undo.
            if (!call.ReadXML(functionCall, m_Dtm.RTContext))
                return false;
            m_Model = (CDtmDataModel)m_Dtm.RTContext.DataModel;
            m_InvokeId = CRTContext.CreateInvokeId();
            m_Dtm.GuiEvent += OnDtmEvent;
            foreach (CPrivateFunction function in m_Model.Functions)
            {
                // The && binds tighter than the ||, so a "gui" function is taken when its
                // FunctionId is empty or equals the call's id in invariant text; with a call id of
                // 3, a function with "3" or "" gets a tab and one with "4" is skipped.
                if (function.Kind != "gui" || function.FunctionId.Length > 0 && function.FunctionId != call.FunctionId.ToString(CultureInfo.InvariantCulture))
                    continue;
                CExternControl extern_ = new CExternControl();
                extern_.Function = function;
                // A result that is not an IExternGUIControl, including the null that a failed run
                // gives, skips the function and no tab is made.
                extern_.Control = m_Model.RunFunction(function, m_Model.BuildArguments(function, null, null)) as IExternGUIControl;
                if (extern_.Control == null)
                    continue;
                // extern_ is declared inside the loop body, so each closure keeps its own entry
                // and an update from one control reaches only that control's function.
                extern_.Control.updateDataEvent += delegate { ExternControlChanged(extern_); };
                CDtmParameter parameter = m_Model.GetParameter(function.Parameter);
                // The tab caption falls back from the function's label to the bound parameter's
                // label, and then to the method name.
                TabPage page = new TabPage(function.Label.Length > 0 ? function.Label : parameter != null ? parameter.Label : function.Method);
                extern_.Control.ExternControl.Dock = DockStyle.Fill;
                page.Controls.Add(extern_.Control.ExternControl);
                m_Tabs.TabPages.Add(page);
                m_ExternControls.Add(extern_);
            }
            // Every Values field starts null here, so this first UpdateView also sends each extern
            // control its arguments.
            UpdateView();
            return true;
        }

        /// <summary>The frame closes the control: the extern controls are closed and the driver hears of it.</summary>
        public bool PrepareToRelease()
        {
            // A control whose Init never succeeded has nothing to release and still reports
            // success.
            if (m_Dtm == null)
                return true;
            foreach (CExternControl extern_ in m_ExternControls)
                extern_.Control.Close();
            m_ExternControls.Clear();
            m_Dtm.GuiEvent -= OnDtmEvent;
            // This ends the close task that OnDtmEvent registered on GuiCloseAll; it is sent after
            // the unsubscription, so no further driver events reach this control.
            m_Dtm.RTContext.FDTContainer.OnApplicationClosed(m_InvokeId);
            m_Dtm = null;
            return true;
        }

        #endregion

        /// <summary>
        /// The driver's events: on GuiCloseAll the control asks the frame to close it (a task the driver waits
        /// for until OnApplicationClosed); the others come to the UI thread.
        /// </summary>
        private void OnDtmEvent(RTDtmEventType aEvent, object aParameter)
        {
            // GuiCloseAll is handled on the raising thread, before any switch to the UI thread, so
            // the task is registered before the close is requested.
            if (aEvent == RTDtmEventType.GuiCloseAll && m_Dtm != null)
            {
                m_Dtm.RTContext.FDTContainer.AppClosedTasks.AddTask(m_InvokeId);
                m_Dtm.RTContext.FDTContainer.CloseActiveXControlRequest(m_InvokeId);
                return;
            }
            if (InvokeRequired)
            {
                // The remaining events are posted to the UI thread and re-enter this method there;
                // m_Dtm is tested again afterwards, because the control may have been released in
                // between.
                BeginInvoke(new Action<RTDtmEventType, object>(OnDtmEvent), aEvent, aParameter);
                return;
            }
            if (m_Dtm == null)
                return;
            switch (aEvent)
            {
                case RTDtmEventType.GuiLanguageChanged:
                    foreach (CExternControl extern_ in m_ExternControls)
                        extern_.Control.SetLanguage(m_Model.AppEnvironment.Language);
                    break;
                case RTDtmEventType.GuiDisable:
                case RTDtmEventType.GuiEnable:
                    // The control is enabled only for GuiEnable; GuiDisable turns it off along
                    // with its children, including the Read and Write buttons.
                    Enabled = aEvent == RTDtmEventType.GuiEnable;
                    break;
                case RTDtmEventType.GuiLock:
                case RTDtmEventType.GuiUnlock:
                    foreach (CExternControl extern_ in m_ExternControls)
                        extern_.Control.Locked = aEvent == RTDtmEventType.GuiLock;
                    break;
                case RTDtmEventType.FdtStateChanged:
                    // the extern controls hear of the channel coming or going through their environment
                    foreach (CExternControl extern_ in m_ExternControls)
                        extern_.Values = null;
                    // Clearing every snapshot first forces this UpdateView to resend the arguments
                    // to all extern controls, even where the values match.
                    UpdateView();
                    break;
                case RTDtmEventType.GuiUpdateAll:
                case RTDtmEventType.FdtUploadEnded:
                case RTDtmEventType.FdtDownloadEnded:
                    UpdateView();
                    break;
            }
        }

        /// <summary>
        /// Shows the parameters as the data model holds them (hidden ones left out, disabled ones grey,
        /// highlighted ones marked) and hands the extern controls their arguments when these changed.
        /// </summary>
        private void UpdateView()
        {
            // The selection is remembered as the parameter object rather than the row, so it
            // survives the list being cleared and rebuilt.
            CDtmParameter selected = m_Parameters.SelectedItems.Count > 0 ? (CDtmParameter)m_Parameters.SelectedItems[0].Tag : null;
            m_Parameters.BeginUpdate();
            m_Parameters.Items.Clear();
            m_Parameters.Groups.Clear();
            // An empty path yields every block; each block becomes a group keyed by its ID, and
            // only its direct children become rows.
            IRTParameterList list = m_Model.GetParameterList("");
            for (IRTParameter block = list.First(); block != null; block = list.NextOf(block))
            {
                ListViewGroup group = m_Parameters.Groups.Add(((CDtmParameter)block).ID, ((CDtmParameter)block).Label);
                for (IRTParameter child = list.FirstChildOf(block); child != null; child = list.NextOf(child))
                {
                    CDtmParameter parameter = (CDtmParameter)child;
                    if ((parameter.Flags & TParameterFlags.Hidden) != 0)
                        continue;
                    // The Value column shows the display form from the parameter's conversion, or
                    // the raw value when the conversion gives null; the unit comes from the
                    // parameter's "unit" attribute.
                    ListViewItem item = new ListViewItem(new[] { parameter.Label, m_Model.Convert(parameter, true, parameter.Value) ?? parameter.Value, parameter["unit"] }, group);
                    item.Tag = parameter;
                    if ((parameter.Flags & TParameterFlags.Disabled) != 0)
                        item.ForeColor = SystemColors.GrayText;
                    if ((parameter.Flags & TParameterFlags.highlight) != 0)
                        item.BackColor = Color.Yellow;
                    m_Parameters.Items.Add(item);
                    // The row is selected only after it has been added, and only the row whose
                    // parameter was selected before the rebuild.
                    item.Selected = parameter == selected;
                }
            }
            m_Parameters.EndUpdate();
            ShowSelected();
            // Read and Write are usable only in the communication-set and online states; every
            // other state disables both buttons.
            bool online = m_Dtm.FdtState == CRTDtmInterface.RTDtmFdtState.dfsCommunicationSet ||
                          m_Dtm.FdtState == CRTDtmInterface.RTDtmFdtState.dfsOnline;
            m_Read.Enabled = m_Write.Enabled = online;
            foreach (CExternControl extern_ in m_ExternControls)
            {
                CFunctionArgument[] args = m_Model.BuildArguments(extern_.Function, null, null);
                // Each argument contributes "value|flags", and these lines are joined with a
                // newline; the control is updated only when this text differs from the last one
                // sent.
                string values = string.Join("\n", Array.ConvertAll(args, arg => arg.Value + "|" + arg.ParameterFlags));
                if (values == extern_.Values)
                    continue;
                extern_.Values = values;
                extern_.Control.UpdateDataToExternalControl(args, m_Model.AppEnvironment);
            }
        }

        private CDtmParameter Selected
        {
            get { return m_Parameters.SelectedItems.Count > 0 ? (CDtmParameter)m_Parameters.SelectedItems[0].Tag : null; }
        }

        private void ShowSelected()
        {
            CDtmParameter parameter = Selected;
            // The editor shows the display form taken from the row, not the stored value; it is
            // read-only when nothing is selected or when the parameter is ReadOnly or Disabled.
            m_Editor.Text = parameter == null ? "" : m_Parameters.SelectedItems[0].SubItems[1].Text;
            m_Editor.ReadOnly = parameter == null || (parameter.Flags & (TParameterFlags.ReadOnly | TParameterFlags.Disabled)) != 0;
        }

        /// <summary>
        /// Enter commits the edit: the text goes back through the parameter's conversion into the data model,
        /// whose rules run on it; a refused entry gets the runtime's message.
        /// </summary>
        private void Editor_KeyDown(object sender, KeyEventArgs e)
        {
            CDtmParameter parameter = Selected;
            // Only the Enter key on an editable selected parameter commits; other keys pass
            // through untouched.
            if (e.KeyCode != Keys.Enter || parameter == null || m_Editor.ReadOnly)
                return;
            e.Handled = true;
            // The typed text is converted back to the stored form (aToDisplay false); a null
            // result falls back to the text as typed.
            string value = m_Model.Convert(parameter, false, m_Editor.Text) ?? m_Editor.Text;
            if (!m_Model.SetValue(parameter, value))
            {
                double number;
                // A value that is a VisibleString or a number in invariant format was well formed,
                // so the refusal came from a rule ("cannot_set_parameters"). For example, "abc"
                // typed into a numeric parameter gives "invalid_data_format".
                bool format = parameter["type"] == "VisibleString" || double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out number);
                m_Dtm.RTContext.DisplayMessage(m_Dtm.RTContext.GetRuntimeDictionaryMessage(format ? "cannot_set_parameters" : "invalid_data_format"));
            }
            // This runs on refusal too, so the list and the editor show the model's unchanged
            // value again.
            UpdateView();
        }

        /// <summary>An extern control changed its data: the changed values go into the data model through its rules.</summary>
        private void ExternControlChanged(CExternControl aExtern)
        {
            // The control writes into fresh cells built from the model's current values, so only
            // the differences it made get applied.
            CFunctionArgument[] args = m_Model.BuildArguments(aExtern.Function, null, null);
            aExtern.Control.UpdateDataFromExternalControl(args, m_Model.AppEnvironment);
            foreach (CFunctionArgument arg in args)
            {
                if (arg.Parameter == null)
                    continue;
                // Flags are copied back for every bound cell, and SetValue runs only where the
                // value differs; a refused value shows a message, and the remaining cells are
                // still applied.
                arg.Parameter.Flags = arg.ParameterFlags;
                if (arg.Value != arg.Parameter.Value && !m_Model.SetValue(arg.Parameter, arg.Value))
                    m_Dtm.RTContext.DisplayMessage(m_Dtm.RTContext.GetRuntimeDictionaryMessage("cannot_set_parameters"));
            }
            UpdateView();
        }

        /// <summary>Read (upload) or Write (download) of all parameters through the driver's online interface.</summary>
        private void UpDownload(bool aDownload)
        {
            // Both directions cover the root path "/" with a new invoke id; the view is refreshed
            // later, on the FdtUploadEnded or FdtDownloadEnded event.
            IDtmOnlineParameter online = m_Dtm;
            if (aDownload)
                online.DownloadRequest(CRTContext.CreateInvokeId(), "/");
            else
                online.UploadRequest(CRTContext.CreateInvokeId(), "/");
        }
    }
}
