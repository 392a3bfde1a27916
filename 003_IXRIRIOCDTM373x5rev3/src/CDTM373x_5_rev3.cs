using System;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;


using MIDETRA.DTM.FDT.Runtime;
using MIDETRA.DTM.DeviceDTM.Business;

namespace IXRIRIO.CDTM373x_5_rev3
{
	// <summary>
	// Business object -> visible for COM client
	// </summary>
	[Guid("C516AD97-70C3-4417-B774-BA24496668CF")]
	[ClassInterface(ClassInterfaceType.None)]
	[ProgId("DTM373x5rev3.CDTM37305")]
	[ComVisible(true)]
	public class CDTM373x_5_rev3 : CDeviceDtm, _CDTM373x_5_rev3
	{
		// <summary>
		// Constructor
		// </summary>
		public CDTM373x_5_rev3() : base(new CDtmContext(), CDTM373x_5_rev3.getInstallationPath()) 
		{
			base.Create();
		}

		private static string getInstallationPath() 
		{
			var codeBase = new Uri(MethodBase.GetCurrentMethod().DeclaringType.Assembly.CodeBase);
			return Path.GetDirectoryName(codeBase.LocalPath);
		}

		// Implement from CDeviceDtm
		protected override CDtmDataModel CreateDataModel(CRTContext aRtContext) 
		{
			return new CFFDtmDataModel(aRtContext);
		}

		
		// purpose is to include a function that gets called when an ActiveX is registered with the regasm /codebase tool
		[ComRegisterFunction]
		public static void RegisterFunction(Type t)
		{
			// Register your component for use with FDT
			CRTRegisterServices.Register(
				t, //  Type of the class to register
				CRTRegisterServices.RTCommProtocolId.DPF_CommProtocolID_SimpleConfigID); 
		}


		// purpose is to include a function that gets called when an ActiveX is unregistered with the regasm tool
		[ComUnregisterFunction]
		public static void UnregisterFunction(Type t)
		{
			// Unregister your component for use with FDT
			CRTRegisterServices.Unregister(t); 
		}
	}
}
