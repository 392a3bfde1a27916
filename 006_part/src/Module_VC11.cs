/*
 * Connects an MFC ActiveX control to a hosted WinForms control. It declares native MFC, ATL,
 * Win32, COM and C runtime entry points as extern methods, plus small managed routines that take
 * the target object as their first pointer argument. Start-up runs the OLE control module
 * initialisation and then enables control containment. The control's mouse, focus, size and
 * keyboard handlers each call the MFC base handler, then pass focus, size or keystrokes on to a
 * managed control whose window or IUnknown pointer sits in a field of the control. The class holds
 * no fields of its own; the routines read native objects at fixed byte offsets as 32-bit integers,
 * so they depend on those layouts and on 4-byte pointers.
 */
using System;

internal partial class Module
{
    /// <summary>
    /// Each extern here carries MethodImplOptions.Unmanaged, so its body is native code bound
    /// outside this class. PreserveSig keeps the native return value as it is, so failure codes
    /// come back as plain ints rather than exceptions. SuppressUnmanagedCodeSecurity skips the
    /// code-access security stack walk on each call. This entry takes the module handle, a reason
    /// value and a reserved pointer, in the order of the standard DLL entry point.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int _DllMainCRTStartup(void* p0, uint p1, void* p2);

    /// <summary>
    /// Blocks the calling thread for the given number of milliseconds; zero gives up the rest of
    /// the time slice with no minimum wait.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern void Sleep(uint p0);

    /// <summary>
    /// Stores p1 into *p0 as one atomic step and returns the value *p0 held before, so a caller can
    /// tell whether it was the one that changed a flag.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int InterlockedExchange(int* p0, int p1);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern uint GetCurrentThreadId();

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern uint GetACP();

    /// <summary>
    /// Writes locale data for locale p0 and info type p1 into the ANSI buffer p2 of p3 chars and
    /// returns the count written, or zero on failure; with p3 zero it returns the size needed
    /// instead.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int GetLocaleInfoA(uint p0, uint p1, sbyte* p2, int p3);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern uint GetThreadLocale();

    /// <summary>
    /// The caller must set the size field at the start of the structure before the call, or the
    /// call fails and returns zero.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int GetVersionExA(_OSVERSIONINFOA* p0);

    /// <summary>
    /// Constructs an MFC application object in memory at p0 that the caller owns and returns the
    /// constructed object; DestructWinApp is the matching teardown for that memory.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Runtime.CompilerServices.SpecialName]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe CWinApp* ConstructWinApp(CWinApp* p0, sbyte* p1);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void DestructWinApp(CWinApp* p0);

    /// <summary>
    /// A null manager argument selects the default container support, which AppInitInstance relies
    /// on.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void AfxEnableControlContainer(COccManager* p0);

    /// <summary>
    /// These two return the base OLE control module's start-up and shutdown results, which
    /// AppInitInstance and AppExitInstance pass back unchanged.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int OleControlModuleInitInstance(COleControlModule* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int OleControlModuleExitInstance(COleControlModule* p0);

    /// <summary>
    /// Raises a structured exception with code p0, flags p1 and p2 arguments taken from the array
    /// p3; it does not return unless a handler resumes execution.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void RaiseException(uint p0, uint p1, uint p2, uint* p3);

    /// <summary>
    /// Enter blocks until the calling thread owns the section, and the owner may enter it again;
    /// each Enter needs a matching Leave on the same thread.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void EnterCriticalSection(_RTL_CRITICAL_SECTION* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void LeaveCriticalSection(_RTL_CRITICAL_SECTION* p0);

    /// <summary>
    /// A section must be initialised before any Enter or Leave, and deleted only once no thread
    /// still uses it; InitCriticalSection wraps the initialisation so that a failure becomes a
    /// return code.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void InitializeCriticalSection(_RTL_CRITICAL_SECTION* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void DeleteCriticalSection(_RTL_CRITICAL_SECTION* p0);

    /// <summary>
    /// Releases a string allocated by the system BSTR allocator; a null pointer is accepted and
    /// ignored.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void SysFreeString(char* p0);

    /// <summary>
    /// Returns the module state active on the current thread; UpdateRegistry reads the 32-bit field
    /// at offset 8 of it as an instance handle.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe AFX_MODULE_STATE* AfxGetModuleState();

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe AFX_MODULE_STATE* AfxGetStaticModuleState();

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Runtime.CompilerServices.SpecialName]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe AFX_MAINTAIN_STATE2* ConstructMaintainState(AFX_MAINTAIN_STATE2* p0, AFX_MODULE_STATE* p1);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void delete(void* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void DeleteArray(void* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern int AfxDllCanUnloadNow();

    /// <summary>
    /// On success *p4 receives an interface holding one reference that the caller must release; on
    /// failure a negative HRESULT comes back.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int CoCreateInstance(_GUID* p0, IUnknown* p1, uint p2, _GUID* p3, void** p4);

    /// <summary>
    /// The lock and unlock calls adjust a module-wide lock count and must be made in matched pairs,
    /// or AfxDllCanUnloadNow keeps reporting the module as busy or lets it unload too early.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern void AfxOleLockApp();

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern void AfxOleUnlockApp();

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int AfxDllGetClassObject(_GUID* p0, _GUID* p1, void** p2);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void NativeHelper1();

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void NativeHelper2();

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void NativeHelper3();

    /// <summary>
    /// Each of these returns the base class map that a derived map chains to, so event, dispatch,
    /// message and interface lookups fall back to the base control when a derived entry is missing.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe AFX_EVENTMAP* GetBaseEventMap();

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe AFX_DISPMAP* GetBaseDispatchMap();

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe AFX_MSGMAP* GetBaseMessageMap();

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe AFX_INTERFACEMAP* GetBaseInterfaceMap();

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Runtime.CompilerServices.SpecialName]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe COleControlSite* ConstructOleControlSite(COleControlSite* p0, COleControlContainer* p1);

    /// <summary>
    /// Pairs with DestructOleObjectFactory, which DestructCtrlFactory and DestructPropPageFactory
    /// reach through their casts.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Runtime.CompilerServices.SpecialName]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe COleObjectFactory* ConstructOleObjectFactory(COleObjectFactory* p0, _GUID* p1, CRuntimeClass* p2, int p3, sbyte* p4);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void DestructOleObjectFactory(COleObjectFactory* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe CRuntimeClass* GetOleControlClass();

    /// <summary>
    /// Loads a registered type library by GUID, major and minor version and locale; on success *p4
    /// holds a reference the caller must release.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int LoadRegTypeLib(_GUID* p0, ushort p1, ushort p2, uint p3, ITypeLib** p4);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void OleControlOnSetFocus(COleControl* p0, CWnd* p1);

    /// <summary>
    /// Allocates p0 bytes; its result is released only through delete.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void* @new(uint p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void OleControlSiteCleanup(COleControlSite* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void OleControlSiteConnect(COleControlSite* p0, _GUID* p1, uint p2);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void OleControlSiteDisconnect(COleControlSite* p0);

    /// <summary>
    /// Moves both corners of the rectangle by p1 horizontally and p2 vertically while width and
    /// height stay the same, so (0,0,10,20) offset by 5,5 becomes (5,5,15,25).
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int OffsetRect(tagRECT* p0, int p1, int p2);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int OleControlSiteActivate(COleControlSite* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe uint OleControlSiteConnectSink(COleControlSite* p0, _GUID* p1, IUnknown* p2);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void DestructClientDC(CClientDC* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void ConvertDcSize(CDC* p0, tagSIZE* p1);

    /// <summary>
    /// Obtains a device context for the client area of window p1 and must be paired with
    /// DestructClientDC, which releases it.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Runtime.CompilerServices.SpecialName]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe CClientDC* ConstructClientDC(CClientDC* p0, CWnd* p1);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern int AfxOleInit();

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe _AFX_THREAD_STATE* AfxGetThreadState();

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void DestructOleControlSite(COleControlSite* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe CTypeLibCache* AfxGetTypeLibCache(_GUID* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe uint ExternalAddRef(CCmdTarget* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe uint ExternalRelease(CCmdTarget* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe uint ExternalQueryInterface(CCmdTarget* p0, void* p1, void** p2);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void OleControlDoPropExchange(COleControl* p0, CPropExchange* p1);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int OleControlOnMouseActivate(COleControl* p0, CWnd* p1, uint p2, uint p3);

    /// <summary>
    /// SetFocus returns the window that had focus before, or null; GetFocus reports only windows
    /// attached to the calling thread's message queue.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe HWND__* SetFocus(HWND__* p0);

    /// <summary>
    /// Nonzero only when p1 is a child or a deeper descendant of p0; a window is not its own child,
    /// so IsChild(h, h) is zero.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int IsChild(HWND__* p0, HWND__* p1);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe HWND__* GetFocus();

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void WndMoveWindow(CWnd* p0, int p1, int p2, int p3, int p4, int p5);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void OleControlOnSize(COleControl* p0, uint p1, int p2, int p3);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe COleControlContainer* GetControlContainer(CWnd* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int WndPreTranslateMessage(CWnd* p0, tagMSG* p1);

    /// <summary>
    /// Calls the target window procedure and waits for it to finish, so the message skips the queue
    /// and any pretranslation.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int SendMessageA(HWND__* p0, uint p1, uint p2, int p3);

    /// <summary>
    /// Turns a key message into a character message posted to the queue; it does not dispatch the
    /// key message itself.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int TranslateMessage(tagMSG* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Runtime.CompilerServices.SpecialName]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe CWnd* ConstructWnd(CWnd* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int EnableWindow(HWND__* p0, int p1);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int CreateControl(CWnd* p0, _GUID* p1, sbyte* p2, uint p3, tagRECT* p4, CWnd* p5, uint p6, CFile* p7, int p8, char* p9);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void DestructWnd(CWnd* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int OleControlSiteCheckInterface(COleControlSite* p0, _GUID* p1);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe CWnd* OleControlGetParent(COleControl* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void OleControlUpdate(COleControl* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void OleControlSetInitialSize(COleControl* p0, int p1, int p2);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void DestructOleControl(COleControl* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void OleControlInitializeIIDs(COleControl* p0, _GUID* p1, _GUID* p2);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Runtime.CompilerServices.SpecialName]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe COleControl* ConstructOleControl(COleControl* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int LoadTypeLib(char* p0, ITypeLib** p1);

    /// <summary>
    /// malloc and free pair only with each other, and free with null does nothing.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void free(void* p0);

    /// <summary>
    /// Converts p3 bytes of p2 from code page p0 into p4, which holds p5 chars; a byte count of -1
    /// means the input is null-terminated and the terminator is converted too, and a capacity of
    /// zero returns the size needed.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int MultiByteToWideChar(uint p0, uint p1, sbyte* p2, int p3, char* p4, int p5);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void* malloc(uint p0);

    /// <summary>
    /// lstrlenA and lstrlenW count characters up to the terminator, not bytes, and return zero for
    /// a null pointer.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int lstrlenA(sbyte* p0);

    /// <summary>
    /// Writes the path of module p0 into buffer p1 of p2 chars and returns the length copied; a
    /// return equal to p2 means the path was cut short.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe uint GetModuleFileNameA(HINSTANCE__* p0, sbyte* p1, uint p2);

    /// <summary>
    /// Restores the stack guard page after a stack overflow has been handled and returns zero if
    /// that fails.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern int _resetstkoflw();

    /// <summary>
    /// Returns the length of a BSTR in characters from its length prefix, so embedded nulls count;
    /// a null BSTR gives zero.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe uint SysStringLen(char* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void __CxxUnregisterExceptionObject(void* p0, int p1);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void DeleteException(CException* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int __CxxRegisterExceptionObject(void* p0, void* p1);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void* AllocateArray(uint p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern int __CxxQueryExceptionSize();

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int __CxxDetectRethrow(void* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int __CxxExceptionFilter(void* p0, void* p1, int p2, void* p3);

    /// <summary>
    /// Compares p2 bytes and returns zero only when all of them are equal; the sign of a nonzero
    /// result gives the order of the first byte that differs.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int memcmp(void* p0, void* p1, uint p2);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int lstrlenW(char* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern void NativeHelper4();

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe AFX_MSGMAP* GetPropertyPageBaseMessageMap();

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe CRuntimeClass* GetOlePropertyPageClass();

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Runtime.CompilerServices.SpecialName]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe COlePropertyPage* ConstructOlePropertyPage(COlePropertyPage* p0, uint p1, uint p2);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void DDP_PostProcessing(CDataExchange* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int AfxOleUnregisterClass(_GUID* p0, sbyte* p1);

    /// <summary>
    /// Writes registry entries for the property page whose class id is p1, using instance p0 to
    /// locate the module; UpdateRegistry is its caller in this class.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe int AfxOleRegisterPropertyPageClass(HINSTANCE__* p0, _GUID* p1, uint p2);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void DestructOlePropertyPage(COlePropertyPage* p0);

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern void NativeHelper5();

    /// <summary>
    /// Returns null on success and the passed handle on failure.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Unmanaged | System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)]
    [System.Security.SuppressUnmanagedCodeSecurityAttribute]
    public static extern unsafe void* LocalFree(void* p0);

    /// <summary>
    /// Tears down the module wrapper by handing it to ir through the ATL.h pointer type;
    /// DestructAtlMfcModule below does the same for the ATL MFC module.
    /// </summary>
    public static unsafe void DestructModule(CCPPWrapperModule* p)
    {
        ir((ATL.h*)(p));
    }

    public static unsafe void DestructAtlMfcModule(ATL.CAtlMfcModule* p)
    {
        ir((ATL.h*)(p));
    }

    /// <summary>
    /// The app object and the control module share the MFC application teardown; the casts keep the
    /// address unchanged, so each object must begin with its CWinApp part.
    /// </summary>
    public static unsafe void DestructApp(CCPPWrapperApp* p)
    {
        DestructWinApp((CWinApp*)(p));
    }

    public static unsafe void DestructOleControlModule(COleControlModule* p)
    {
        DestructWinApp((CWinApp*)(p));
    }

    /// <summary>
    /// Runs the OLE control module's own start-up first. Control containment is switched on only
    /// when that start-up reports nonzero success, so a failed start-up returns its zero result
    /// with no container support enabled.
    /// </summary>
    public static unsafe int AppInitInstance(CCPPWrapperApp* p)
    {
        int ret = OleControlModuleInitInstance((COleControlModule*)(p));
        if (ret != 0)
        {
            AfxEnableControlContainer(null);
        }
        return ret;
    }

    /// <summary>
    /// Forwards shutdown to the base module and returns its exit code unchanged.
    /// </summary>
    public static unsafe int AppExitInstance(CCPPWrapperApp* p)
    {
        return OleControlModuleExitInstance((COleControlModule*)(p));
    }

    /// <summary>
    /// The slot at p holds a GC handle stored as a 32-bit integer. The handle is rebuilt from that
    /// value and freed, so the managed object it kept alive can be collected, and the slot is then
    /// zeroed so it no longer refers to the freed handle.
    /// </summary>
    public static unsafe void FreeGCHandle(m* p)
    {
        IntPtr handleValue = new IntPtr(*(int*)p);
        // The explicit conversion from IntPtr to GCHandle throws InvalidOperationException for a
        // zero value, so the slot must hold a live handle when this runs.
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handleValue;
        handle.Free();
        *(int*)p = 0;
    }

    public static unsafe void Dump(CObject* p, CDumpContext* dc)
    {
    }

    public static unsafe void AssertValid(CObject* p)
    {
    }

    public static unsafe void Serialize(CObject* p, CArchive* ar)
    {
    }

    /// <summary>
    /// Builds a lock record in caller memory. The first 4 bytes hold the critical section pointer,
    /// and the byte at offset 4 records whether this record holds the lock now. The flag is cleared
    /// before the optional Enter, so a record built with bInitialLock false starts unlocked.
    /// </summary>
    [System.Runtime.CompilerServices.SpecialName]
    public static unsafe ATL.n* ConstructCritSecLock(ATL.n* p, ATL.CComCriticalSection* cs, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool bInitialLock)
    {
        *(int*)p = (int)cs;
        *(sbyte*)((IntPtr)p + 4) = 0;
        // Enter comes before the flag is set, so the flag becomes 1 only once the section is
        // owned.
        if (bInitialLock)
        {
            EnterCriticalSection((_RTL_CRITICAL_SECTION*)cs);
            *(sbyte*)((IntPtr)p + 4) = 1;
        }
        return p;
    }

    /// <summary>
    /// Leaves the section only when the flag at offset 4 says this record holds it, then clears the
    /// flag; a second Unlock finds 0 and does not leave the section again.
    /// </summary>
    public static unsafe void Unlock(ATL.n* p)
    {
        if (*(byte*)((IntPtr)p + 4) != 0)
        {
            LeaveCriticalSection((_RTL_CRITICAL_SECTION*)(*(int*)p));
            *(sbyte*)((IntPtr)p + 4) = 0;
        }
    }

    /// <summary>
    /// Compares two 16-byte GUIDs as four 32-bit words at offsets 0, 4, 8 and 12 and returns 1 only
    /// when all four match, else 0; equal bytes always give equal words, so the result matches a
    /// byte-by-byte compare.
    /// </summary>
    public static unsafe int InlineIsEqualGUID(_GUID* rguid1, _GUID* rguid2)
    {
        int result;
        // The && chain stops at the first word that differs, so GUIDs differing in their first
        // four bytes are rejected after one comparison.
        if ((*(int*)(rguid1) == *(int*)(rguid2)) && (*(int*)((IntPtr)rguid1 + 4) == *(int*)((IntPtr)rguid2 + 4)) && (*(int*)((IntPtr)rguid1 + 8) == *(int*)((IntPtr)rguid2 + 8)) && (*(int*)((IntPtr)rguid1 + 12) == *(int*)((IntPtr)rguid2 + 12)))
        {
            result = 1;
        }
        else
        {
            result = 0;
        }
        return result;
    }

    /// <summary>
    /// Returns the fixed value 3 on every call and reads no state.
    /// </summary>
    public static uint GetFlags()
    {
        return 3u;
    }

    /// <summary>
    /// Reads the first 32-bit field of the entry as a BSTR and frees it; the entry itself and its
    /// other fields are left to the caller.
    /// </summary>
    public static unsafe void FreeStringDispId(ATL.CComTypeInfoHolder.stringdispid* p)
    {
        SysFreeString((char*)(*(int*)(p)));
    }

    /// <summary>
    /// The first 32-bit field holds the string, and freeing it releases the string; a field that
    /// was never assigned and holds null is ignored by SysFreeString.
    /// </summary>
    public static unsafe void DestructComBSTR(ATL.CComBSTR* p)
    {
        SysFreeString((char*)(*(int*)(p)));
    }

    /// <summary>
    /// Initialises the section and turns a structured exception raised during initialisation into a
    /// return code: 0 on success, or a negative value chosen from the exception code.
    /// </summary>
    public static unsafe int InitCriticalSection(ATL.CComCriticalSection* p)
    {
        int result = 0;
        try
        {
            InitializeCriticalSection((_RTL_CRITICAL_SECTION*)p);
        }
        catch
        {
            // One specific exception code maps to one failure value and any other code to a
            // second, more general one; both are negative, which COM treats as failure.
            result = ((System.Runtime.InteropServices.Marshal.GetExceptionCode() == -1073741801) ? -2147024882 : -2147467259);
        }
        return result;
    }

    /// <summary>
    /// This destructor and the two factory destructors below forward to the MFC base teardown by
    /// reinterpreting the pointer as its base class at the same address.
    /// </summary>
    public static unsafe void DestructWinFormsControlSite(CWinFormsControlSite* p)
    {
        DestructOleControlSite((COleControlSite*)(p));
    }

    public static unsafe void DestructCtrlFactory(CCPPWrapperCtrl.CCPPWrapperCtrlFactory* p)
    {
        DestructOleObjectFactory((COleObjectFactory*)(p));
    }

    /// <summary>
    /// Returns the runtime class of the MFC OLE control, so the control's runtime-class chain ends
    /// at that base.
    /// </summary>
    public static unsafe CRuntimeClass* GetCtrlBaseClass()
    {
        return GetOleControlClass();
    }

    /// <summary>
    /// Returns a fixed 1 and changes no count, so the value cannot tell a caller when the object
    /// may be freed; ControlRelease behaves the same way.
    /// </summary>
    public static unsafe uint ControlAddRef(CCPPWrapperCtrl* p)
    {
        return 1u;
    }

    public static unsafe uint ControlRelease(CCPPWrapperCtrl* p)
    {
        return 1u;
    }

    /// <summary>
    /// Returns one fixed value for every instance without reading p, so changing the bits changes
    /// them for all controls.
    /// </summary>
    public static unsafe uint GetMiscStatus(CCPPWrapperCtrl* p)
    {
        return 197009u;
    }

    /// <summary>
    /// Hands the embedded interface object to nf, seen as a CDtmActiveXControl at the same address.
    /// </summary>
    public static unsafe void DestructDtmInterface(CCPPWrapperCtrl.XDtmActiveXControl* p)
    {
        nf((CDtmActiveXControl*)(p));
    }

    /// <summary>
    /// Moves focus into the control on a mouse click before the base handler runs. The control's
    /// window handle is read from offset 32, with 0 used when p is null. Focus moves only when it
    /// is on neither that window nor any of its descendants, so a click inside a focused child
    /// keeps focus there.
    /// </summary>
    public static unsafe int OnMouseActivate(CCPPWrapperCtrl* p, CWnd* pDesktopWnd, uint nHitTest, uint message)
    {
        // The focus is read before any change, so both tests below see the state from before the
        // click.
        HWND__* focusWnd = GetFocus();
        int ctrlWnd;
        if (p == null)
        {
            ctrlWnd = 0;
        }
        else
        {
            ctrlWnd = *(int*)((IntPtr)p + 32);
        }
        // Example with control handle H: if focus is already H, nothing changes; if focus is on a
        // child C of H, IsChild(H, C) is nonzero and focus stays on C; if focus is anywhere else,
        // SetFocus(H) runs.
        if ((int)focusWnd != ctrlWnd)
        {
            int parentWnd;
            if (p == null)
            {
                parentWnd = 0;
            }
            else
            {
                parentWnd = *(int*)((IntPtr)p + 32);
            }
            if (IsChild((HWND__*)parentWnd, focusWnd) == 0)
            {
                int targetWnd;
                if (p == null)
                {
                    targetWnd = 0;
                }
                else
                {
                    targetWnd = *(int*)((IntPtr)p + 32);
                }
                SetFocus((HWND__*)targetWnd);
            }
        }
        // The base MFC handler always runs last, after any focus change, and its result is what
        // this method returns.
        return OleControlOnMouseActivate((COleControl*)(p), pDesktopWnd, nHitTest, message);
    }

    /// <summary>
    /// After the base focus handling, passes focus on to the hosted managed control whose IUnknown
    /// pointer is stored at offset 576.
    /// </summary>
    public static unsafe void OnSetFocus(CCPPWrapperCtrl* p, CWnd* pOldWnd)
    {
        OleControlOnSetFocus((COleControl*)(p), pOldWnd);
        // The hosted control is focused only when this property returns a non-null path; the check
        // runs before any interop work.
        if (System.Windows.Forms.Application.ExecutablePath != null)
        {
            uint num = (uint) * (int*)((IntPtr)p + 576);
            // Zero means no hosted control has been stored yet, so there is nothing to focus.
            if (num != 0u)
            {
                // The stored 32-bit value becomes an IUnknown pointer; the object behind it must
                // be a WinForms Control or the cast throws InvalidCastException.
                IntPtr pUnk = default(IntPtr);
                pUnk = new IntPtr(num);
                ((System.Windows.Forms.Control)System.Runtime.InteropServices.Marshal.GetObjectForIUnknown(pUnk)).Focus();
            }
        }
    }

    /// <summary>
    /// After the base OnSize has run, resizes the embedded window at offset 488 to cover the whole
    /// client area.
    /// </summary>
    public static unsafe void OnSize(CCPPWrapperCtrl* p, uint nType, int cx, int cy)
    {
        OleControlOnSize((COleControl*)(p), nType, cx, cy);
        // hostWnd is the address of an object embedded in the control, not a pointer loaded from a
        // field.
        CCPPWrapperCtrl* hostWnd = (CCPPWrapperCtrl*)((IntPtr)p + 488);
        if (hostWnd != null)
        {
            // A zero handle at the embedded window's own offset 32 means it has no window yet, so
            // the move is skipped and a later size message sizes it.
            int hWnd = *(int*)((IntPtr)hostWnd + 32);
            if (0 != hWnd)
            {
                // Places it at (0,0) with the new width and height; cx 300 and cy 200 give a 300
                // by 200 window in the top-left corner of the control.
                WndMoveWindow((CWnd*)(hostWnd), 0, 0, cx, cy, 1);
            }
        }
    }

    /// <summary>
    /// Lets a hosted WinForms control see keystrokes before MFC does. The message field at offset
    /// 4, minus 256, selects the case, so message values 256, 257, 258, 260 and 261 are examined,
    /// while 259 and all other values go straight to the base handler.
    /// </summary>
    public static unsafe int PreTranslateMessage(CCPPWrapperCtrl* p, tagMSG* a_pMsg)
    {
        switch (*(int*)((IntPtr)a_pMsg + 4) - 256)
        {
        case 0:
        case 1:
        case 2:
        case 4:
        case 5:
            // Finds the WinForms control whose handle is the message window at offset 0 or an
            // ancestor of it; null means the target belongs to no managed control.
            System.Windows.Forms.Control control = System.Windows.Forms.Control.FromChildHandle(new IntPtr(*(int*)a_pMsg));
            if (!(control == null))
            {
                System.IntPtr controlHandle = control.Handle;
                int ctrlWnd;
                if (p == null)
                {
                    ctrlWnd = 0;
                }
                else
                {
                    ctrlWnd = *(int*)((IntPtr)p + 32);
                }
                // Only controls whose window is a descendant of this control's window are handled
                // here; managed windows elsewhere fall through to MFC.
                if (IsChild((HWND__*)ctrlWnd, (HWND__*)controlHandle.ToPointer()) != 0)
                {
                    System.IntPtr lParam = new IntPtr(*(int*)((IntPtr)a_pMsg + 12));
                    System.IntPtr wParam = new IntPtr(*(int*)((IntPtr)a_pMsg + 8));
                    System.IntPtr msgWnd = new IntPtr(*(int*)a_pMsg);
                    // Builds a WinForms Message from the MSG fields: window at offset 0, message
                    // at 4, wParam at 8 and lParam at 12.
                    System.Windows.Forms.Message msg = System.Windows.Forms.Message.Create(msgWnd, *(int*)((IntPtr)a_pMsg + 4), wParam, lParam);
                    // True means the managed control consumed the key, and returning 1 tells the
                    // caller not to dispatch the message any further.
                    if (control.PreProcessMessage(ref msg))
                    {
                        return 1;
                    }
                    // For wParam values 9, 13 and 37 to 40 the message is delivered here instead
                    // of by the normal loop; any other wParam goes to the base handler.
                    switch (*(int*)((IntPtr)a_pMsg + 8))
                    {
                    case 9:
                    case 13:
                    case 37:
                    case 38:
                    case 39:
                    case 40:
                        // TranslateMessage runs first so any character message is queued, then
                        // SendMessageA delivers the original message straight to its window;
                        // returning 1 stops the caller from dispatching it a second time.
                        TranslateMessage(a_pMsg);
                        SendMessageA((HWND__*)(*(int*)a_pMsg), (uint) * (int*)((IntPtr)a_pMsg + 4), (uint) * (int*)((IntPtr)a_pMsg + 8), *(int*)((IntPtr)a_pMsg + 12));
                        return 1;
                    }
                }
            }
            break;
        }
        // Reached for other message values, for windows with no managed control, for targets
        // outside this control, and for keys the managed control did not take.
        return WndPreTranslateMessage((CWnd*)(p), a_pMsg);
    }

    /// <summary>
    /// Reports one type information entry through pctinfo and returns 0; a null pctinfo gets a
    /// negative failure code and nothing is written.
    /// </summary>
    public static unsafe int GetTypeInfoCount(ATL.l* p, uint* pctinfo)
    {
        int result;
        if (pctinfo == null)
        {
            result = -2147467261;
        }
        else
        {
            *(int*)(pctinfo) = 1;
            result = 0;
        }
        return result;
    }

    /// <summary>
    /// Returns the first 32-bit field of the object at p, reinterpreted as an IDtmActiveXControl
    /// pointer; this method adds no reference.
    /// </summary>
    public static unsafe IDtmActiveXControl* GetInterface(ATL.av* p)
    {
        return (IDtmActiveXControl*)(*(int*)(p));
    }

    /// <summary>
    /// Reads the same field as GetInterface and returns it as the other pointer type.
    /// </summary>
    public static unsafe ATL.aw* GetInnerPointer(ATL.av* p)
    {
        return (ATL.aw*)(*(int*)(p));
    }

    /// <summary>
    /// Maps the 32-bit field at offset 36 to a strict 0 or 1; any nonzero value, not only 1, counts
    /// as registered.
    /// </summary>
    public static unsafe int IsFactoryRegistered(COleObjectFactory* p)
    {
        int result;
        if (*(int*)((IntPtr)p + 36) == 0)
        {
            result = 0;
        }
        else
        {
            result = 1;
        }
        return result;
    }

    /// <summary>
    /// EnableWnd and DisableWnd both read the window handle at offset 32 and differ only in the
    /// flag passed to EnableWindow: 1 enables, 0 disables.
    /// </summary>
    public static unsafe void EnableWnd(CWnd* p)
    {
        EnableWindow((HWND__*)(*(int*)((IntPtr)p + 32)), 1);
    }

    public static unsafe void DisableWnd(CWnd* p)
    {
        EnableWindow((HWND__*)(*(int*)((IntPtr)p + 32)), 0);
    }

    public static unsafe void DoDataExchange(CWnd* p, CDataExchange* pDX)
    {
    }

    public static unsafe void DeleteObject(void* p)
    {
        delete(p);
    }

    public static unsafe void DestructPropPageFactory(CCPPWrapperPropPage.CCPPWrapperPropPageFactory* p)
    {
        DestructOleObjectFactory((COleObjectFactory*)(p));
    }

    /// <summary>
    /// Returns the runtime class of the OLE property page base.
    /// </summary>
    public static unsafe CRuntimeClass* GetPropPageBaseClass()
    {
        return GetOlePropertyPageClass();
    }

    /// <summary>
    /// Registers the property page when bRegister is nonzero and unregisters it when it is zero;
    /// both branches use the class id at offset 40 of the factory, so both refer to the same id.
    /// </summary>
    public static unsafe int UpdateRegistry(CCPPWrapperPropPage.CCPPWrapperPropPageFactory* p, int bRegister)
    {
        if (bRegister != 0)
        {
            // The instance handle comes from the 32-bit field at offset 8 of the current module
            // state, so this module's state must be active when this is called.
            return AfxOleRegisterPropertyPageClass((HINSTANCE__*)(*(int*)((IntPtr)AfxGetModuleState() + 8)), (_GUID*)((IntPtr)p + 40), 2u);
        }
        // The second argument is null, so only the class id identifies what is removed.
        return AfxOleUnregisterClass((_GUID*)((IntPtr)p + 40), null);
    }

    public static unsafe void DestructPropPage(CCPPWrapperPropPage* p)
    {
        DestructOlePropertyPage((COlePropertyPage*)(p));
    }

    /// <summary>
    /// Exchanges no fields of its own; only the property-page post-processing runs on the exchange
    /// object.
    /// </summary>
    public static unsafe void PropPageDoDataExchange(CCPPWrapperPropPage* p, CDataExchange* pDX)
    {
        DDP_PostProcessing(pDX);
    }
}
