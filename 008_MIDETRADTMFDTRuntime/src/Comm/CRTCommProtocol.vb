' Provides the two abstract bases for a communication protocol and the packets it exchanges.
' CRTCommProtocol holds the per-connection settings: the communication reference, whether the
' device should be validated, a validation callback, and a list of custom validation commands with
' a position counter. Subclasses turn an IRTCommand into request XML and read response XML back
' into it. CRTCommPacket holds one exchange: reference, schema type, byte payload and error
' details. Its subclasses write and read the XML, while the base class parses a communication
' error element into CommErrorInfo and logs it.
Imports System.Xml


Namespace Comm

<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class CRTCommProtocol

    ' give the needed information from the outside
    Protected m_CommunicationReference As String = String.Empty
    Protected m_bValidateDevice As Boolean = False
    Protected m_ConnectionIsValidatedDelegate As DConnectionIsValidated = Nothing
    Protected m_CustomValidationCommands As New ArrayList
    ''' <summary>
    ''' Position within m_CustomValidationCommands. Both ClearComm and ClearCustomCommands put it
    ''' back to 0, so a fresh sequence starts at the first command.
    ''' </summary>
    Protected m_nCurrentCustomCommand As Integer = 0


#Region "Abstract Methods"
    Public MustOverride Function CreateRequestXML(ByVal aRTContext As CRTContext, ByVal aCst As CRTCommPacket.RTCommSchemaType, ByVal aCommand As IRTCommand) As String
    Public MustOverride Function ReadResponseXML(ByVal aRTContext As CRTContext, ByVal aCstExpected As CRTCommPacket.RTCommSchemaType, ByVal aXml As String, ByVal aCommand As IRTCommand) As Boolean
    Public MustOverride ReadOnly Property ValidationNotFinished() As Boolean
    Public MustOverride ReadOnly Property CommError() As CRTCommPacket.RTCommErrorCode
    Public MustOverride ReadOnly Property CommErrorInfo() As CRTCommPacket.RTFdtCommErrorInfo
    Public MustOverride ReadOnly Property ProtocolGUID() As String
#End Region

#Region "Virtual Methods"

    ''' <summary>
    ''' Resets the reference and the position but keeps the custom command list, so the same
    ''' commands can run again for the next connection.
    ''' </summary>
    Public Overridable Sub ClearComm()
        m_CommunicationReference = String.Empty
        m_nCurrentCustomCommand = 0
    End Sub


    ''' <summary>
    ''' Empties the list and resets the position together, so the position never stays past the end
    ''' of a list that has just been cleared.
    ''' </summary>
    Public Overridable Sub ClearCustomCommands()
        m_CustomValidationCommands.Clear()
        m_nCurrentCustomCommand = 0
    End Sub
    Public Overridable Sub AddCustomCommand(ByVal aCommand As IRTCommand)
        m_CustomValidationCommands.Add(aCommand)
    End Sub
    ''' <summary>
    ''' Hands out the live ArrayList, not a copy. Adding a command while a caller is enumerating
    ''' makes ArrayList throw InvalidOperationException on the next step.
    ''' </summary>
    Public Overridable Function GetCustomCommands() As System.Collections.IEnumerable
        Return m_CustomValidationCommands
    End Function

#End Region

    Public Property CommunicationReference() As String
        Get
            Return m_CommunicationReference
        End Get
        Set(ByVal Value As String)
            m_CommunicationReference = Value
        End Set
    End Property


    Public Property ValidateDevice() As Boolean
        Get
            Return m_bValidateDevice
        End Get
        Set(ByVal Value As Boolean)
            m_bValidateDevice = Value
        End Set
    End Property

    Public Property ConnectionIsValidatedDelegate() As DConnectionIsValidated
        Get
            Return m_ConnectionIsValidatedDelegate
        End Get
        Set(ByVal value As DConnectionIsValidated)
            m_ConnectionIsValidatedDelegate = value
        End Set
    End Property

    ''' <summary>
    ''' The handler reports acceptance through the ByRef aValid, which writes straight into the
    ''' caller's variable.
    ''' </summary>
    Public Delegate Sub DConnectionIsValidated(ByVal aProtocolObj As CRTCommProtocol, ByRef aValid As Boolean)


  End Class


  <System.Runtime.InteropServices.ComVisible(False)> _
  Public MustInherit Class CRTCommPacket

#Region "Enumerations"

    ''' <summary>
    ''' StateUndefined (-1) lets a value mean "not yet known" as well as true or false.
    ''' </summary>
    Public Enum RTTriState
      StateFalse = 0
      StateTrue = 1
      StateUndefined = -1
    End Enum

    Public Enum RTCommErrorCode
      cecNone = 0
      cecAbort = 1
      cecBusy = 2
      cecInvalidCommunicationReference = 3
      cecNoConnection = 4
      cecNoParallelServices = 5
      cecNoPendingRequest = 6
      cecUnknownError = 7
      cecTimeout = 8
      cecDtmSpecific = 9
      cecNotSupportedFeature = 10
      cecInternal = 15
    End Enum

    Public Enum RTCommSchemaType
      cstNone = 0
      cstConnectRequest = 1
      cstConnectResponse = 2
      cstDisconnectRequest = 3
      cstDisconnectResponse = 4
      cstCommInitRequest = 5
      cstCommInitResponse = 6
      cstReadRequest = 7
      cstReadResponse = 8
      cstWriteRequest = 9
      cstWriteResponse = 10
      cstDataExchangeRequest = 11
      cstDataExchangeResponse = 12
      cstSequenceBegin = 13
      cstSequenceEnd = 14
      cstSequenceStart = 15
      cstCommunicationError = 16
      cstAbort = 17
      cstServiceError = 18
    End Enum

    ''' <summary>
    ''' This is a value type. Fields of CommErrorInfo can be set in place on a packet's field, but a
    ''' property that returns one, such as CRTCommProtocol.CommErrorInfo, hands back a copy, and
    ''' changes to that copy are lost.
    ''' </summary>
    Public Structure RTFdtCommErrorInfo
      Dim CommunicationError As RTCommErrorCode
      Dim Tag As String
      Dim ErrorCode As CRTByteStream
      Dim Descriptor As String

      Public Sub Clear()
        CommunicationError = RTCommErrorCode.cecNone
        Tag = String.Empty
        ErrorCode = Nothing
        Descriptor = String.Empty
      End Sub

      ''' <summary>
      ''' The error bytes are logged as a hex string, or empty when ErrorCode is Nothing. If
      ''' aErrorName is Nothing or "", the enum name is used instead; for example, cecTimeout is
      ''' logged as "cecTimeout". The four values fill the dictionary message "comm_err_at_response"
      ''' in the order name, tag, descriptor, code.
      ''' </summary>
      Public Sub LogErrorMessage(ByVal aRTContext As CRTContext, Optional ByVal aErrorName As String = Nothing)
        Dim sErrorCode As String = ""
        If Not ErrorCode Is Nothing Then sErrorCode = CRTConvStr.ByteArrayToHexStr(ErrorCode.Bytes)
        If aErrorName = "" Then aErrorName = System.Enum.GetName(GetType(RTCommErrorCode), CommunicationError)
        aRTContext.LogErrorMessage(String.Format(aRTContext.GetRuntimeDictionaryMessage("comm_err_at_response"), _
                    aErrorName, Tag, Descriptor, sErrorCode))
      End Sub


    End Structure
#End Region

#Region "Class Fields"

    Public CommunicationReference As String
    Public SchemaCommType As RTCommSchemaType
    Public CommData As CRTByteStream
    Public CommErrorInfo As RTFdtCommErrorInfo

#End Region

#Region "Constructor and Destructor"

    ''' <summary>
    ''' Protected, so only subclasses construct packets. Every field starts from the same cleared
    ''' state.
    ''' </summary>
    Protected Sub New()
      ClearMyClassFields()
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Private and not overridable, so the constructor does not dispatch to a subclass's Clear
    ''' before that subclass has been constructed.
    ''' </summary>
    Private Sub ClearMyClassFields()
      CommunicationReference = String.Empty
      SchemaCommType = RTCommSchemaType.cstNone
      CommData = Nothing
      CommErrorInfo.Clear()
    End Sub

    Public Overridable Sub Clear()
      ClearMyClassFields()
    End Sub
#End Region

#Region "Abstract Methods"

    Public MustOverride Function CreateXML(ByVal aRTContext As CRTContext, ByVal aSchemaType As RTCommSchemaType) As String
    Public MustOverride Function ReadXML(ByVal aXmlString As String, ByVal aRTContext As CRTContext) As Boolean

#End Region

#Region "Protected Methods"

    ''' <summary>
    ''' With no element, it returns False and leaves CommErrorInfo untouched. Otherwise it fills
    ''' every field, logs the error and returns True. An unrecognised or missing communicationError
    ''' attribute maps to cecUnknownError. For example, "busy" gives cecBusy and "foo" gives
    ''' cecUnknownError.
    ''' </summary>
    Protected Overridable Function ReadFdtCommunicationErrorElement(ByVal aRTContext As CRTContext, ByVal aCommErrorElement As XmlNode) As Boolean
      Dim xmlHelper As CRTXmlHelpers
      Dim sCommError As String

      If Not aCommErrorElement Is Nothing Then
        xmlHelper = aRTContext.XmlHelpers
        sCommError = xmlHelper.ReadAttribute("communicationError", aCommErrorElement, Nothing, False)
        Select Case sCommError
          Case "abort"
            CommErrorInfo.CommunicationError = RTCommErrorCode.cecAbort
          Case "busy"
            CommErrorInfo.CommunicationError = RTCommErrorCode.cecBusy
          Case "invalidCommunicationReference"
            CommErrorInfo.CommunicationError = RTCommErrorCode.cecInvalidCommunicationReference
          Case "noConnection"
            CommErrorInfo.CommunicationError = RTCommErrorCode.cecNoConnection
          Case "noParallelServices"
            CommErrorInfo.CommunicationError = RTCommErrorCode.cecNoParallelServices
          Case "noPendingRequest"
            CommErrorInfo.CommunicationError = RTCommErrorCode.cecNoPendingRequest
          Case "unknownError"
            CommErrorInfo.CommunicationError = RTCommErrorCode.cecUnknownError
          Case "timeout"
            CommErrorInfo.CommunicationError = RTCommErrorCode.cecTimeout
          Case "dtmSpecific"
            CommErrorInfo.CommunicationError = RTCommErrorCode.cecDtmSpecific
          Case "notSupportedFeature"
            CommErrorInfo.CommunicationError = RTCommErrorCode.cecNotSupportedFeature
          Case Else
            CommErrorInfo.CommunicationError = RTCommErrorCode.cecUnknownError
        End Select

        CommErrorInfo.Tag = xmlHelper.ReadAttribute("tag", aCommErrorElement, Nothing, False)
        ' A new byte stream is always created, even when the errorCode attribute is absent, so the
        ' logged code comes from whatever HexStrToByteArray returns.
        CommErrorInfo.ErrorCode = New CRTByteStream
        CommErrorInfo.ErrorCode.Bytes = CRTConvStr.HexStrToByteArray(xmlHelper.ReadAttribute("errorCode", aCommErrorElement, Nothing, False), False)
        CommErrorInfo.Descriptor = xmlHelper.ReadAttribute("descriptor", aCommErrorElement, Nothing, False)
        ' The raw attribute text is passed as the error name. When that text is empty,
        ' LogErrorMessage falls back to the enum name instead.
        CommErrorInfo.LogErrorMessage(aRTContext, sCommError)
        xmlHelper = Nothing
        Return True
      Else
        Return False
      End If
    End Function
#End Region

  End Class

End Namespace
