// Stand-in for an FDT frame application's side of the FDT interfaces (IFdtContainer, IDtmEvents, IFdtDialog,
// IFdtActiveX): makes a driver by its ProgId from the assemblies beside it (no COM here), runs the FDT start-up
// sequence and records each event the driver raises.
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Xml;
using Jigfdt.COMInterop;
using Jigfdt.Fdt100;

namespace FdtFrame
{
    /// <summary>
    /// Plays the frame side for one driver object. CreateDtm searches the DLLs in a folder for a
    /// type whose ProgId attribute matches, skipping files that fail to load. Start runs, in order,
    /// persistence init or load, Environment, InitNew (only for new instances), Config and
    /// SetLanguage, and stops at the first false. Every container, event, dialog and ActiveX
    /// callback is added to the locked Events list and echoed to the writer when one was given.
    /// WaitFor scans that list from a given index while pumping Windows messages, so callers note
    /// Events.Count before the request they wait on. OpenGui keeps the open window in GuiWindow,
    /// which CloseActiveXControlRequest closes through BeginInvoke on the window's thread.
    /// </summary>
    public class CFrame : IFdtContainer, IDtmEvents, IFdtDialog, IFdtActiveX
    {
        public const string FDT_NS = "x-schema:FDTDataTypesSchema.xml";
        public readonly List<string> Events = new List<string>();
        private readonly TextWriter m_Out;

        public CFrame(TextWriter aOut)
        {
            m_Out = aOut;
        }

        /// <summary>The driver instance SaveRequest saves, and the file it saves to.</summary>
        public object Dtm;
        public string SaveFile = Path.Combine(Path.GetTempPath(), "FdtFrame.dtm");

        private void Log(string aEvent)
        {
            lock (Events)
                Events.Add(aEvent);
            if (m_Out != null)
                m_Out.WriteLine("event " + aEvent);
        }

        /// <summary>Makes the driver whose class carries the ProgId, from the assemblies in aFolder.</summary>
        public static object CreateDtm(string aProgId, string aFolder)
        {
            foreach (string file in Directory.GetFiles(aFolder, "*.dll"))
            {
                Type[] types;
                try
                {
                    types = Assembly.LoadFrom(file).GetTypes();
                }
                catch (Exception)
                {
                    continue;
                }
                foreach (Type type in types)
                {
                    ProgIdAttribute progId = (ProgIdAttribute)Attribute.GetCustomAttribute(type, typeof(ProgIdAttribute));
                    if (progId != null && progId.Value == aProgId)
                        return Activator.CreateInstance(type);
                }
            }
            throw new ArgumentException("No driver with ProgId " + aProgId + " in " + aFolder);
        }

        public static string UserInformation(string aUserLevel)
        {
            return "<FDT xmlns=\"x-schema:FDTUserInformationSchema.xml\"><FDTUserInformation userName=\"frame\" userLevel=\"" +
                   aUserLevel + "\" projectName=\"FdtFrame\"/></FDT>";
        }

        public static string OperationPhase()
        {
            return "<FDT xmlns:ops=\"x-schema:FDTOperationPhaseSchema.xml\" ops:operationPhase=\"engineering\"/>";
        }

        public static string FunctionCall(string aFunctionId)
        {
            return "<FDT xmlns=\"x-schema:DTMFunctionCallSchema.xml\" xmlns:func=\"x-schema:DTMFunctionsSchema.xml\" " +
                   "xmlns:ops=\"x-schema:FDTOperationPhaseSchema.xml\"><FDTFunctionCall func:functionId=\"" + aFunctionId +
                   "\" ops:operationPhase=\"engineering\"/></FDT>";
        }

        /// <summary>The DTMInit document for the first device type of the driver's information.</summary>
        public static string DeviceType(string aInformation)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(aInformation);
            XmlNamespaceManager ns = new XmlNamespaceManager(doc.NameTable);
            ns.AddNamespace("fdt", FDT_NS);
            return "<FDT xmlns=\"x-schema:DTMInitSchema.xml\" xmlns:fdt=\"" + FDT_NS + "\">" +
                   doc.SelectSingleNode("//fdt:DtmDeviceType", ns).OuterXml + "</FDT>";
        }

        /// <summary>
        /// The FDT start-up sequence: InitNew (or Load) of the persistence, Environment, InitNew of IDtm with the
        /// device type from GetInformation (new instances), Config with a user, SetLanguage.
        /// </summary>
        public bool Start(object aDtm, string aSystemTag, string aUserLevel, byte[] aSaved = null)
        {
            Dtm = aDtm;
            IDtm dtm = (IDtm)aDtm;
            if (aSaved == null)
                ((UCOMIPersistStreamInit)aDtm).InitNew();
            else
                ((UCOMIPersistStreamInit)aDtm).Load(new CComStream(aSaved));
            if (!dtm.Environment(aSystemTag, this))
                return false;
            if (aSaved == null && !dtm.InitNew(DeviceType(((IDtmInformation)aDtm).GetInformation())))
                return false;
            return dtm.Config(UserInformation(aUserLevel)) && dtm.SetLanguage(1033);
        }

        /// <summary>The window with the driver's control for a function, while it is open.</summary>
        public Form GuiWindow;

        /// <summary>
        /// The frame's part of opening a driver GUI: the control made by the ProgId the driver names for the
        /// function, initialised with the driver and the call, in a window that releases it when closed (Escape closes it).
        /// </summary>
        public Form OpenGui(object aDtm, string aFunctionId)
        {
            string call = FunctionCall(aFunctionId);
            string progId = ((IDtmActiveXInformation)aDtm).GetActiveXProgId(call);
            Control control = (Control)CreateDtm(progId, Path.GetDirectoryName(new Uri(aDtm.GetType().Assembly.CodeBase).LocalPath));
            Log("OpenGui(" + progId + ", " + aFunctionId + ") -> " + ((IDtmActiveXControl)control).Init((IDtm)aDtm, call));
            Form form = new Form();
            form.Text = progId + " - TAG1";
            form.Size = new System.Drawing.Size(1000, 720);
            control.Dock = DockStyle.Fill;
            form.Controls.Add(control);
            form.KeyPreview = true;
            form.KeyDown += (sender, e) => { if (e.KeyCode == Keys.Escape) form.BeginInvoke(new Action(form.Close)); };
            form.FormClosed += delegate
            {
                Log("CloseGui -> " + ((IDtmActiveXControl)control).PrepareToRelease());
                GuiWindow = null;
            };
            GuiWindow = form;
            return form;
        }

        /// <summary>Pumps the frame's messages until an event starting with aEvent arrives after event number aFrom.</summary>
        public bool WaitFor(string aEvent, int aFrom, int aTimeout = 20000)
        {
            DateTime end = DateTime.Now.AddMilliseconds(aTimeout);
            while (DateTime.Now < end)
            {
                lock (Events)
                    for (int i = aFrom; i < Events.Count; i++)
                        if (Events[i].StartsWith(aEvent))
                            return true;
                System.Windows.Forms.Application.DoEvents();
                System.Threading.Thread.Sleep(5);
            }
            return false;
        }

        public static byte[] Save(object aDtm)
        {
            CComStream stream = new CComStream(new byte[0]);
            ((UCOMIPersistStreamInit)aDtm).Save(stream, true);
            return stream.ToArray();
        }

        // IFdtContainer
        public string GetXmlSchemaPath() { return AppDomain.CurrentDomain.BaseDirectory; }
        public bool LockDataSet(string systemTag) { Log("LockDataSet(" + systemTag + ")"); return true; }
        public bool UnlockDataSet(string systemTag) { Log("UnlockDataSet(" + systemTag + ")"); return true; }

        public bool SaveRequest(string systemTag)
        {
            Log("SaveRequest(" + systemTag + ") -> " + SaveFile);
            File.WriteAllBytes(SaveFile, Save(Dtm));
            return true;
        }

        // IDtmEvents
        public void OnApplicationClosed(string invokeId) { Log("OnApplicationClosed(" + invokeId + ")"); }
        public void OnChannelFunctionChanged(string systemTag, string channelPath) { Log("OnChannelFunctionChanged(" + systemTag + ", " + channelPath + ")"); }
        public void OnDownloadFinished(string invokeId, bool success) { Log("OnDownloadFinished(" + success + ")"); }
        public void OnErrorMessage(string systemTag, string message) { Log("OnErrorMessage(" + systemTag + ", " + message + ")"); }
        public void OnFunctionChanged(string systemTag) { Log("OnFunctionChanged(" + systemTag + ")"); }
        public void OnInvokedFunctionFinished(string invokeId, bool success) { Log("OnInvokedFunctionFinished(" + success + ")"); }
        public void OnNavigation(string systemTag) { Log("OnNavigation(" + systemTag + ")"); }
        public void OnOnlineStateChanged(string systemTag, bool online) { Log("OnOnlineStateChanged(" + online + ")"); }
        public void OnParameterChanged(string systemTag, string parameter) { Log("OnParameterChanged(" + systemTag + ")"); }
        public void OnPreparedToRelease(string systemTag) { Log("OnPreparedToRelease(" + systemTag + ")"); }
        public void OnPreparedToReleaseCommunication(string systemTag) { Log("OnPreparedToReleaseCommunication(" + systemTag + ")"); }
        public void OnPrint(string systemTag, string functionCall) { Log("OnPrint(" + systemTag + ")"); }
        public void OnProgress(string systemTag, string title, short percent, bool show) { Log("OnProgress(" + title + ", " + percent + ")"); }
        public void OnScanResponse(string invokeId, string response) { Log("OnScanResponse(" + invokeId + ")"); }
        public void OnUploadFinished(string invokeId, bool success) { Log("OnUploadFinished(" + success + ")"); }

        // IFdtDialog: the frame shows no dialog; it answers with the message's default button.
        public string UserDialog(string systemTag, string userMessage)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(userMessage);
            XmlElement message = (XmlElement)doc.DocumentElement.FirstChild;
            Log("UserDialog(" + message.GetAttribute("title") + ": " + message.InnerXml + ")");
            message.SetAttribute("resultMessage", message.GetAttribute("messageDefault"));
            message.SetAttribute("resultStatus", "systemResponse");
            return doc.OuterXml;
        }

        // IFdtActiveX
        public bool OpenActiveXControlRequest(string systemTag, string functionCall) { Log("OpenActiveXControlRequest(" + systemTag + ")"); return true; }
        public bool CloseActiveXControlRequest(string invokeId)
        {
            Log("CloseActiveXControlRequest(" + invokeId + ")");
            if (GuiWindow == null)
                return false;
            GuiWindow.BeginInvoke(new MethodInvoker(GuiWindow.Close));
            return true;
        }
    }
}
