' Holds the shared services of one DTM runtime instance and adds a few helpers: invoke-id
' creation, GUID string comparison, dictionary text lookup and user message display. Most services
' are created by field initializers and handed out through properties. Several receive this
' context in their constructors, so they can reach each other through it. Dictionary lookups try
' the replaceable Translator first and then the built-in default translator. Message display goes
' to the container's UserDialog first, then to a local MessageBox, and otherwise to the error log.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Tracing = MIDETRA.DTM.Global.Tracing


''' <summary>
''' Kept out of COM, so only .NET code inside the runtime reaches the context and the objects it
''' owns.
''' </summary>
<ComVisible(False)> _
Public Class CRTContext

    Public Shared Function CreateInvokeId() As String
        ' obtain a new invoke Identifier (invokeId) for Asynchronous Server (Master-DTM) communication calls. (e.g. Connect, Disconnect, Upload, Download,...)
        ' The invoke ID must be set in all ...RequestInfoMsg()-Objects

        Dim invokeId As String
        ' At the moment we use simple GUIDs, because FDT 1.2 does not define the format / requirements
        ' (uniqueness) of this invokeId any closer, we use the most simple / usually used way to
        ' to get a unique invokeId.
        invokeId = System.Guid.NewGuid.ToString
        ' The GUID's default ToString gives 32 hex digits in hyphenated groups, and each call
        ' yields a new value; GuidStringsMatch compares such ids.
        CreateInvokeId = invokeId
    End Function

    Public Shared Function GuidStringsMatch(ByVal aGuid1 As String, ByVal aGuid2 As String) As Boolean
        ' Compares text, not parsed GUIDs, ignoring case, so "AB-c" matches "ab-C" but a braced
        ' and an unbraced form of one GUID do not. The result is False if either is Nothing or if
        ' aGuid1 is empty, so two empty strings never match; an empty aGuid2 against a non-empty
        ' aGuid1 fails the Compare.
        GuidStringsMatch = (Not (aGuid1 Is Nothing) _
                            AndAlso (Not (aGuid2 Is Nothing)) _
                            AndAlso (Not aGuid1.Length <= 0) _
                            AndAlso (String.Compare(aGuid1, aGuid2, True) = 0))
    End Function

    Public Overridable Function GetRuntimeDictionaryMessage(ByVal aKey As String) As String

        Dim entryText As String

        entryText = String.Empty
        ' entryText serves as the output of the lookup; when the current translator lacks
        ' "Runtime"/aKey/"text", BuildDictionaryKey fills it with the key form, which is used to
        ' log the miss.
        If Not m_Translator.GetTextEntry("Runtime", aKey, "text", entryText) Then
            m_Translator.BuildDictionaryKey("Runtime", aKey, "text", entryText)
            ' falls der User-Translator den Schlüssel nicht gefunden hat, soll es wenigstens keine Doppelten geben.
            Static knownMissingKeys As Hashtable = New Hashtable
            Try
                ' Hashtable.Add throws on a key already present, which jumps to the empty Catch
                ' and skips the log, so each missing key is reported only once.
                knownMissingKeys.Add(entryText, entryText)
                Dim key_missing As String = "x_not_found_in_dict"
                ' The "not found" template is itself looked up in the current translator, then in
                ' the default one, and gets the built key at {0}.
                If (Not m_Translator.GetTextEntry("Runtime", "x_not_found_in_dict", "text", key_missing)) Then
                    m_DefTranslator.GetTextEntry("Runtime", "x_not_found_in_dict", "text", key_missing)
                End If
                LogErrorMessage(String.Format(key_missing, entryText))
            Catch ex As Exception
                ' Text existiert bereits, nix machen
            End Try
            ' Whether or not the miss was logged, the default translator gets the final word on
            ' entryText, so the default wording is returned when the current translator lacks the
            ' key.
            m_DefTranslator.GetTextEntry("Runtime", aKey, "text", entryText)
        End If
        GetRuntimeDictionaryMessage = entryText
    End Function

    Public Overridable Function DisplayMessage(ByVal aMsgText As String, _
                                        Optional ByVal aTitle As String = Nothing, _
                                        Optional ByVal aButtons As MessageBoxButtons = MessageBoxButtons.OK, _
                                        Optional ByVal aIcon As MessageBoxIcon = MessageBoxIcon.Warning, _
                                        Optional ByVal aDefButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, _
                                        Optional ByVal aHelpFile As String = Nothing, _
                                        Optional ByVal aHelpContext As String = Nothing) As DialogResult
        DisplayMessage = DialogResult.None
        ' first set up the user dialog then call the device's 
        ' query OnUserDialog() ordering called dialog box. 
        Dim rtMsg As CRTUserMessage = New CRTUserMessage()
        ' caption
        If (Not aTitle Is Nothing) Then
            rtMsg.Title = aTitle
        Else
            ' A caller title wins; otherwise the device name is used, and an empty title is used
            ' when neither exists.
            If (Not DtmDeviceInfo.DeviceName Is Nothing) Then
                rtMsg.Title = DtmDeviceInfo.DeviceName
            Else
                rtMsg.Title = String.Empty
            End If
        End If
        ' buttons
        rtMsg.MessageButtons = aButtons
        ' type / icon
        rtMsg.MessageType = aIcon
        ' set default
        Dim defaultDialogResult As DialogResult = DialogResult.None
        ' Works out the button that the result falls back to when no dialog gives an answer.
        ' Example: YesNoCancel with Button3 gives Cancel. A default button that does not exist,
        ' such as Button3 with OKCancel, falls to the first button (OK). OK ignores aDefButton.
        Select Case (rtMsg.MessageButtons)
            Case MessageBoxButtons.AbortRetryIgnore
                Select Case (aDefButton)
                    Case MessageBoxDefaultButton.Button2
                        defaultDialogResult = DialogResult.Retry
                    Case MessageBoxDefaultButton.Button3
                        defaultDialogResult = DialogResult.Ignore
                    Case Else ' vbDefaultButton1 
                        defaultDialogResult = DialogResult.Abort
                End Select
            Case MessageBoxButtons.OKCancel
                Select Case (aDefButton)
                    Case MessageBoxDefaultButton.Button2
                        defaultDialogResult = DialogResult.Cancel
                    Case Else ' vbDefaultButton1 
                        defaultDialogResult = DialogResult.OK
                End Select
            Case MessageBoxButtons.RetryCancel
                Select Case (aDefButton)
                    Case MessageBoxDefaultButton.Button2
                        defaultDialogResult = DialogResult.Cancel
                    Case Else ' vbDefaultButton1 
                        defaultDialogResult = DialogResult.Retry
                End Select
            Case MessageBoxButtons.YesNo
                Select Case (aDefButton)
                    Case MessageBoxDefaultButton.Button2
                        defaultDialogResult = DialogResult.No
                    Case Else ' vbDefaultButton1 
                        defaultDialogResult = DialogResult.Yes
                End Select
            Case MessageBoxButtons.YesNoCancel
                Select Case (aDefButton)
                    Case MessageBoxDefaultButton.Button2
                        defaultDialogResult = DialogResult.No
                    Case MessageBoxDefaultButton.Button3
                        defaultDialogResult = DialogResult.Cancel
                    Case Else ' vbDefaultButton1 
                        defaultDialogResult = DialogResult.Yes
                End Select
            Case MessageBoxButtons.OK
                defaultDialogResult = DialogResult.OK
            Case Else
                defaultDialogResult = DialogResult.None
        End Select
        rtMsg.MessageDefault = defaultDialogResult
        ' now the help file
        rtMsg.HelpFile = aHelpFile
        ' and the help context ID
        rtMsg.HelpContext = aHelpContext
        ' text string ( prompt part of the user dialog )
        rtMsg.TextLines = aMsgText
        rtMsg.DTMVariable = Nothing
        ' set default and call the dialog function
        Dim isHandled As Boolean = False
        Dim wasDenied As Boolean = False
        ' The container gets the message as XML tagged with this DTM's SystemTag, and its XML
        ' reply is parsed back into rtMsg.
        Dim resXml As String = m_FDTContainer.UserDialog(SystemTag, rtMsg.CreateXML(Me))
        If (rtMsg.ReadXML(resXml, Me)) Then
            ' Any status other than denied or not supported counts as an answer from the
            ' container, whose ResultMessage becomes the result.
            If ((rtMsg.ResultStatus <> CRTUserMessage.RTDialogResultStatus.drsDenied) And
                (rtMsg.ResultStatus <> CRTUserMessage.RTDialogResultStatus.drsNotSupported)) Then
                DisplayMessage = rtMsg.ResultMessage
                isHandled = True
            End If
            ' wasDenied stays False when the reply cannot be parsed, so a bad reply still allows
            ' the private dialog below.
            wasDenied = (rtMsg.ResultStatus = CRTUserMessage.RTDialogResultStatus.drsDenied)
        End If
        If (Not isHandled) Then
            ' A local MessageBox is shown only if private dialogs are enabled (True by default)
            ' and the container did not deny the dialog; not supported or unparsable replies fall
            ' through here.
            If (PrivateDialogEnabled And Not wasDenied) Then ' Nur dann anzeigen, wenn private dialoge erlaubt sind
                DisplayMessage = MessageBox.Show(aMsgText, rtMsg.Title, aButtons, aIcon, aDefButton)
            Else
                ' When no dialog can be shown, the text is logged through the container instead.
                LogErrorMessage(String.Format(GetRuntimeDictionaryMessage("cannot_display_userdialog_x"), aMsgText))
            End If
        End If
        ' A None result (logged only, or the dialog answered None) becomes the computed default.
        ' Example: OKCancel with Button2 and private dialogs disabled returns Cancel.
        If (DisplayMessage = DialogResult.None) Then
            DisplayMessage = defaultDialogResult
        End If
    End Function

    Public Overridable Sub LogErrorMessage(ByVal msgText As String)
        ' Errors go to whichever container wrapper is current, tagged with this DTM's system tag.
        m_FDTContainer.OnErrorMessage(m_SystemTag, msgText)
    End Sub

    Public ReadOnly Property Communicator() As CRTCommunicator
        Get
            Return m_Communicator
        End Get
    End Property

    ''' <summary>
    ''' Starts at 1033 (see the field); the setter only stores the value, with no other effect in
    ''' this class.
    ''' </summary>
    Public Overridable Property CurrentLanguageId() As Integer
        Get
            Return m_nCurrentLanguageId
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_nCurrentLanguageId Then
                m_nCurrentLanguageId = Value
            End If
        End Set
    End Property

    Public ReadOnly Property DtmDataState() As CRTDtmDataState
        Get
            Return m_DtmDataState
        End Get
    End Property

    Public ReadOnly Property DtmDeviceInfo() As CRTDtmInit
        Get
            Return m_DtmDeviceInfo
        End Get
    End Property

    Public Property FDTContainer() As CRTFdtContainerInterface
        Get
            Return m_FDTContainer
        End Get
        Set(ByVal Value As CRTFdtContainerInterface)
            ' Nothing is rejected before anything changes, so the context never loses its
            ' container wrapper.
            If Value Is Nothing Then
                Throw New ArgumentNullException("Value", "FDTContainer wrapper cannot be null / Nothing")
            End If
            ' The current wrapper copies its state into the new one before the swap; swapping
            ' first would make the new wrapper copy onto itself.
            m_FDTContainer.CopyTo(Value)
            m_FDTContainer = Value
        End Set
    End Property

    Public Property FunctionMan() As CRTFunctionMan
        Get
            Return m_FunctionMan
        End Get
        Set(ByVal Value As CRTFunctionMan)
            m_FunctionMan = Value
        End Set
    End Property

    Public ReadOnly Property OnlineParameters() As CRTOnlineParameters
        Get
            Return m_OnlineParameters
        End Get
    End Property

    Public ReadOnly Property PersistMan() As CRTPersistMan
        Get
            Return m_PersistMan
        End Get
    End Property

    Public ReadOnly Property DtmParameters() As CRTDtmParameters
        Get
            Return m_DtmParameters
        End Get
    End Property

    Public Property PrivateDialogEnabled() As Boolean
        Get
            Return m_bPrivateDialogEnabled
        End Get
        Set(ByVal Value As Boolean)
            m_bPrivateDialogEnabled = Value
        End Set
    End Property

    Public Property SystemTag() As String
        Get
            Return m_SystemTag
        End Get
        Set(ByVal Value As String)
            m_SystemTag = Value
        End Set
    End Property

    Public Property Translator() As IRTTranslator
        Get
            Return m_Translator
        End Get
        Set(ByVal Value As IRTTranslator)
            m_Translator = Value
        End Set
    End Property

    Public Property DataModel() As IRTDataModel
        Get
            Return m_DataModel
        End Get
        Set(ByVal Value As IRTDataModel)
            m_DataModel = Value
        End Set
    End Property

    Public ReadOnly Property UserInformation() As CRTUserInformation
        Get
            Return m_UserInformation
        End Get
    End Property

    Public ReadOnly Property XmlHelpers() As CRTXmlHelpers
        Get
            Return m_XMLHelpers
        End Get
    End Property

    Public Property DtmInterface() As CRTDtmInterface
        Get
            Return m_DtmInterface
        End Get
        Set(ByVal Value As CRTDtmInterface)
            m_DtmInterface = Value
        End Set
    End Property

    Public Property Tracer() As Tracing.CMethodTracer
        Get
            Return m_Tracer
        End Get
        Set(ByVal Value As Tracing.CMethodTracer)
            ' The tracer can never become Nothing; the initial one is built with a Nothing
            ' argument.
            If Value Is Nothing Then
                Throw New ArgumentNullException("Tracer", "Cannot be null/Nothing")
            End If
            m_Tracer = Value
        End Set
    End Property

    Public Property AsyncSaveBehavior() As Boolean
        Get
            ' Reads the async-save bit of m_DTMBehavior: with the value dbhNone (0), setting True
            ' ORs in 1 so the getter returns True, and setting False ANDs with Not 1 to clear only
            ' that bit.
            Return (m_DTMBehavior And RTDtmBehavior.dbhAsyncSaveBehavior) = RTDtmBehavior.dbhAsyncSaveBehavior
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                m_DTMBehavior = m_DTMBehavior Or RTDtmBehavior.dbhAsyncSaveBehavior
            Else
                m_DTMBehavior = m_DTMBehavior And Not RTDtmBehavior.dbhAsyncSaveBehavior
            End If
        End Set
    End Property

    '// various properties in param svc //'    
    Private m_bPrivateDialogEnabled As Boolean = True

    ''' <summary>
    ''' Field initializers have already run, so both objects exist; each is registered with the data
    ''' state under its runtime type's full name.
    ''' </summary>
    Public Sub New()
        m_DtmDataState.RegisterPersistObject(m_DtmDeviceInfo, m_DtmDeviceInfo.GetType().FullName, Nothing, Nothing)
        m_DtmDataState.RegisterPersistObject(m_PersistMan, m_PersistMan.GetType().FullName, Nothing, Nothing)
    End Sub

#Region "Member declarations"

    ''' <summary>
    ''' Fields initialize in declaration order: m_PersistMan needs m_DtmDataState above it and
    ''' m_Translator needs m_DefTranslator, so moving these lines would pass Nothing.
    ''' </summary>
    Private m_Tracer As Tracing.CMethodTracer = New Tracing.CMethodTracer(Nothing)
    ''' <summary>
    ''' The communicator, data state, container wrapper and online parameters receive Me while this
    ''' context is still being built.
    ''' </summary>
    Private m_Communicator As CRTCommunicator = New CRTCommunicator(Me)
    Private m_DtmDataState As CRTDtmDataState = New CRTDtmDataState(Me)
    Private m_DtmDeviceInfo As CRTDtmInit = New CRTDtmInit
    Private m_FDTContainer As CRTFdtContainerInterface = New CRTFdtContainerInterface(Me)
    ''' <summary>
    ''' FunctionMan, DataModel and DtmInterface start as Nothing and stay so until set through their
    ''' properties.
    ''' </summary>
    Private m_FunctionMan As CRTFunctionMan = Nothing
    Private m_nCurrentLanguageId As Integer = 1033
    Private m_OnlineParameters As CRTOnlineParameters = New CRTOnlineParameters(Me)
    Private m_PersistMan As CRTPersistMan = New CRTPersistMan(m_DtmDataState)
    Private m_DtmParameters As CRTDtmParameters = New CRTDtmParameters()
    Private m_SystemTag As String = String.Empty
    ''' <summary>
    ''' The default translator stays the fallback in GetRuntimeDictionaryMessage even after
    ''' Translator is replaced.
    ''' </summary>
    Private m_DefTranslator As CRTDefaultTranslator = New CRTDefaultTranslator()

    ' here is not a lazy init nessecary. Because, it is called by the CRTDtm constructor
    Private m_Translator As IRTTranslator = m_DefTranslator
    Private m_DataModel As IRTDataModel = Nothing
    Private m_UserInformation As CRTUserInformation = New CRTUserInformation()
    Private m_XMLHelpers As CRTXmlHelpers = New CRTXmlHelpers()
    Private m_DtmInterface As CRTDtmInterface = Nothing

#End Region

#Region "Member definitions"

    Private m_DTMBehavior As RTDtmBehavior = RTDtmBehavior.dbhNone

    ''' <summary>
    ''' Values are used as bit flags in m_DTMBehavior, so any new member needs its own power of two.
    ''' </summary>
    Private Enum RTDtmBehavior As Integer
        dbhNone = 0
        dbhAsyncSaveBehavior = 1
    End Enum

#End Region

End Class
