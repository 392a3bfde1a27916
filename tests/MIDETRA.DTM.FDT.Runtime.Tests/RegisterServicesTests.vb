Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports ProtocolId = MIDETRA.DTM.FDT.Runtime.CRTRegisterServices.RTCommProtocolId

Public Class RegisterServicesTests

    ''' <summary>
    ''' A driver class as the frame's catalogue sees it; only its type is registered.
    ''' </summary>
    <Guid("6F0C2B1E-58A4-4C37-9E2D-1B7A0D4C9E51")>
    Public Class CatalogueDtm
        Inherits CRTDtmInterface
        ''' <summary>
        ''' The base class needs a context, and a fresh CRTContext is enough for a type that is only
        ''' registered.
        ''' </summary>
        Public Sub New()
            MyBase.New(New CRTContext)
        End Sub
    End Class

    ''' <summary>
    ''' Component category keys are the protocol GUID in braces.
    ''' </summary>
    Private Const FFH1_CATEGORY As String = "{" & CRTRegisterServices.PROTOCOL_FFH1_GUID & "}"

    <Fact>
    Public Sub DriverIsListedInTheFdtCategoriesUntilUnregistered()
        Dim t As Type = GetType(CatalogueDtm)
        ' The "B" format gives the GUID in braces, matching the CLSID key name.
        Dim sClassKey As String = "CLSID\" & t.GUID.ToString("B")
        ' COM registration writes the class key before it calls the driver's register function.
        Registry.ClassesRoot.CreateSubKey(sClassKey).Close()

        CRTRegisterServices.Register(t, ProtocolId.MIDETRADtmFF)
        ' MIDETRADtmFF expands into the FDT DTM, device DTM and FFH1 flags.
        Assert.Equal(ProtocolId.FdtDtm Or ProtocolId.FdtDeviceDtm Or ProtocolId.FFH1, CRTRegisterServices.GetRegisteredCommProtocolId(t))
        Using oKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("Component Categories\" & FFH1_CATEGORY)
            Assert.Equal("FDT FIELDBUS FFH1", oKey.GetValue(""))
        End Using

        CRTRegisterServices.Unregister(t)
        ' Unregister deletes the class key created above, not just the category entries.
        Assert.Null(Registry.ClassesRoot.OpenSubKey(sClassKey))
        Assert.Equal(ProtocolId.None, CRTRegisterServices.GetRegisteredCommProtocolId(t))
    End Sub

    <Fact>
    Public Sub GivenCategoriesReplaceTheDeviceDefault()
        Dim t As Type = GetType(CatalogueDtm)
        Registry.ClassesRoot.CreateSubKey("CLSID\" & t.GUID.ToString("B")).Close()
        Try
            ' Explicit flags are registered exactly as given; FdtDeviceDtm is not added.
            CRTRegisterServices.Register(t, ProtocolId.FdtCommunicationDtm Or ProtocolId.Hart)
            Assert.Equal(ProtocolId.FdtCommunicationDtm Or ProtocolId.Hart, CRTRegisterServices.GetRegisteredCommProtocolId(t))
        Finally
            ' Unregistering in Finally removes the class key even when an assert fails, so the
            ' other test does not find it left over.
            CRTRegisterServices.Unregister(t)
        End Try
    End Sub

End Class
