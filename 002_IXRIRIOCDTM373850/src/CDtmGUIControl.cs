/*
 * COM-visible GUI control that adds nothing to CDtmActiveXInterface beyond its COM register and
 * unregister hooks.
 */
using System;
using System.Runtime.InteropServices;

using MIDETRA.DTM.DeviceDTM.Presentation;
using MIDETRA.DTM.FDT.Runtime;

namespace IXRIRIO.CDTM3738_50
{
    [Guid("788FA098-DF37-40B6-8971-2BB5706F5E51"), ComVisible(true), ClassInterface(ClassInterfaceType.None), ProgId("DTM3738_50.CDtmGUIControl")]
    public class CDtmGUIControl : CDtmActiveXInterface, _CDtmGUIControl
    {
        #region Register/Unregister Functions

        [ComRegisterFunctionAttribute]
        public static void RegisterFunction(Type t)
        {
            // Uses the same protocol id that CDTM3738_50 registers with, keeping both COM classes
            // under one protocol.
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
