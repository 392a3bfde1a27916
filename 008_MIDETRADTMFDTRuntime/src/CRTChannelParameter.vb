' Base for a channel parameter that pairs one CRTChannelTypeElement with one CRTChannelElement and
' converts them to and from a single XML document. CreateXML loads the template named by the
' subclass's XmlFormName and has the type element and then the channel element fill it. ReadXML
' parses a document and hands its FDTChannelType and FDTChannel nodes to the same two objects. The
' property bag methods forward to both elements with the same prefix. Failures caught in either
' XML path are logged through the CRTContext and reported as an empty string or False.
Imports System.Xml

<System.Runtime.InteropServices.ComVisible(False)> Public MustInherit Class CRTChannelParameter

    Public Sub New(ByVal aFDTChannelTypeElement As CRTChannelTypeElement, ByVal aFDTChannelElement As CRTChannelElement)
        m_FDTChannelTypeElement = aFDTChannelTypeElement
        m_FDTChannelElement = aFDTChannelElement
    End Sub

    ''' <summary>
    ''' Each subclass names the XML form template that CreateXML requests.
    ''' </summary>
    Protected MustOverride ReadOnly Property XmlFormName() As String
    Public Overridable Function CreateXML(ByVal aRtContext As CRTContext) As String
        Dim lXmlTemplate As String
        Dim lException As System.Exception

        CreateXML = String.Empty
        Try
            Dim lxmlhelpers As CRTXmlHelpers

            lxmlhelpers = aRtContext.XmlHelpers
            ' get xml template for channel variable
            lXmlTemplate = lxmlhelpers.GetInstanceXMLForm(XmlFormName, True)
            ' setup line information and attributes
            m_FDTChannelTypeElement.WriteToXML(aRtContext.XmlHelpers, lXmlTemplate)

            ' setup channel identifier
            m_FDTChannelElement.WriteToXML(aRtContext.XmlHelpers, lXmlTemplate, m_FDTChannelTypeElement)
            ' return created XML string
            CreateXML = lXmlTemplate
        Catch lException

            ' Any exception while building gives an empty result, so callers test for String.Empty
            ' rather than catching. The log entry joins the runtime type name, the dictionary text
            ' for "xml_create_error" and the exception message.
            CreateXML = String.Empty
            aRtContext.LogErrorMessage(Me.GetType.FullName + ": " + aRtContext.GetRuntimeDictionaryMessage("xml_create_error") + System.Environment.NewLine + System.Environment.NewLine + lException.Message)
        End Try
    End Function

    Public Overridable Function ReadXML(ByVal aXmlString As String, ByVal aRtContext As CRTContext) As Boolean
        Dim lNode As XmlNode
        Dim lDoc As XmlDocument
        Dim lException As ApplicationException

        ' Only ApplicationException is caught, because lException is declared with that type.
        ' Other exceptions, such as a FormatException from the channel date parse, reach the
        ' caller instead of producing False.
        Try
            With aRtContext.XmlHelpers
                ' Channel:Parameter node can be the documentElement, for channel specific parameters of PCD DTM node documentElement comes as channel
                ' setup DOM document from XML string
                lDoc = .CreateDocFromXML(aXmlString)
                ' get XML node for channel attributes
                lNode = .SelectSingleNode(lDoc.DocumentElement, "FDTChannelType", True, Nothing)
                ' read channel type attributes/elements from XMLNode
                m_FDTChannelTypeElement.ReadFromXML(aRtContext.XmlHelpers, lNode)
                ' get XML node for channel identifier
                lNode = .SelectSingleNode(lDoc.DocumentElement, "FDTChannel", True, Nothing)
                ' read channel attributes/elements from XMLNode
                m_FDTChannelElement.ReadFromXML(aRtContext.XmlHelpers, lNode)
            End With
            ReadXML = True
        Catch lException
            ReadXML = False
            aRtContext.LogErrorMessage(Me.GetType.FullName + ": " + aRtContext.GetRuntimeDictionaryMessage("xml_read_error") + System.Environment.NewLine + System.Environment.NewLine + lException.Message)
        End Try
    End Function

    Public Overridable Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag, ByVal aChannelAttrPrefix As String)
        ' The type element's property bag methods are empty, so in effect only the channel
        ' element's protection flag is stored.
        m_FDTChannelElement.WriteToPropBag(aPropBag, aChannelAttrPrefix)
        m_FDTChannelTypeElement.WriteToPropBag(aPropBag, aChannelAttrPrefix)
    End Sub

    Public Overridable Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag, ByVal aChannelAttrPrefix As String)
        m_FDTChannelElement.ReadFromPropBag(aPropBag, aChannelAttrPrefix)
        m_FDTChannelTypeElement.ReadFromPropBag(aPropBag, aChannelAttrPrefix)
    End Sub

    Public ReadOnly Property FDTChannelTypeElement() As CRTChannelTypeElement
        Get
            Return m_FDTChannelTypeElement
        End Get
    End Property
    Private m_FDTChannelTypeElement As CRTChannelTypeElement

    Public ReadOnly Property FDTChannelElement() As CRTChannelElement
        Get
            Return m_FDTChannelElement
        End Get
    End Property
    Private m_FDTChannelElement As CRTChannelElement
End Class
