// The wrapper's native C++ half, which was not shipped: its classes (opaque here; Module reads them at fixed x86 offsets)
// and the two functions of it that Module_VC11.cs calls, declared like the native functions there.
internal struct CCPPWrapperModule { }
internal struct CCPPWrapperApp { }
internal struct CCPPWrapperCtrl
{
    internal struct CCPPWrapperCtrlFactory { }
    internal struct XDtmActiveXControl { }
}
internal struct CCPPWrapperPropPage
{
    internal struct CCPPWrapperPropPageFactory { }
}
internal struct CDtmActiveXControl { }
internal struct IDtmActiveXControl { }

internal partial class Module
{
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void ir(ATL.h* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void nf(CDtmActiveXControl* p0);
}
