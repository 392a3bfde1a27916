/*
 * COM-visible device DTM whose constructor hands the base class a new CDtmContext and the folder
 * its assembly was loaded from, then calls Create; the base obtains its data model through the
 * CreateDataModel override, and COM registration invokes the static hooks.
 */
using System;

using System.Runtime.InteropServices;
using System.Security.Cryptography.X509Certificates;

using MIDETRA.DTM.DeviceDTM.Business;
using MIDETRA.DTM.FDT.Runtime;

namespace IXRIRIO.CDTM3738_50
{
    [Guid("7C263129-36F3-4916-9CED-1B75C2AA001D"), ComVisible(true), ClassInterface(ClassInterfaceType.None), ProgId("DTM3738_50.CDTM3738_50")]
    public class CDTM3738_50 : CDeviceDtm, _CDTM3738_50
    {
        public CDTM3738_50() : base(new CDtmContext(), getInstallationPath())
        {
            Create();
        }

        private static String getInstallationPath()
        {
            Uri a = new Uri(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Assembly.CodeBase);
            return System.IO.Path.GetDirectoryName(a.LocalPath);
        }

        protected override CDtmDataModel CreateDataModel(CRTContext aRtContext)
        {
            return new CFFDtmDataModel(aRtContext);
        }

        #region Register/Unregister Functions

        [ComRegisterFunctionAttribute]
        public static void RegisterFunction(Type t)
        {
            CRTRegisterServices.Register(t, CRTRegisterServices.RTCommProtocolId.MIDETRADtmFF);
        }

        [ComUnregisterFunctionAttribute]
        public static void UnregisterFunction(Type t)
        {
            CRTRegisterServices.Unregister(t);
        }
        #endregion
    }
}
