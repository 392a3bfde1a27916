' Holds one channel's identity and typing (tag, id, data type, signal type, protection flag and
' frame application tag) and moves it between three forms: a channel XML template filled by
' WriteToXML, an XML node parsed by ReadFromXML, and a property bag. Four private shared mapping
' functions turn the two enums into XML words and back, so the XML carries words like
' "bitEnumerator" while code works with eDataType. The property bag methods carry only the
' protection flag. CRTChannelParameter drives these calls together with a CRTChannelTypeElement.
Imports System.Xml

<System.Runtime.InteropServices.ComVisible(False)> Public Class CRTChannelElement
    ''' <summary>
    ''' The numeric values matter: text that DataTypeFromXMLEntry does not recognize yields 0, which
    ''' is fcdtByte.
    ''' </summary>
    Public Enum eDataType
        fcdtByte = 0
        fcdtFloat = 1
        fcdtDouble = 2
        fcdtInt = 3
        fcdtUnsigned = 4
        fcdtEnumerator = 5
        fcdtBitEnumerator = 6
        fcdtIndex = 7
        fcdtAscii = 8
        fcdtPackedAscii = 9
        fcdtPassword = 10
        fcdtBitString = 11
        fcdtHexString = 12
        fcdtDate = 13
        fcdtTime = 14
        fcdtDateAndTime = 15
        fcdtDuration = 16
        fcdtBinary = 17
        fcdtStructured = 18
        fcdtDtmSpecific = 19
    End Enum

    ''' <summary>
    ''' Likewise 0, fcstInput, is what SignalTypeFromXMLEntry returns for any text other than
    ''' "input" or "output".
    ''' </summary>
    Public Enum eSignalType
        fcstInput = 0
        fcstOutput = 1
    End Enum

    Public Sub New()
    End Sub

    ' Common functions
    Private Shared Function XMLEntryFromDataType(ByVal aDataType As eDataType) As String
        ' Maps each enum member to the word written into the XML and is the inverse of
        ' DataTypeFromXMLEntry, so a new member needs an entry in both; fcdtBitEnumerator gives
        ' "bitEnumerator", which reads back as fcdtBitEnumerator. A value outside the enum, such
        ' as CType(42, eDataType), gives String.Empty.
        XMLEntryFromDataType = String.Empty
        Select Case aDataType
            Case eDataType.fcdtByte : XMLEntryFromDataType = "byte"
            Case eDataType.fcdtFloat : XMLEntryFromDataType = "float"
            Case eDataType.fcdtDouble : XMLEntryFromDataType = "double"
            Case eDataType.fcdtInt : XMLEntryFromDataType = "int"
            Case eDataType.fcdtUnsigned : XMLEntryFromDataType = "unsigned"
            Case eDataType.fcdtEnumerator : XMLEntryFromDataType = "enumerator"
            Case eDataType.fcdtBitEnumerator : XMLEntryFromDataType = "bitEnumerator"
            Case eDataType.fcdtIndex : XMLEntryFromDataType = "index"
            Case eDataType.fcdtAscii : XMLEntryFromDataType = "ascii"
            Case eDataType.fcdtPackedAscii : XMLEntryFromDataType = "packedAscii"
            Case eDataType.fcdtPassword : XMLEntryFromDataType = "password"
            Case eDataType.fcdtBitString : XMLEntryFromDataType = "bitString"
            Case eDataType.fcdtHexString : XMLEntryFromDataType = "hexString"
            Case eDataType.fcdtDate : XMLEntryFromDataType = "date"
            Case eDataType.fcdtTime : XMLEntryFromDataType = "time"
            Case eDataType.fcdtDateAndTime : XMLEntryFromDataType = "dateAndTime"
            Case eDataType.fcdtDuration : XMLEntryFromDataType = "duration"
            Case eDataType.fcdtBinary : XMLEntryFromDataType = "binary"
            Case eDataType.fcdtStructured : XMLEntryFromDataType = "structured"
            Case eDataType.fcdtDtmSpecific : XMLEntryFromDataType = "dtmSpecific"
            Case Else : XMLEntryFromDataType = String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Inverse of SignalTypeFromXMLEntry; a value outside the enum gives String.Empty.
    ''' </summary>
    Private Shared Function XMLEntryFromSignalType(ByVal aSignalType As eSignalType) As String
        XMLEntryFromSignalType = String.Empty

        Select Case aSignalType
            Case eSignalType.fcstInput : XMLEntryFromSignalType = "input"
            Case eSignalType.fcstOutput : XMLEntryFromSignalType = "output"
            Case Else
                XMLEntryFromSignalType = String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Text that matches no case, including Nothing or String.Empty, leaves the return variable at
    ''' its default 0, so it reads as fcdtByte instead of raising an error.
    ''' </summary>
    Private Shared Function DataTypeFromXMLEntry(ByVal aXMLDataTypeEntry As String) As eDataType
        Select Case aXMLDataTypeEntry
            Case "byte" : DataTypeFromXMLEntry = eDataType.fcdtByte
            Case "float" : DataTypeFromXMLEntry = eDataType.fcdtFloat
            Case "double" : DataTypeFromXMLEntry = eDataType.fcdtDouble
            Case "int" : DataTypeFromXMLEntry = eDataType.fcdtInt
            Case "unsigned" : DataTypeFromXMLEntry = eDataType.fcdtUnsigned
            Case "enumerator" : DataTypeFromXMLEntry = eDataType.fcdtEnumerator
            Case "bitEnumerator" : DataTypeFromXMLEntry = eDataType.fcdtBitEnumerator
            Case "index" : DataTypeFromXMLEntry = eDataType.fcdtIndex
            Case "ascii" : DataTypeFromXMLEntry = eDataType.fcdtAscii
            Case "packedAscii" : DataTypeFromXMLEntry = eDataType.fcdtPackedAscii
            Case "password" : DataTypeFromXMLEntry = eDataType.fcdtPassword
            Case "bitString" : DataTypeFromXMLEntry = eDataType.fcdtBitString
            Case "hexString" : DataTypeFromXMLEntry = eDataType.fcdtHexString
            Case "date" : DataTypeFromXMLEntry = eDataType.fcdtDate
            Case "time" : DataTypeFromXMLEntry = eDataType.fcdtTime
            Case "dateAndTime" : DataTypeFromXMLEntry = eDataType.fcdtDateAndTime
            Case "duration" : DataTypeFromXMLEntry = eDataType.fcdtDuration
            Case "binary" : DataTypeFromXMLEntry = eDataType.fcdtBinary
            Case "structured" : DataTypeFromXMLEntry = eDataType.fcdtStructured
            Case "dtmSpecific" : DataTypeFromXMLEntry = eDataType.fcdtDtmSpecific
        End Select
    End Function

    ''' <summary>
    ''' Text that matches neither case returns the default 0, fcstInput.
    ''' </summary>
    Private Shared Function SignalTypeFromXMLEntry(ByVal aXMLSignalTypeEntry As String) As eSignalType
        Select Case aXMLSignalTypeEntry
            Case "input" : SignalTypeFromXMLEntry = eSignalType.fcstInput
            Case "output" : SignalTypeFromXMLEntry = eSignalType.fcstOutput
        End Select
    End Function

    ' Public functions
    Public Overridable Sub WriteToXML(ByVal aXMLHelpers As CRTXmlHelpers, ByRef aXmlString As String, ByVal aChannelType As CRTChannelTypeElement)
        ' Fills the channel part of the template in aXmlString. The string is passed ByRef, so
        ' whatever the helpers change in it is what CRTChannelParameter.CreateXML returns. Enum
        ' fields go through the mapping functions first, so the template receives words like
        ' "output" rather than numbers.
        aXMLHelpers.ReplaceXMLFormTag(aXmlString, "tag", m_Tag, True)
        aXMLHelpers.ReplaceXMLFormTag(aXmlString, "id", m_Id, True)

        ' Place common information
        aXMLHelpers.ReplaceXMLFormTag(aXmlString, "protectedByChannelAssignment", m_ProtectedByChannelAssignment, True)

        aXMLHelpers.ReplaceXMLFormTag(aXmlString, "dataType", XMLEntryFromDataType(m_DataType), True)
        aXMLHelpers.ReplaceXMLFormTag(aXmlString, "signalType", XMLEntryFromSignalType(m_SignalType), True)

        ' Unlike the fields above, this one goes through ProcessXMLFormTagAttribute instead of
        ' ReplaceXMLFormTag.
        aXMLHelpers.ProcessXMLFormTagAttribute(aXmlString, "frameApplicationTag", m_FrameApplicationTag)
    End Sub

    ''' <summary>
    ''' Reads the attributes of the FDTChannel node chosen by CRTChannelParameter.ReadXML and undoes
    ''' WriteToXML field by field. Tag, id, data type and signal type are looked up with the fdt:
    ''' prefix, and the two other attributes are not.
    ''' </summary>
    Public Overridable Sub ReadFromXML(ByVal aXMLHelpers As CRTXmlHelpers, ByVal aNode As XmlNode)
        Dim lXmlAttr As String

        m_Tag = aXMLHelpers.ReadAttribute("fdt:tag", aNode, Nothing, True)
        m_Id = aXMLHelpers.ReadAttribute("fdt:id", aNode, Nothing, True)

        m_ProtectedByChannelAssignment = aXMLHelpers.ReadAttribute("protectedByChannelAssignment", aNode, Nothing, True)

        ' Both type words pass through the reverse mappings, so an unknown word becomes fcdtByte
        ' or fcstInput.
        m_DataType = DataTypeFromXMLEntry(aXMLHelpers.ReadAttribute("fdt:dataType", aNode, Nothing, True))
        m_SignalType = SignalTypeFromXMLEntry(aXMLHelpers.ReadAttribute("fdt:signalType", aNode, Nothing, True))

        ' Unlike the other attributes, this one is read with False as the last argument. It is
        ' taken over only when the result is not Nothing, so a node without it keeps the current
        ' value, which is String.Empty for a new element.
        lXmlAttr = aXMLHelpers.ReadAttribute("frameApplicationTag", aNode, Nothing, False)
        If lXmlAttr IsNot Nothing Then
            m_FrameApplicationTag = lXmlAttr
        End If
    End Sub

    ''' <summary>
    ''' Stores only the protection flag, under the prefix plus ".ProtectedByChannelAssignment". A
    ''' prefix of "Chn1" gives the key "Chn1.ProtectedByChannelAssignment", and ReadFromPropBag must
    ''' get the same prefix to find it.
    ''' </summary>
    Public Overridable Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag, ByVal aChannelAttrPrefix As String)
        aPropBag.WriteProperty(aChannelAttrPrefix & ".ProtectedByChannelAssignment", m_ProtectedByChannelAssignment, Nothing)
    End Sub

    Public Overridable Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag, ByVal aChannelAttrPrefix As String)
        ' Reads back the single key that WriteToPropBag writes; no other field is restored from
        ' the bag.
        m_ProtectedByChannelAssignment = aPropBag.ReadProperty(aChannelAttrPrefix & ".ProtectedByChannelAssignment", False)
    End Sub


    Public Property Tag() As String
        Get
            Return m_Tag
        End Get
        Set(ByVal Value As String)
            m_Tag = Value
        End Set
    End Property
    Private m_Tag As String

    Public Property Id() As String
        Get
            Return m_Id
        End Get
        Set(ByVal Value As String)
            m_Id = Value
        End Set
    End Property
    Private m_Id As String

    Public Property ProtectedByChannelAssignment() As Boolean
        Get
            Return m_ProtectedByChannelAssignment
        End Get
        Set(ByVal Value As Boolean)
            m_ProtectedByChannelAssignment = Value
        End Set
    End Property
    ''' <summary>
    ''' This is the only field that appears in both the XML and the property bag.
    ''' </summary>
    Private m_ProtectedByChannelAssignment As Boolean
    Public Property DataType() As eDataType
        Get
            Return m_DataType
        End Get
        Set(ByVal Value As eDataType)
            m_DataType = value
        End Set
    End Property
    ''' <summary>
    ''' A new element starts at 0, fcdtByte, until the value is set or read from XML.
    ''' </summary>
    Private m_DataType As eDataType

    Public Property SignalType() As eSignalType
        Get
            Return m_SignalType
        End Get
        Set(ByVal Value As eSignalType)
            m_SignalType = value
        End Set
    End Property
    Private m_SignalType As eSignalType

    Public Property FrameApplicationTag() As String
        Get
            Return m_FrameApplicationTag
        End Get
        Set(ByVal Value As String)
            m_FrameApplicationTag = Value
        End Set
    End Property
    Private m_FrameApplicationTag As String = String.Empty
End Class
