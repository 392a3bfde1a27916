' Converts a DTM's parameter list and device data to and from the DTMResource XML form. CreateXML
' fills placeholders in a template obtained from the XML helpers, adds channel references, and
' then passes the document's exported DtmVariables node to CreateXMLVariables, which recursively
' mirrors the parameter tree as nested DtmVariables and DtmVariable elements. ReadXML works the
' other way. It rejects documents whose device type or version differ from this instance's, then
' lets ReadXMLVariables walk the element tree and hand each DtmVariable to the parameter looked up
' by its full path, and finally copies the bus address and tag back into the data model. A depth
' counter, exposed as InReadXML, tells other code that a read is in progress.
Imports System.Xml

'''<exclude/>
<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Public Class CRTDtmParameters
    ''' <summary>
    ''' Counts active ReadXML calls rather than holding a flag. If ReadXML is entered again while a
    ''' read is running, the outer call still sees a value above zero after the inner call finishes.
    ''' </summary>
    Private m_nParameterReadingDepth As Integer = 0
#Region "DtmParameter StateStore specific methods (private)"
    ''' <summary>
    ''' Writes every element of aParameterList, from CurrentElement onwards via NextOf, whose full
    ''' name lies under aRootPath into aRoot. Each element's name is written relative to aRootPath.
    ''' Returns False at the first failure, leaving whatever was already added in the document.
    ''' </summary>
    Private Function CreateXMLVariables(ByVal XMLHelpers As CRTXmlHelpers, _
                                        ByVal aRoot As XmlNode, _
                                        ByVal aRootPath As String, _
                                        ByVal aParameterList As IRTParameterList, _
                                        ByVal CurrentElement As IRTParameter) _
                                        As Boolean
        ' LocalName ignores the prefix, so both the template's root DtmVariables node and the
        ' fdt:DtmVariables elements created below pass this check.
        If aRoot Is Nothing OrElse aRoot.LocalName <> "DtmVariables" Then Return False 'Event. Error

        ' On the top-level call the path comes from the node's own name attribute, so the
        ' template's root name becomes the prefix stripped from every parameter.
        If aRootPath Is Nothing Then aRootPath = XMLHelpers.ReadAttribute("name", aRoot, Nothing, True)
        CRTParameterPath.SupplyLeadingSeparator(aRootPath)
        CRTParameterPath.SupplyTrailingSeparator(aRootPath)

        While (Not CurrentElement Is Nothing)
            Dim elementName As String = CurrentElement.FullName
            CRTParameterPath.SupplyLeadingSeparator(elementName)
            ' Elements outside the root path are skipped, but the walk still continues to the end
            ' of the list rather than stopping.
            If elementName.StartsWith(aRootPath) Then 'a direct or indirect child of aRootPath
                'Strip of aRootPath
                elementName = elementName.Remove(0, aRootPath.Length) 'Cannot contain leading separators anymore

                ' A directory becomes a nested element and is filled by recursion starting at its
                ' first child, with the root path extended by its relative name.
                If CurrentElement.IsDirectory Then
                    CRTParameterPath.SupplyTrailingSeparator(elementName)

                    'Write the list info
                    Dim aCreatedElement As XmlElement = _
                        XMLHelpers.AddElement("fdt:DtmVariables", aRoot, Nothing)
                    XMLHelpers.AddAttribute("name", elementName, aCreatedElement, Nothing)

                    If Not CreateXMLVariables(XMLHelpers, aCreatedElement, CRTParameterPath.CombinePaths(aRootPath, elementName), _
                                                    aParameterList, aParameterList.FirstChildOf(CurrentElement)) Then
                        Return False 'Event. Error
                    End If
                Else
                    ' A leaf parameter writes its own value into the element it receives; any
                    ' False from it aborts the whole write.
                    Dim aCreatedElement As XmlElement = _
                        XMLHelpers.AddElement("fdt:DtmVariable", aRoot, Nothing)
                    XMLHelpers.AddAttribute("name", elementName, aCreatedElement, Nothing)
                    If Not CurrentElement.WriteToDtmVariable(aCreatedElement) Then Return False 'Event. Error
                End If
            End If
            ' NextOf returns Nothing at the end, which ends the loop and makes the method succeed.
            CurrentElement = aParameterList.NextOf(CurrentElement)
        End While
        Return True
    End Function

    ''' <summary>
    ''' Reverses CreateXMLVariables: it walks the element children of aRoot and feeds each
    ''' DtmVariable to the parameter whose full path is the root path combined with the element's
    ''' name attribute. Parameters already read are not rolled back when a later one fails.
    ''' </summary>
    Private Function ReadXMLVariables(ByVal XmlHelpers As CRTXmlHelpers, _
                                       ByVal aRoot As XmlNode, _
                                       ByVal aRootPath As String, _
                                       ByVal aParameterList As IRTParameterList) _
                                       As Boolean
        If aRoot Is Nothing OrElse aRoot.LocalName <> "DtmVariables" Then Return False 'Event. Error
        If aRootPath Is Nothing Then aRootPath = XmlHelpers.ReadAttribute("name", aRoot, Nothing, True)
        CRTParameterPath.SupplyLeadingSeparator(aRootPath)
        CRTParameterPath.SupplyTrailingSeparator(aRootPath)

        ' The inner loop skips whitespace, comment and other non-element nodes, so aNode is either
        ' an element or Nothing when the test below runs.
        Dim aNode As XmlNode = aRoot.FirstChild
        Do 'All children
            Do 'Seek a node
                If (Not aNode Is Nothing) AndAlso aNode.NodeType <> XmlNodeType.Element Then
                    aNode = aNode.NextSibling
                Else
                    Exit Do
                End If
            Loop
            If Not aNode Is Nothing Then
                Dim elementName As String = _
                    CRTParameterPath.CombinePaths(aRootPath, _
                        XmlHelpers.ReadAttribute("name", aNode, Nothing, True))

                ' The comparison uses the qualified Name, so only elements written with the exact
                ' prefix "fdt" are processed. Elements with any other name are passed over without
                ' error.
                If aNode.Name = "fdt:DtmVariables" Then
                    If Not ReadXMLVariables(XmlHelpers, aNode, elementName, _
                            aParameterList) Then Return False 'Event. Error
                ElseIf aNode.Name = "fdt:DtmVariable" Then
                    Dim aParameter As IRTParameter = aParameterList.Lookup(elementName)
                    If Not aParameter Is Nothing Then
                        If Not aParameter.ReadFromDtmVariable(CType(aNode, System.Xml.XmlElement)) _
                        Then Return False 'Event. Error
                    Else
                        ' An element that names a parameter the list does not know fails the
                        ' entire read, not just that element.
                        Return False 'Parameter not found!
                    End If
                End If

                aNode = aNode.NextSibling
            Else
                Exit Do
            End If
        Loop

        Return True
    End Function
#End Region

    ''' <summary>
    ''' True while at least one ReadXML call is running, including the time spent inside parameters'
    ''' ReadFromDtmVariable.
    ''' </summary>
    Public ReadOnly Property InReadXML As Boolean
        Get
            Return m_nParameterReadingDepth > 0
        End Get
    End Property

    '------------------------------------------------------------------
    'CreateXML
    'Return: The created xml-<DTMResource> string
    '        Empty string in case of error
    'Purpose: Creates the xml-coded DtmResource
    'Params:
    ' In:  CRTContext for XML-helpers
    '      aParameterList The parameters to write in XML type
    'Remark: Called by DtmParameters CRT class *StateStore
    '        ThreadSafe
    '        xml-<DTMResource> has the following format:
    '<DTMResource storageState="persistent | transient" 
    '    dataSetState="default | validModified | invalidModified | allDataLoaded | zombie"
    '    deviceTag="(an alphaNumeric identifier of this instance)"
    '    rootDtmVariables="{Dtm parameter path}" >
    '  <DTMDeviceInfo .../>
    '  <DefaultDtmVariables .../>
    '  <<additional resource info sections>>
    '</DTMResource>
    '------------------------------------------------------------------
    Public Function CreateXML(ByVal RTContext As CRTContext, _
                              ByVal aParameterList As IRTParameterList) As String
        ' Stays empty whenever any step fails, so callers can test for String.Empty.
        Dim result As String = String.Empty

        Try
            ' Only System.ApplicationException is caught below, so other exception types leave
            ' this method to the caller.
            With RTContext.XmlHelpers

                '1. Import default DtmResource (default values)
                Dim xmlResource As String = .GetInstanceXMLForm("DTMParameters", True)

                '2. Preset variable info
                Dim persistent As Boolean = _
                    (RTContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.dpsPersistent)
                ' The placeholders are filled in the template text before it is parsed into a
                ' document.
                .ReplaceXMLFormTag(xmlResource, "fdt:storageState", _
                                   IIf(persistent, "persistent", "transient"), True)

                Dim parameterDataState As String = Nothing
                ' Zombie data is still written as "zombie", but an error is logged. Any state not
                ' listed is written as "default".
                Select Case RTContext.DtmDataState.DataSetState
                    Case CRTDtmDataState.RTDtmDataSetState.dssDefault
                        parameterDataState = "default"
                    Case CRTDtmDataState.RTDtmDataSetState.dssValidModified
                        parameterDataState = "validModified"
                    Case CRTDtmDataState.RTDtmDataSetState.dssInvalidModified
                        parameterDataState = "invalidModified"
                    Case CRTDtmDataState.RTDtmDataSetState.dssAllDataLoaded
                        parameterDataState = "allDataLoaded"
                    Case CRTDtmDataState.RTDtmDataSetState.dssZombie
                        parameterDataState = "zombie"
                        RTContext.LogErrorMessage(RTContext.GetRuntimeDictionaryMessage("cannot_access_zombie_params"))
                    Case Else
                        parameterDataState = "default"
                End Select
                .ReplaceXMLFormTag(xmlResource, "fdt:dataSetState", parameterDataState, True)

                .ReplaceXMLFormTag(xmlResource, "DTMDeviceInfo", RTContext.DtmDeviceInfo.CreateDtmDeviceTypeElementXML(RTContext), False)

                'Import the Dtm Device BusInformation
                Dim buspart As Object
                ' Exactly one form of bus information survives in the template. A user-defined
                ' part has precedence and removes the other two sections. Otherwise a master
                ' configuration part keeps busAddress and the configuration and removes
                ' slaveAddress. With neither, only slaveAddress is kept, filled with the device
                ' address.
                buspart = RTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.UserDefinedBusPart)

                Dim aPageIndex As Integer = -1
                If buspart Is Nothing Then
                    .ExtractXMLFormTaggedElement(xmlResource, "UserDefinedBus", aPageIndex)

                    buspart = RTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.BusMasterConfigurationPart)
                    If buspart Is Nothing Then
                        .ExtractXMLFormTaggedElement(xmlResource, "busMasterConfigurationPart", aPageIndex)
                        .ReplaceXMLFormTag(xmlResource, "slaveAddress", _
                                RTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.Address), True)
                    Else
                        .ExtractXMLFormTaggedElement(xmlResource, "slaveAddress", aPageIndex)
                        .ReplaceXMLFormTag(xmlResource, "busAddress", _
                            RTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.Address), True)
                        .ReplaceXMLFormTag(xmlResource, "busMasterConfigurationPart", _
                                            buspart, True)
                    End If
                Else
                    .ExtractXMLFormTaggedElement(xmlResource, "busMasterConfigurationPart", aPageIndex)
                    .ExtractXMLFormTaggedElement(xmlResource, "slaveAddress", aPageIndex)
                    .ReplaceXMLFormTag(xmlResource, "UserDefinedBus", _
                                       buspart, False)
                End If
                .ReplaceXMLFormTag(xmlResource, "fdt:tag", RTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.Tag), True)
                .ReplaceXMLFormTag(xmlResource, "fdt:readAccess", "1", True)
                .ReplaceXMLFormTag(xmlResource, "fdt:writeAccess", "1", True)
                .ReplaceXMLFormTag(xmlResource, "rootDtmVariables", "/"c, True)  'Empty string would throw an exception 

                'Ugly: the xml-string is checked twice for validity (loaded, unloaded)
                Dim xmlDoc As XmlDocument = .CreateDocFromXML(xmlResource)

                'We need to add the names of the channels specified for this device
                Dim channelList As IRTChannelList = RTContext.DataModel.GetChannelList()
                ' Without a channel list, or without any active channel, no ChannelReferences
                ' element is added.
                If Not channelList Is Nothing Then
                    Dim aChannel As IRTChannel = channelList.First

                    'Create list of active channels
                    Dim activeChannels As ArrayList = New ArrayList()

                    While Not aChannel Is Nothing
                        If (aChannel.Active) Then
                            activeChannels.Add(aChannel)
                        End If
                        aChannel = channelList.NextOf(aChannel)
                    End While

                    If (activeChannels.Count > 0) Then
                        Dim dtmDeviceNode As XmlNode = _
                            .SelectSingleNode(xmlDoc.DocumentElement, "DtmDevice", True, Nothing)
                        Dim channelReferencesNode As XmlElement = _
                            .AddElement("fdt:ChannelReferences", dtmDeviceNode, xmlDoc.DocumentElement.GetNamespaceOfPrefix("fdt"))
                        'Move ChannelReferences node to the top of the children list
                        dtmDeviceNode = dtmDeviceNode.PrependChild(dtmDeviceNode.RemoveChild(channelReferencesNode))
                        For Each aChannel In activeChannels
                            Dim channelReferenceNode As XmlElement = _
                                .AddElement("fdt:ChannelReference", dtmDeviceNode, Nothing)
                            .AddAttribute("idref", aChannel.ChannelId, channelReferenceNode, Nothing)
                        Next
                    End If
                End If

                'Write the current parameters and end up with the result
                If CreateXMLVariables(RTContext.XmlHelpers, _
                      .SelectSingleNode(xmlDoc.DocumentElement, _
                                        "DtmDevice/ExportedVariables/fdt:DtmVariables", _
                                        False, Nothing), _
                      Nothing, aParameterList, aParameterList.First) Then
                    ' The text is taken from the document only after the variables were added to
                    ' it. The template string alone would lack both parameters and channel
                    ' references.
                    xmlResource = xmlDoc.OuterXml()
                Else
                    ' If writing the variables fails, an empty string is returned.
                    xmlResource = String.Empty
                End If

                result = xmlResource
            End With

        Catch ex As System.ApplicationException
            'Error writing parameters as XML
            result = String.Empty
            RTContext.LogErrorMessage(Me.GetType.FullName & ": " & RTContext.GetRuntimeDictionaryMessage("xml_create_error") & _
                Environment.NewLine & Environment.NewLine & ex.Message)
        End Try

        'Return the created XML-instance
        Return (result)
    End Function

    '------------------------------------------------------------------
    'ReadXML
    'Return: True: XML read successfully
    '        False: XML read failed
    'Purpose: Reads the XML-coded string into the class components
    'Params:
    ' In:  xmlState XML-coded state of the instance to read from
    '      CRTContext for XML-helpers, error handling and memTrace
    'Out: 
    'Remark: Called by Data CRT class *StateStore
    '        Not ThreadSafe
    '        Exceptions are caught here
    '        Supporting DtmVariables is done by this class
    '------------------------------------------------------------------
    Public Function ReadXML(ByVal xmlString As String, ByVal RTContext As CRTContext, ByVal aParameterList As IRTParameterList) As Boolean
        Dim result As Boolean = False

        ' Incremented before the Try so that the Finally block always undoes it, whether the
        ' method leaves normally, via Exit Try or through an exception.
        m_nParameterReadingDepth = m_nParameterReadingDepth + 1
        Try
            With RTContext.XmlHelpers
                'Load document
                Dim xmlDoc As XmlDocument
                xmlDoc = .CreateDocFromXML(xmlString)

                'Check the data persist state
                Dim persistState As Boolean = _
                    (.ReadAttribute("fdt:storageState", xmlDoc.DocumentElement, Nothing, True) = "persistent")

                'Check the DataSetHandling of the parameters
                Dim parameterDataState As String = _
                        .ReadAttribute("fdt:dataSetState", xmlDoc.DocumentElement, Nothing, True)
                ' Unknown or missing dataSetState values fall back to dssDefault, just as
                ' CreateXML writes "default" for unlisted states.
                Dim RTParamDataSetState As CRTDtmDataState.RTDtmDataSetState
                If parameterDataState = "default" Then
                    RTParamDataSetState = CRTDtmDataState.RTDtmDataSetState.dssDefault
                ElseIf parameterDataState = "validModified" Then
                    RTParamDataSetState = CRTDtmDataState.RTDtmDataSetState.dssValidModified
                ElseIf parameterDataState = "invalidModified" Then
                    RTParamDataSetState = CRTDtmDataState.RTDtmDataSetState.dssInvalidModified
                ElseIf parameterDataState = "allDataLoaded" Then
                    RTParamDataSetState = CRTDtmDataState.RTDtmDataSetState.dssAllDataLoaded
                ElseIf parameterDataState = "zombie" Then
                    RTParamDataSetState = CRTDtmDataState.RTDtmDataSetState.dssZombie
                Else
                    RTParamDataSetState = CRTDtmDataState.RTDtmDataSetState.dssDefault
                End If

                'Import and check the device info from the structure
                Dim ownInstanceDevTypeInfo As CRTDtmInit = RTContext.DtmDeviceInfo
                Dim xmlNode As XmlNode = _
                    .SelectSingleNode(xmlDoc.DocumentElement, "fdt:DtmDeviceType", True, Nothing)
                ' Both ids are compared as integers and subDeviceType as a string. Any mismatch
                ' logs a rejection and leaves with result still False before any parameter or
                ' device data is changed.
                If ((CInt(.ReadAttribute("manufacturerId", xmlNode, Nothing, False)) <> ownInstanceDevTypeInfo.ManufacturerId) Or _
                    (CInt(.ReadAttribute("deviceTypeId", xmlNode, Nothing, False)) <> ownInstanceDevTypeInfo.DeviceTypeId) Or _
                    (.ReadAttribute("subDeviceType", xmlNode, Nothing, False) <> ownInstanceDevTypeInfo.SubDeviceType)) _
                Then
                    RTContext.LogErrorMessage(RTContext.GetRuntimeDictionaryMessage("reject_params_devtype_invalid"))
                    Exit Try
                End If
                'Import and check the device info version
                xmlNode = .SelectSingleNode(xmlDoc.DocumentElement, _
                                            "fdt:DtmDeviceType/fdt:VersionInformation", True, Nothing)
                ' The version must match the instance's DeviceVersion exactly as text.
                If .ReadAttribute("version", xmlNode, Nothing, False) <> _
                                    ownInstanceDevTypeInfo.DeviceVersion Then
                    RTContext.LogErrorMessage(RTContext.GetRuntimeDictionaryMessage("reject_params_devversion_invalid"))
                    Exit Try
                End If

                'Process the content
                xmlNode = .SelectSingleNode(xmlDoc.DocumentElement, "DtmDevice/ExportedVariables/fdt:DtmVariables", False, Nothing)
                ' A document without exported variables counts as successful, so its device data
                ' is still imported.
                If Not xmlNode Is Nothing Then
                    result = ReadXMLVariables(RTContext.XmlHelpers, xmlNode, Nothing, aParameterList)
                Else 'No data included
                    result = True
                End If

                ' Device data is copied only after all variables were read, so a failed parameter
                ' read leaves address, bus parts and tag unchanged.
                If result Then 'no error
                    'Process the content of Device Data
                    xmlNode = .SelectSingleNode(xmlDoc.DocumentElement, "DtmDevice/BusInformation/SlaveAddress", False, Nothing)
                    If Not xmlNode Is Nothing Then
                        RTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.Address) = .ReadAttribute("slaveAddress", xmlNode, Nothing, True)
                    End If
                    ' If both SlaveAddress and MasterSlaveBus are present, the address from
                    ' MasterSlaveBus overwrites the one set just above.
                    xmlNode = .SelectSingleNode(xmlDoc.DocumentElement, "DtmDevice/BusInformation/MasterSlaveBus", False, Nothing)
                    If Not xmlNode Is Nothing Then
                        RTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.Address) = .ReadAttribute("busAddress", xmlNode, Nothing, True)
                        RTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.BusMasterConfigurationPart) = .ReadAttribute("busMasterConfigurationPart", xmlNode, Nothing, True)
                    End If
                    xmlNode = .SelectSingleNode(xmlDoc.DocumentElement, "DtmDevice/BusInformation/UserDefinedBus", False, Nothing)
                    If Not xmlNode Is Nothing Then
                        ' The user-defined bus part is stored as the node's inner XML, the same
                        ' kind of markup CreateXML places into the UserDefinedBus section.
                        RTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.UserDefinedBusPart) = xmlNode.InnerXml
                    End If
                    xmlNode = .SelectSingleNode(xmlDoc.DocumentElement, "DtmDevice", True, Nothing)
                    RTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.Tag) = .ReadAttribute("fdt:tag", xmlNode, Nothing, True)
                End If
            End With
        Catch ex As System.ApplicationException
            'Procedure of device identification and verification is cancelled with invalid parameter values
            result = False
            RTContext.LogErrorMessage(Me.GetType.FullName & ": " & RTContext.GetRuntimeDictionaryMessage("xml_read_error") & _
                Environment.NewLine & Environment.NewLine & ex.Message)
        Finally
            ' Keeps the counter balanced on every exit path, so InReadXML drops back to False once
            ' the outermost read ends.
            m_nParameterReadingDepth = m_nParameterReadingDepth - 1
        End Try
        Return (result)
    End Function

End Class
