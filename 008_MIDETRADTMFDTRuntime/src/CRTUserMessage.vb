' Holds the settings of a message box, turns them into an XML request through the context's XML
' helpers, and reads the user's answer back from a reply document. CreateXML maps the Windows
' Forms icon, button-set and default-button values onto protocol strings, fills title, help
' attributes and text lines into a template, and can append a DtmVariable element. ReadXML parses
' the reply into ResultMessage and ResultStatus and, when DTMVariable is set and the reply carries
' an element with the same name, lets the variable read its value back. Both methods log an
' ApplicationException through the context and return an empty string or False instead of throwing
' it.
Option Strict On
Option Explicit On
Imports System.Windows.Forms

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTUserMessage
    ''' <summary>
    ''' Written into the "title" tag of the request.
    ''' </summary>
    Public Title As String = String.Empty
    Public MessageButtons As System.Windows.Forms.MessageBoxButtons = _
       System.Windows.Forms.MessageBoxButtons.OK
    Public MessageType As System.Windows.Forms.MessageBoxIcon = _
        System.Windows.Forms.MessageBoxIcon.Exclamation
    Public MessageDefault As System.Windows.Forms.DialogResult = _
        System.Windows.Forms.DialogResult.OK
    ''' <summary>
    ''' HelpFile and HelpContext go to ProcessXMLFormTagAttribute for the "helpFile" and
    ''' "helpContext" attributes.
    ''' </summary>
    Public HelpFile As String = Nothing
    Public HelpContext As String = Nothing
    ''' <summary>
    ''' A single string is split into lines by CreateXML; any other value is handed to the helper
    ''' unchanged.
    ''' </summary>
    Public TextLines As Object = Nothing
    'As String or string array
    Public ResultMessage As System.Windows.Forms.DialogResult = _
        System.Windows.Forms.DialogResult.None
    ''' <summary>
    ''' Stays drsNotSupported until ReadXML parses a reply.
    ''' </summary>
    Public ResultStatus As RTDialogResultStatus = _
        CType(RTDialogResultStatus.drsNotSupported, CRTUserMessage.RTDialogResultStatus)
    ''' <summary>
    ''' When set, CreateXML adds an fdt:DtmVariable element named by its FullName, and ReadXML reads
    ''' that element back.
    ''' </summary>
    Public DTMVariable As IRTParameter = Nothing
    '
    Public Function CreateXML(ByVal RTContext As CRTContext) As String
        ' Builds the request string from the "UserMessage" template; returns an empty string if an
        ' ApplicationException is caught.
        Dim sXML As String
        Dim sMessageType As String
        CreateXML = String.Empty
        Try
            With RTContext.XmlHelpers
                sXML = .GetInstanceXMLForm("UserMessage", True)
                sMessageType = String.Empty
                ' MessageBoxIcon.Error and Hand share the value of Stop and so map to
                ' "messageStop", and Asterisk shares Information's value; Warning, None and any
                ' other value fall through to "messageExclamation".
                Select Case MessageType
                    Case MessageBoxIcon.Stop
                        sMessageType = "messageStop"
                    Case MessageBoxIcon.Information
                        sMessageType = "messageInformation"
                    Case MessageBoxIcon.Question
                        sMessageType = "messageQuestion"
                    Case Else
                        sMessageType = "messageExclamation"
                End Select
                .ReplaceXMLFormTag(sXML, "messageType", sMessageType, True)
                '
                Select Case MessageButtons
                    Case MessageBoxButtons.AbortRetryIgnore
                        sMessageType = "buttonsAbortRetryIgnore"
                    Case MessageBoxButtons.OKCancel
                        sMessageType = "buttonsOkCancel"
                    Case MessageBoxButtons.RetryCancel
                        sMessageType = "buttonsRetryCancel"
                    Case MessageBoxButtons.YesNo
                        sMessageType = "buttonsYesNo"
                    Case MessageBoxButtons.YesNoCancel
                        sMessageType = "buttonsYesNoCancel"
                    ' The Else branch covers OK and any unlisted value, so both produce
                    ' "buttonsOk".
                    Case Else
                        sMessageType = "buttonsOk"
                End Select
                .ReplaceXMLFormTag(sXML, "messageButtons", sMessageType, True)
                '
                Select Case MessageDefault
                    Case DialogResult.Abort
                        sMessageType = "buttonAbort"
                    Case DialogResult.Retry
                        sMessageType = "buttonRetry"
                    Case DialogResult.Ignore
                        sMessageType = "buttonIgnore"
                    Case DialogResult.OK
                        sMessageType = "buttonOk"
                    Case DialogResult.Yes
                        sMessageType = "buttonYes"
                    Case DialogResult.No
                        sMessageType = "buttonNo"
                    ' Cancel, None and any other unlisted result all map here; the default value
                    ' DialogResult.OK gives "buttonOk", but DialogResult.None gives
                    ' "buttonCancel".
                    Case Else
                        sMessageType = "buttonCancel"
                End Select
                .ReplaceXMLFormTag(sXML, "messageDefault", sMessageType, True)
                .ReplaceXMLFormTag(sXML, "title", Title, True)
                .ProcessXMLFormTagAttribute(sXML, "helpFile", HelpFile)
                .ProcessXMLFormTagAttribute(sXML, "helpContext", HelpContext)
                ' Carriage returns are removed and the text is split on line feeds, so "A" CR LF
                ' "B" becomes {"A","B"}; a trailing line feed adds a final empty element.
                If TypeOf TextLines Is String Then
                    Dim textLinesArr() As String
                    textLinesArr = Split(CType(TextLines, String).Replace(ControlChars.Cr, ""), ControlChars.Lf)
                    .ProcessXMLFormTagElementList(sXML, "TextLine", textLinesArr)
                Else
                    ' Arrays, Nothing and other types are passed straight to the helper.
                    .ProcessXMLFormTagElementList(sXML, "TextLine", TextLines)
                End If
                If DTMVariable IsNot Nothing Then
                    Dim xmlDom As System.Xml.XmlDocument
                    ' The string is parsed into a DOM only when a variable has to be added,
                    ' because the element is built through DOM calls; otherwise the string is
                    ' returned as built.
                    xmlDom = .CreateDocFromXML(sXML)
                    Dim dtmVariableNode As System.Xml.XmlElement
                    dtmVariableNode = .AddElement("fdt:DtmVariable", _
                                    .SelectSingleNode(xmlDom.DocumentElement, "FDTUserMessage", True, Nothing), _
                                    xmlDom.DocumentElement.GetNamespaceOfPrefix("fdt"))
                    .AddAttribute("name", DTMVariable.FullName, dtmVariableNode, Nothing)
                    If DTMVariable.WriteToDtmVariable(dtmVariableNode) Then
                        sXML = xmlDom.OuterXml
                    Else
                        ' A variable that cannot write itself stops the build by throwing, so no
                        ' request without the variable is returned.
                        Throw New CRTXmlHelpers.CRTXmlException("Cannot write DtmVariable '" & DTMVariable.FullName & "' to XML document")
                    End If
                End If
                CreateXML = sXML
            End With
        Catch reThrow As System.ApplicationException
            CreateXML = String.Empty
            ' Only ApplicationException is caught and logged here; exceptions of other types
            ' propagate to the caller.
            RTContext.LogErrorMessage(Me.GetType.FullName & ": " & _
                RTContext.GetRuntimeDictionaryMessage("xml_create_error") & _
                Environment.NewLine & Environment.NewLine & _
                reThrow.Message)
        End Try
    End Function

    ''' <summary>
    ''' Parses a reply and returns True when result message and status were read and, if a variable
    ''' is set, the variable read its value successfully.
    ''' </summary>
    Public Function ReadXML(ByVal xmlString As String, ByVal RTContext As CRTContext) As Boolean
        Dim sAttribute As String
        Dim itemNode As System.Xml.XmlNode
        Dim xmlDom As System.Xml.XmlDocument
        ReadXML = False
        'Default type
        Try
            With RTContext.XmlHelpers
                xmlDom = .CreateDocFromXML(xmlString)
                itemNode = .SelectSingleNode(xmlDom.DocumentElement, "FDTUserMessage", True, Nothing)
                ' A missing attribute becomes an empty string, which falls to the Else branch and
                ' gives DialogResult.None.
                sAttribute = CRTConvStr.NothingToEmptyString(.ReadAttribute("resultMessage", itemNode, Nothing, False))
                If sAttribute = "nobutton" Then
                    ResultMessage = System.Windows.Forms.DialogResult.None
                ElseIf sAttribute = "buttonAbort" Then
                    ResultMessage = System.Windows.Forms.DialogResult.Abort
                ElseIf sAttribute = "buttonRetry" Then
                    ResultMessage = System.Windows.Forms.DialogResult.Retry
                ElseIf sAttribute = "buttonIgnore" Then
                    ResultMessage = System.Windows.Forms.DialogResult.Ignore
                ElseIf sAttribute = "buttonOk" Then
                    ResultMessage = System.Windows.Forms.DialogResult.OK
                ElseIf sAttribute = "buttonCancel" Then
                    ResultMessage = System.Windows.Forms.DialogResult.Cancel
                    'On the protocol no cancel button exist.
                ElseIf sAttribute = "buttonYes" Then
                    ResultMessage = System.Windows.Forms.DialogResult.Yes
                ElseIf sAttribute = "buttonNo" Then
                    ResultMessage = System.Windows.Forms.DialogResult.No
                Else : ResultMessage = System.Windows.Forms.DialogResult.None
                End If
                ' A missing, empty or unknown status, like "ok", is taken as drsOk.
                sAttribute = CRTConvStr.NothingToEmptyString(.ReadAttribute("resultStatus", itemNode, Nothing, False))
                If sAttribute = "notSupported" Then
                    ResultStatus = RTDialogResultStatus.drsNotSupported
                ElseIf sAttribute = "denied" Then
                    ResultStatus = RTDialogResultStatus.drsDenied
                ElseIf sAttribute = "systemResponse" Then
                    ResultStatus = RTDialogResultStatus.drsSystemResponse
                ElseIf sAttribute = "ok" Then
                    ResultStatus = RTDialogResultStatus.drsOk
                Else : ResultStatus = RTDialogResultStatus.drsOk
                End If
                '
                ReadXML = True
                ' ReadXML is already True here; only a DtmVariable element whose name equals
                ' DTMVariable.FullName can change the result, and a missing or differently named
                ' element leaves it True.
                If DTMVariable IsNot Nothing Then
                    itemNode = .SelectSingleNode(xmlDom.DocumentElement, "FDTUserMessage/fdt:DtmVariable", False, Nothing)
                    If Not itemNode Is Nothing Then
                        If .ReadAttribute("name", itemNode, Nothing, True) = DTMVariable.FullName Then
                            ReadXML = DTMVariable.ReadFromDtmVariable(CType(itemNode, System.Xml.XmlElement))
                        End If
                    End If
                End If
            End With
        Catch reThrow As System.ApplicationException
            ' Any caught ApplicationException makes the read count as failed, even if fields were
            ' already updated.
            ReadXML = False
            RTContext.LogErrorMessage(Me.GetType.FullName & ": " & _
                RTContext.GetRuntimeDictionaryMessage("xml_read_error") & _
                Environment.NewLine & Environment.NewLine & _
                reThrow.Message)
        End Try
    End Function

    ''' <summary>
    ''' Status values parsed from the reply's "resultStatus" attribute.
    ''' </summary>
    Public Enum RTDialogResultStatus As Int32
        drsNotSupported = &H0
        drsDenied = &H1
        drsSystemResponse = &H2
        drsOk = &H3
    End Enum
End Class
