Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System
Imports System.Diagnostics
Imports System.Reflection

''' <summary>
''' Helper class to register DTM components
''' </summary>
<ComVisible(False)> _
Public Class CRTRegisterServices

    Public Enum RTCommProtocolId
        None = &H0
        Hart = &H1
        ProfibusDpv0 = &H10
        ProfibusDpv1 = &H20
        FFH1 = &H100
        MIDETRADtmFF = FFH1 : DPF_CommProtocolID_SimpleConfigID = FFH1
        FFHSE = &H200

        ''' <summary>
        ''' FDT DTM
        ''' </summary>
        FdtDtm = &H10000

        ''' <summary>
        ''' FDT DTM Device
        ''' </summary>
        FdtDeviceDtm = &H20000

        ''' <summary>
        ''' FDT DTM Module
        ''' </summary>
        FdtModule = &H40000

        ''' <summary>
        ''' FDT DTM Channel
        ''' </summary>
        FdtChannel = &H80000

        ''' <summary>
        ''' FDT DTM Communication
        ''' </summary>
        FdtCommunicationDtm = &H100000

        ''' <summary>
        ''' FDT DTM .NET CLR2.0
        ''' </summary>
        FdtNETCLR20Dtm = &H200000

        FdtDtmCategories = &HFF0000

    End Enum

    ''' <summary>
    ''' Structure that holds the Guid and name of a DTM category.
    ''' </summary>
    Private Structure TCategoryEntry
        Public Sub New(aEnumId As RTCommProtocolId, aGUID As String, aName As String)
            EnumId = aEnumId : GUID = aGUID : Name = aName
        End Sub

        Public EnumId As RTCommProtocolId
        Public GUID As String   ' display format: "{A5F5FACA-489F-11d4-86DE-00E0987270B9}"
        Public Name As String
    End Structure
    Private Shared m_CategoryTable As TCategoryEntry() = { _
            New TCategoryEntry(RTCommProtocolId.FdtDtm, FDT_DTM_GUID, "FDT DTM"), _
            New TCategoryEntry(RTCommProtocolId.FdtDeviceDtm, FDT_DTM_DEVICE_GUID, "FDT DTM Device"), _
            New TCategoryEntry(RTCommProtocolId.FdtModule, FDT_DTM_MODULE_GUID, "FDT DTM Module"), _
            New TCategoryEntry(RTCommProtocolId.FdtChannel, FDT_DTM_CHANNEL_GUID, "FDT DTM Channel"), _
            New TCategoryEntry(RTCommProtocolId.FdtCommunicationDtm, FDT_DTM_COMMUNICATION_GUID, "FDT DTM Communication"), _
            New TCategoryEntry(RTCommProtocolId.Hart, PROTOCOL_HART_GUID, "FDT FIELDBUS Hart"), _
            New TCategoryEntry(RTCommProtocolId.ProfibusDpv0, PROTOCOL_DPV0_GUID, "FDT FIELDBUS Profibus DPV0"), _
            New TCategoryEntry(RTCommProtocolId.ProfibusDpv1, PROTOCOL_DPV1_GUID, "FDT FIELDBUS Profibus DPV1"), _
            New TCategoryEntry(RTCommProtocolId.FFH1, PROTOCOL_FFH1_GUID, "FDT FIELDBUS FFH1"), _
            New TCategoryEntry(RTCommProtocolId.FFHSE, PROTOCOL_FFHSE_GUID, "FDT FIELDBUS FFHSE"), _
            New TCategoryEntry(RTCommProtocolId.FdtNETCLR20Dtm, FDT_DTM_NET_CLR20_GUID, "FDT DTM .NET CLR2.0")}

    ' guest.dll
    Public Const PROTOCOL_HART_GUID As String = "036D1498-387B-11D4-86E1-00E0987270B9"
    Public Const PROTOCOL_DPV0_GUID As String = "036D1497-387B-11D4-86E1-00E0987270B9"
    Public Const PROTOCOL_DPV1_GUID As String = "036D1499-387B-11D4-86E1-00E0987270B9"
    Public Const PROTOCOL_FFH1_GUID As String = "036D1691-387B-11D4-86E1-00E0987270B9"
    Public Const PROTOCOL_FFHSE_GUID As String = "036D1692-387B-11D4-86E1-00E0987270B9"

    ' guest.dll
    Public Const FDT_DTM_GUID As String = "036D1490-387B-11D4-86E1-00E0987270B9"
    Public Const FDT_DTM_DEVICE_GUID As String = "036D1491-387B-11D4-86E1-00E0987270B9"
    Public Const FDT_DTM_MODULE_GUID As String = "036D1492-387B-11D4-86E1-00E0987270B9"
    Public Const FDT_DTM_CHANNEL_GUID As String = "036D1493-387B-11D4-86E1-00E0987270B9"
    Public Const FDT_DTM_COMMUNICATION_GUID As String = "036D1494-387B-11D4-86E1-00E0987270B9"

    Public Const FDT_DTM_NET_CLR20_GUID As String = "15E5ED7E-7D14-4E1C-9F83-C5C07730153F"

    Private Const DTMMASTER_CURRENT_SETUP_ACTION As String = "_DTMMASTER_CURRENT_SETUP_ACTION"


    ''' <summary>
    ''' Register given class in registry and Category
    ''' </summary>
    ''' <param name="t">Dtm to be registered</param>
    Public Shared Sub Register(t As System.Type, aDtmProtId As RTCommProtocolId)
        Trace.WriteLine("Register class begin")
        Trace.Indent()
        Try
            If Not t Is Nothing Then
                If t.IsSubclassOf(GetType(MIDETRA.DTM.FDT.Runtime.CRTDtmInterface)) Then
                    If (aDtmProtId And RTCommProtocolId.FdtDtmCategories) = 0 Then
                        aDtmProtId = aDtmProtId Or RTCommProtocolId.FdtDtm Or RTCommProtocolId.FdtDeviceDtm
                    End If
                    Call RegisterFdtCom(t, aDtmProtId)
                    Call WriteFDTCatalogUpdate(t, "registered")
                ElseIf t.IsSubclassOf(GetType(System.Windows.Forms.UserControl)) Then
                    Call RegisterFdtGUI(t)
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine("Error catched: " & ex.Message)
        End Try
        Trace.Unindent()
        Trace.WriteLine("Register class end")
    End Sub

    ''' <summary>
    ''' Registers the given Category CatId in the Registry under KEY given in Descriptor,
    ''' plus then CategoryName under Category KEY
    ''' </summary>
    ''' <param name="t">Tpe of the class to be registered</param>
    ''' <param name="aCatId">GUID of the Category the class has to implemented</param>
    Public Shared Sub RegisterImplementedCategory(t As Type, aCatId As Guid, aCatDescription As [String])
        Trace.WriteLine("RegisterImplementedCategory begin")
        Trace.Indent()
        Dim key As RegistryKey = Nothing
        Try
            If t IsNot Nothing Then
                ' Get Read/Writeable key
                key = GetMyRegistryKey(t, True)
                ' and set the parameters
                CreateCategoryKey(key, aCatId.ToString("D"), aCatDescription)
            End If
        Catch ex As Exception
            Trace.WriteLine("Error catched: " & ex.Message)
        Finally
            If Not key Is Nothing Then
                key.Close()
            End If
        End Try
        Trace.Unindent()
        Trace.WriteLine("RegisterImplementedCategory end")
    End Sub

    ''' <summary>
    ''' Unregister given class
    ''' </summary>
    Public Shared Sub Unregister(t As System.Type)
        Trace.WriteLine("Unregister class begin")
        Trace.Indent()
        Try
            If Not t Is Nothing Then
                Call Microsoft.Win32.Registry.ClassesRoot.DeleteSubKeyTree(BuildMyRegGuid(t))
                Call WriteFDTCatalogUpdate(t, "unregistered")
            End If
        Catch ex As Exception
            Trace.WriteLine("Error catched: " & ex.Message)
        End Try
        Trace.Unindent()
        Trace.WriteLine("Unregister class end")
    End Sub

    ''' <summary>
    ''' Returns the categories and protocols the DTM class was registered for
    ''' </summary>
    ''' <returns>None: DTM is not registered for any category
    ''' otherwise the combination of all registered categories</returns>
    Public Shared Function GetRegisteredCommProtocolId(t As Type) As RTCommProtocolId
        Trace.WriteLine("GetRegisteredCommProtocolId begin")
        Trace.Indent()
        Dim vCommProtocolId As RTCommProtocolId = RTCommProtocolId.None
        Try
            If Not t Is Nothing Then
                If t.IsSubclassOf(GetType(CRTDtmInterface)) Then
                    Dim key As RegistryKey = Nothing
                    Try
                        key = GetMyRegistryKey(t, False)
                        vCommProtocolId = ParseCategoryOfFdtDtm(key)
                    Finally
                        If Not key Is Nothing Then key.Close()
                    End Try
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine("Error catched: " & ex.Message)
        End Try
        Trace.Unindent()
        Trace.WriteLine("GetRegisteredCommProtocolId end, result=" & vCommProtocolId.ToString)
        Return vCommProtocolId
    End Function

    ' BuildMyRegGuid gets the GUID in printable form (Like "{A5F5FACA-489F-11d4-86DE-00E0987270B9}") and returns the CLSID path as a String for Registry Access
    Private Shared Function BuildMyRegGuid(t As Type) As String
        Return "CLSID\" + t.GUID.ToString("B")
    End Function

    ''' <summary>
    ''' Get Guid key for my DTM command
    ''' </summary>
    Private Shared Function GetMyRegistryKey(t As Type, aWritable As Boolean) As RegistryKey
        Return Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(BuildMyRegGuid(t), aWritable)
    End Function

    ' Create the Reg Key and the subkey for the appropriate GUID from the values in the Descriptor
    Private Shared Sub CreateCategoryKey(aDtmKey As RegistryKey, aCatId As String, aCatDescription As [String])
        aCatId = "{" + aCatId + "}"
        aDtmKey.CreateSubKey("Implemented Categories\" + aCatId).Close()
        Dim key As RegistryKey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey("Component Categories\" + aCatId)
        key.SetValue("", aCatDescription)
        key.Close()
    End Sub

    Private Shared Function IsCategoryRegistered(aDtmKey As RegistryKey, aCatId As String) As Boolean
        Dim key As RegistryKey = Nothing
        IsCategoryRegistered = False
        aCatId = "{" + aCatId + "}"

        Try
            key = aDtmKey.OpenSubKey("Implemented Categories\" + aCatId)
        Finally
            If Not key Is Nothing Then
                key.Close()
                IsCategoryRegistered = True
            End If
        End Try
    End Function

    ' Descriptor Categories is set in the Descriptor and will be converted to the two or one Category GUIDs
    Private Shared Sub CreateCategoryForFdtDtm(aDtmKey As RegistryKey, aDtmProtId As RTCommProtocolId)
        ' Run through the categoryTable, to find whether the protocol ID is set in the Descriptor. If so,
        ' get the appropriate GUID from the table. Create the GUID for category
        Dim i As Integer
        For i = 0 To m_CategoryTable.Length - 1
            If (aDtmProtId And m_CategoryTable(i).EnumId) <> 0 Then
                CreateCategoryKey(aDtmKey, m_CategoryTable(i).GUID, m_CategoryTable(i).Name)
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Inform FDT catalog that something has changed
    ''' </summary>
    Private Shared Sub WriteFDTCatalogUpdate(t As Type, aAction As String)

        Dim vAction As String = System.Environment.GetEnvironmentVariable(DTMMASTER_CURRENT_SETUP_ACTION)

        If vAction Is Nothing Then

            Exit Sub

        End If

        ' FDT 1.2 Update
        vAction = vAction.Trim

        If vAction.Length = 0 Then

            vAction = aAction

        End If

        ' Need update if VendorKey is in place or if this is the DTMMaster itself...
        ' (FDT Verification requires it even if the Update event is triggered on an "uninstall" or cancel while installation has
        ' not even begun)

        Dim vAppDTMMasterKey As RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\FDT\DTMCatalogUpdates")

        Try

            vAppDTMMasterKey.SetValue("ModificationComment", Date.Now.ToString("s") & " " & vAction & " " & t.Assembly.FullName)

            vAppDTMMasterKey.SetValue("ModificationFlag", System.Guid.NewGuid.ToString("B"))

        Finally

            If Not vAppDTMMasterKey Is Nothing Then vAppDTMMasterKey.Close()

        End Try

    End Sub

    ' Read the Categories registered for the passed COM DTM key
    Private Shared Function ParseCategoryOfFdtDtm(aDtmKey As RegistryKey) As RTCommProtocolId
        ParseCategoryOfFdtDtm = RTCommProtocolId.None
        Dim i As Integer
        For i = 0 To m_CategoryTable.Length - 1
            If IsCategoryRegistered(aDtmKey, m_CategoryTable(i).GUID) Then
                ParseCategoryOfFdtDtm = ParseCategoryOfFdtDtm Or m_CategoryTable(i).EnumId
            End If
        Next i
    End Function

    Private Shared Sub RegisterFdtGUI(t As System.Type)
        Trace.WriteLine("Register FDT control: " & t.FullName)

        Dim key As RegistryKey = Nothing
        Dim secondKey As RegistryKey = Nothing
        Try
            key = GetMyRegistryKey(t, True)
            key.CreateSubKey("Implemented Categories\{40FC6ED4-2438-11CF-A3DB-080036F12502}").Close()
            key.CreateSubKey("Control").Close()
            secondKey = key.CreateSubKey("TypeLib")
            secondKey.SetValue("", Marshal.GetTypeLibGuidForAssembly(t.Assembly).ToString("B"))
            secondKey.Close()
            secondKey = key.CreateSubKey("Version")
            Dim vVersion As System.Version = t.Assembly.GetName().Version
            Dim vVersionStr As String = String.Format("{0}.{1}", vVersion.Major, vVersion.Minor)
            If vVersionStr = "0.0" Then vVersionStr = "1.0"
            secondKey.SetValue("", vVersionStr)
            secondKey.Close()
            secondKey = key.CreateSubKey("MiscStatus")
            secondKey.SetValue("", "131457")
        Finally
            If Not secondKey Is Nothing Then secondKey.Close()
            If Not key Is Nothing Then key.Close()
        End Try
    End Sub

    Private Shared Sub RegisterFdtCom(t As System.Type, aDtmProtId As RTCommProtocolId)
        Trace.WriteLine("Register DTM class: " & t.FullName)

        Dim key As RegistryKey = Nothing
        Dim secondKey As RegistryKey = Nothing
        Try
            key = GetMyRegistryKey(t, True)
            Call CreateCategoryForFdtDtm(key, aDtmProtId)
            secondKey = key.CreateSubKey("TypeLib")
            secondKey.SetValue("", Marshal.GetTypeLibGuidForAssembly(t.Assembly).ToString("B"))
        Finally
            If Not secondKey Is Nothing Then secondKey.Close()
            If Not key Is Nothing Then key.Close()
        End Try
    End Sub
End Class
