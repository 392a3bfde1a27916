' Describes the channel type: a gateway bus category plus version information (name, vendor,
' version, date, descriptor) kept in a nested VersionInformationElement. The constructor seeds the
' version data from the DTM properties of an IRTDataModel and takes the name and bus category from
' its arguments. WriteToXML puts these values into a channel XML template, and ReadFromXML
' overwrites them from an FDTChannelType node. The property bag methods do nothing, so only the
' constructor or XML set these values.
Imports System.Xml

<System.Runtime.InteropServices.ComVisible(False)> Public Class CRTChannelTypeElement



    Public Sub New(ByVal aRTDataModel As IRTDataModel, ByVal aChnTypeVersInfoChannelName As String, ByVal aChnTypeGatewayBusCategory As String)
        ' update version information from DTM property values
        ' the version information shall label the implementation of the communication channel
        With m_VersionInformation
            .ChannelName = aChnTypeVersInfoChannelName
            ' Vendor, version and descriptor are converted with ToString, while the date object
            ' below is assigned to a Date directly.
            .ChannelVendor = aRTDataModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.DtmVendor).ToString
            .ChannelVersion = aRTDataModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.DtmVersion).ToString
            .ChannelDate = aRTDataModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.DtmDate)
            .ChannelDescriptor = aRTDataModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.DtmDescriptor).ToString
        End With


        m_GatewayBusCategory = aChnTypeGatewayBusCategory
    End Sub

    Public Overridable Sub WriteToXML(ByVal aXMLHelpers As CRTXmlHelpers, ByRef aXmlString As String)
        ' Only the channel name goes through ReplaceXMLFormTag; the bus category and the other
        ' version fields use ProcessXMLFormTagAttribute, and ChannelDate is passed as a Date, not
        ' as text.
        aXMLHelpers.ProcessXMLFormTagAttribute(aXmlString, "gatewayBusCategory", m_GatewayBusCategory)

        aXMLHelpers.ReplaceXMLFormTag(aXmlString, "ChnName", m_VersionInformation.ChannelName, True)
        aXMLHelpers.ProcessXMLFormTagAttribute(aXmlString, "ChnVendor", m_VersionInformation.ChannelVendor)
        aXMLHelpers.ProcessXMLFormTagAttribute(aXmlString, "ChnVersion", m_VersionInformation.ChannelVersion)
        aXMLHelpers.ProcessXMLFormTagAttribute(aXmlString, "ChnDate", m_VersionInformation.ChannelDate)
        aXMLHelpers.ProcessXMLFormTagAttribute(aXmlString, "ChnDescriptor", m_VersionInformation.ChannelDescriptor)
    End Sub

    Public Overridable Sub ReadFromXML(ByVal aXMLHelpers As CRTXmlHelpers, ByVal aNode As XmlNode)
        Dim lXmlAttr As String
        Dim lVersionNode As XmlNode

        ' Optional attributes follow one pattern: a value is kept only when ReadAttribute returns
        ' something other than Nothing, so anything missing from the node leaves what the
        ' constructor took from the data model.
        lXmlAttr = aXMLHelpers.ReadAttribute("gatewayBusCategory", aNode, Nothing, False)
        If lXmlAttr IsNot Nothing Then
            GatewayBusCategory = lXmlAttr
        End If
        ' The version data sits in an fdt:VersionInformation child node, and its name attribute is
        ' read with True as the last argument, unlike the optional ones below.
        lVersionNode = aXMLHelpers.SelectSingleNode(aNode, "fdt:VersionInformation", True, Nothing)
        VersionInformation.ChannelName = aXMLHelpers.ReadAttribute("name", lVersionNode, Nothing, True)

        lXmlAttr = aXMLHelpers.ReadAttribute("vendor", lVersionNode, Nothing, False)
        If lXmlAttr IsNot Nothing Then
            VersionInformation.ChannelVendor = lXmlAttr
        End If
        lXmlAttr = aXMLHelpers.ReadAttribute("version", lVersionNode, Nothing, False)
        If lXmlAttr IsNot Nothing Then
            VersionInformation.ChannelVersion = lXmlAttr
        End If

        lXmlAttr = aXMLHelpers.ReadAttribute("date", lVersionNode, Nothing, False)
        If lXmlAttr IsNot Nothing Then
            ' DateTime.Parse uses the current culture and throws FormatException for text it
            ' cannot read. That is not an ApplicationException, so CRTChannelParameter.ReadXML
            ' lets it through.
            VersionInformation.ChannelDate = DateTime.Parse(lXmlAttr)
        End If

        lXmlAttr = aXMLHelpers.ReadAttribute("descriptor", lVersionNode, Nothing, False)
        If lXmlAttr IsNot Nothing Then
            VersionInformation.ChannelDescriptor = lXmlAttr
        End If
    End Sub

    ''' <summary>
    ''' Left empty: nothing of the channel type is stored in or read from the property bag.
    ''' </summary>
    Public Overridable Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag, ByVal aChannelAttrPrefix As String)
    End Sub

    Public Overridable Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag, ByVal aChannelAttrPrefix As String)
    End Sub

    ''' <summary>
    ''' Returns the single instance held here, so callers such as ReadFromXML change the version
    ''' data in place through it.
    ''' </summary>
    Public ReadOnly Property VersionInformation() As VersionInformationElement
        Get
            Return m_VersionInformation
        End Get
    End Property

    ''' <summary>
    ''' Created with the field declaration, so it already exists when the constructor's With block
    ''' fills it.
    ''' </summary>
    Private m_VersionInformation As New VersionInformationElement

    Public Property GatewayBusCategory() As String
        Get
            Return m_GatewayBusCategory
        End Get
        Set(ByVal Value As String)
            m_GatewayBusCategory = Value
        End Set
    End Property
    Private m_GatewayBusCategory As String

    <System.Runtime.InteropServices.ComVisible(False)> Public Class VersionInformationElement
        Public Property ChannelName() As String
            Get
                Return m_ChannelName
            End Get
            Set(ByVal Value As String)
                m_ChannelName = Value
            End Set
        End Property
        Private m_ChannelName As String

        Public Property ChannelVendor() As String
            Get
                Return m_ChannelVendor
            End Get
            Set(ByVal Value As String)
                m_ChannelVendor = Value
            End Set
        End Property
        Private m_ChannelVendor As String

        Public Property ChannelVersion() As String
            Get
                Return m_ChannelVersion
            End Get
            Set(ByVal Value As String)
                m_ChannelVersion = Value
            End Set
        End Property
        Private m_ChannelVersion As String

        Public Property ChannelDate() As Date
            Get
                Return m_ChannelDate
            End Get
            Set(ByVal Value As Date)
                m_ChannelDate = Value
            End Set
        End Property
        Private m_ChannelDate As Date

        Public Property ChannelDescriptor() As String
            Get
                Return m_ChannelDescriptor
            End Get
            Set(ByVal Value As String)
                m_ChannelDescriptor = Value
            End Set
        End Property
        Private m_ChannelDescriptor As String
    End Class

End Class
