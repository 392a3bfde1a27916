''' <summary>
''' Holds one function-call request (an application id, a function id and an operation phase) and
''' converts it to and from XML through the context's XML helpers. The two shared methods map
''' between the application-id enum and its "fdt…" string names. CreateXML uses the encoder to fill
''' a "FunctionCall" form template, and ReadXML uses the decoder when parsing an XML string back
''' into the fields. Both XML methods catch ApplicationException and log a dictionary message
''' through the context. They then return an empty string or False instead of throwing.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTFunctionCall
    ''' <summary>
    ''' Enumeration alike of the FDT ApplicationId Enumeration
    ''' </summary>
    Public Enum RTFdtApplicationId As Integer
        ''' <summary>
        ''' Every member except faiNone and faiAll is a single bit, so ids can be combined with Or,
        ''' for example faiDiagnosis Or faiForce = &amp;H30.
        ''' </summary>
        faiNone = &H0
        faiAdjustSetValue = &H1
        faiAssetManagement = &H2
        faiAuditTrail = &H4
        faiConfiguration = &H8
        faiDiagnosis = &H10
        faiForce = &H20
        faiManagement = &H40
        faiObserve = &H80
        faiOfflineCompare = &H100
        faiOfflineParameterize = &H200
        faiOnlineCompare = &H400
        faiOnlineParameterize = &H800
        ''' <summary>
        ''' faiAll sets all low 16 bits, but it has no string name in either converter, so it
        ''' encodes as Nothing and can never be decoded.
        ''' </summary>
        faiAll = &HFFFF
    End Enum
    ''' <summary>
    ''' Starts as faiNone, which encodes as Nothing, so CreateXML leaves out the ApplicationId
    ''' element unless this field is set.
    ''' </summary>
    Public ApplicationID As RTFdtApplicationId = RTFdtApplicationId.faiNone
    Public FunctionId As Integer
    Public OperationPhase As CRTOperationPhase.RTDtmOperationPhase

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Copies all three fields from the argument, which must not be Nothing because its fields are
    ''' read directly.
    ''' </summary>
    Public Sub New(ByVal aFuncCall As CRTFunctionCall)
        ApplicationID = aFuncCall.ApplicationID
        FunctionId = aFuncCall.FunctionId
        OperationPhase = aFuncCall.OperationPhase
    End Sub
    ''' <summary>
    ''' Decodes with an exact Select Case match, for example "fdtDiagnosis" gives faiDiagnosis
    ''' (&amp;H10); any unlisted string, including "fdtAll", gives faiNone.
    ''' </summary>
    Public Overloads Shared Function DecodeApplicationID(ByVal aAppId As String) As RTFdtApplicationId
        If aAppId IsNot Nothing Then
            Select Case aAppId
                Case "fdtAdjustSetValue"
                    Return RTFdtApplicationId.faiAdjustSetValue
                Case "fdtAssetManagement"
                    Return RTFdtApplicationId.faiAssetManagement
                Case "fdtAuditTrail"
                    Return RTFdtApplicationId.faiAuditTrail
                Case "fdtConfiguration"
                    Return RTFdtApplicationId.faiConfiguration
                Case "fdtDiagnosis"
                    Return RTFdtApplicationId.faiDiagnosis
                Case "fdtForce"
                    Return RTFdtApplicationId.faiForce
                Case "fdtManagement"
                    Return RTFdtApplicationId.faiManagement
                Case "fdtObserve"
                    Return RTFdtApplicationId.faiObserve
                Case "fdtOfflineCompare"
                    Return RTFdtApplicationId.faiOfflineCompare
                Case "fdtOfflineParameterize"
                    Return RTFdtApplicationId.faiOfflineParameterize
                Case "fdtOnlineCompare"
                    Return RTFdtApplicationId.faiOnlineCompare
                Case "fdtOnlineParameterize"
                    Return RTFdtApplicationId.faiOnlineParameterize
                Case Else
                    Return RTFdtApplicationId.faiNone
            End Select
        End If
        ' Reached only when aAppId is Nothing.
        Return RTFdtApplicationId.faiNone
    End Function
    ''' <summary>
    ''' Inverse of DecodeApplicationID for the twelve single-bit members; faiNone, faiAll and any
    ''' combination such as &amp;H30 fall to Case Else and return Nothing.
    ''' </summary>
    Public Overloads Shared Function EncodeApplicationID(ByVal aAppId As RTFdtApplicationId) As String
        Select Case aAppId
            Case RTFdtApplicationId.faiAdjustSetValue
                Return "fdtAdjustSetValue"
            Case RTFdtApplicationId.faiAssetManagement
                Return "fdtAssetManagement"
            Case RTFdtApplicationId.faiAuditTrail
                Return "fdtAuditTrail"
            Case RTFdtApplicationId.faiConfiguration
                Return "fdtConfiguration"
            Case RTFdtApplicationId.faiDiagnosis
                Return "fdtDiagnosis"
            Case RTFdtApplicationId.faiForce
                Return "fdtForce"
            Case RTFdtApplicationId.faiManagement
                Return "fdtManagement"
            Case RTFdtApplicationId.faiObserve
                Return "fdtObserve"
            Case RTFdtApplicationId.faiOfflineCompare
                Return "fdtOfflineCompare"
            Case RTFdtApplicationId.faiOfflineParameterize
                Return "fdtOfflineParameterize"
            Case RTFdtApplicationId.faiOnlineCompare
                Return "fdtOnlineCompare"
            Case RTFdtApplicationId.faiOnlineParameterize
                Return "fdtOnlineParameterize"
            Case Else
                Return Nothing
        End Select
    End Function
    Public Function CreateXML(ByVal RTContext As CRTContext) As String
        Dim XMLString As String = String.Empty
        Try
            With RTContext.XmlHelpers
                Dim XmlForm As String = .GetInstanceXMLForm("FunctionCall", True)
                .ReplaceXMLFormTag(XmlForm, "func:functionId", FunctionId, True)
                ' Add the operation phase
                .ProcessXMLFormTagAttribute(XmlForm, "ops:operationPhase", CRTOperationPhase.EncodeOperationPhase(OperationPhase))
                ' Add the application ID
                Dim sAppId As String = EncodeApplicationID(ApplicationID)
                Dim iLevel As Integer
                ' When the id has no string name, the ApplicationId element is extracted from the
                ' form, so the output carries no application id.
                If sAppId IsNot Nothing Then
                    .ReplaceXMLFormTag(XmlForm, "appId:ApplicationId", sAppId, True)
                Else
                    .ExtractXMLFormTaggedElement(XmlForm, "appId:ApplicationId", iLevel)
                End If

                ' The result is assigned only after every replacement has succeeded, so a failure
                ' part way through returns an empty string rather than a half-filled form.
                XMLString = XmlForm
            End With
        Catch XmlExcept As ApplicationException
            ' Only ApplicationException is handled here; any other exception type propagates to
            ' the caller.
            XMLString = String.Empty
            With RTContext
                .LogErrorMessage(Me.GetType().FullName & ": " & RTContext.GetRuntimeDictionaryMessage("xml_create_error") & _
                                 Environment.NewLine & Environment.NewLine & _
                                 XmlExcept.Message)
            End With
        End Try
        Return XMLString
    End Function
    ''' <summary>
    ''' Reads all available information from the xmlNode and tries to extract the appropriate string.
    ''' So far only general instance data are supported, not specific attributes.
    ''' Additionally the corresponding xmlNode position is stored within xmlNode
    ''' </summary>
    ''' <param name="xmlString">This parameter has to contain a well-formed xml string</param>
    ''' <returns>returns true on parsing success, false otherwise</returns>
    Public Function ReadXML(ByVal xmlString As String, ByVal RTContext As CRTContext) As Boolean
        Dim bOK As Boolean = False
        Try
            With RTContext.XmlHelpers
                Dim xmlDoc As Xml.XmlDocument = .CreateDocFromXML(xmlString)
                ' The FDTFunctionCall node is looked up below the document element, and the
                ' attributes are read from it.
                Dim xmlNode As Xml.XmlNode = .SelectSingleNode(xmlDoc.DocumentElement, "FDTFunctionCall", True, Nothing)
                FunctionId = .ReadAttribute("func:functionId", xmlNode, Nothing, False)
                Dim ops As New CRTOperationPhase()
                ' If the phase cannot be read from the node, dopNotSupported is stored instead of
                ' keeping the previous phase.
                If ops.ReadFromNode(xmlNode, RTContext, False) Then
                    OperationPhase = ops.OperationPhase
                Else
                    OperationPhase = CRTOperationPhase.RTDtmOperationPhase.dopNotSupported
                End If
                ' The applicationId attribute comes from the appId:ApplicationId child node, and a
                ' value the decoder does not know yields faiNone.
                Dim appId As String = .ReadAttribute("applicationId", .SelectSingleNode(xmlNode, "appId:ApplicationId", False, Nothing), Nothing, False)
                ApplicationID = DecodeApplicationID(appId)
                ' Fields are assigned one after another, so if a later read throws, the fields set
                ' before the failure keep their new values while False is returned.
                bOK = True
            End With
        Catch XmlExcept As ApplicationException
            bOK = False
            With RTContext
                .LogErrorMessage(Me.GetType().FullName & ": " & RTContext.GetRuntimeDictionaryMessage("xml_read_error") & _
                                 Environment.NewLine & Environment.NewLine & _
                                 XmlExcept.Message)
            End With
        End Try
        Return bOK
    End Function

End Class
