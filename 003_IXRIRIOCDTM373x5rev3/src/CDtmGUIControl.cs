using System;
using System.Runtime.InteropServices;
using MIDETRA.DTM.FDT.Runtime;
using MIDETRA.DTM.DeviceDTM.Presentation;


namespace IXRIRIO.CDTM373x_5_rev3
{
	/// <summary>
	/// The GUIControl object.
	/// </summary>
	[ComVisible(true)]
	[ClassInterface(ClassInterfaceType.None)]
	[ProgId("DTM373x5rev3.CDtmGUIControl")]
	[Guid("32502EB8-DB61-4703-9636-537BF4DB6FF0")]
	public class CDtmGUIControl : CDtmActiveXInterface, _CDtmGUIControl
	{
		public CDtmGUIControl() 
			: base()
		{
		}

		// purpose is to include a function that gets called when an ActiveX is registered with the regasm /codebase tool
		[ComRegisterFunction()]
		public static void RegisterFunction(Type t)
		{
			// Register your component for use with FDT
			CRTRegisterServices.Register(
				t, //  Type of the class to register
				CRTRegisterServices.RTCommProtocolId.DPF_CommProtocolID_SimpleConfigID); 
		}
		// purpose is to include a function that gets called when an ActiveX is unregistered with the regasm tool
		[ComUnregisterFunction()]
		public static void UnregisterFunction(Type t)
		{
			// Unregister your component for use with FDT
			CRTRegisterServices.Unregister(t); 
		}
	}
}
