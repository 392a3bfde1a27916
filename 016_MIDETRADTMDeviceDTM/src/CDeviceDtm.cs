using System;
using System.IO;
using MIDETRA.DTM.FDT.Runtime;

namespace MIDETRA.DTM.DeviceDTM.Business
{
    /// <summary>
    /// Base of a device driver: joins the runtime (CRTDtmInterface) to the driver's data model, its function
    /// manager and its data files (folder named like the driver class, beside the driver assembly).
    /// </summary>
    public abstract class CDeviceDtm : CRTDtmInterface
    {
        private readonly string m_InstallationPath;

        public CDeviceDtm(CDtmContext context, string installationPath) : base(context)
        {
            m_InstallationPath = installationPath;
        }

        public string InstallationPath
        {
            get { return m_InstallationPath; }
        }

        protected abstract CDtmDataModel CreateDataModel(CRTContext aRtContext);

        /// <summary>The driver's events for its open GUI controls (CDtmActiveXInterface).</summary>
        public event Action<RTDtmEventType, object> GuiEvent;

        public override void DtmEvent(RTDtmEventType aEvent, object aEventParameter = null)
        {
            base.DtmEvent(aEvent, aEventParameter);
            Action<RTDtmEventType, object> handler = GuiEvent;
            if (handler != null)
                handler(aEvent, aEventParameter);
        }

        /// <summary>
        /// Wires what the runtime leaves empty: the driver, the XML form paths, the communication sink and protocol,
        /// the data model and the function manager.
        /// </summary>
        protected void Create()
        {
            RTContext.DtmInterface = this;
            CRTXmlHelpers xml = RTContext.XmlHelpers;
            xml.AppPath = m_InstallationPath;
            string runtimePath = Path.GetDirectoryName(new Uri(typeof(CRTContext).Assembly.CodeBase).LocalPath);
            xml.SharedXMLFormPath = Path.Combine(runtimePath, "XMLData");
            xml.XMLFormPath = Path.Combine(m_InstallationPath, GetType().Name);
            RTContext.Communicator.CommunicationSink = new CRTFdtCommunicationInterface(RTContext);
            CDtmDataModel model = CreateDataModel(RTContext);
            RTContext.DataModel = model;
            RTContext.Communicator.CommProtocolObject = model.CreateCommProtocol();
            RTContext.FunctionMan = new CDtmFunctionMan(RTContext);
        }
    }
}
