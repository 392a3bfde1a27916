// Stands in for the Win32/COM types of the Windows host (windows.h, unknwn.h, oaidl.h) and for the VC++ runtime's gcroot
// (m, the GCHandle slot FreeGCHandle frees) that 006_part/src/Module_VC11.cs names. Opaque: Module only passes pointers to
// them on to native functions or reads them at fixed x86 offsets.
internal struct HWND__ { }
internal struct HINSTANCE__ { }
internal struct tagMSG { }
internal struct tagRECT { }
internal struct tagSIZE { }
internal struct _GUID { }
internal struct _OSVERSIONINFOA { }
internal struct _RTL_CRITICAL_SECTION { }
internal struct IUnknown { }
internal struct ITypeLib { }
internal struct m { }
