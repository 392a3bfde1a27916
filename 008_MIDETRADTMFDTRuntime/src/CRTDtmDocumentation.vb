Imports System.IO
Imports System.Globalization
Imports System.Xml

''' <summary>
''' This class fills documentation XML forms with DTM, device, parameter and language values,
''' and adds a DocumentVariables tree built from the parameter list.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTDtmDocumentation

    ''' <summary>
    ''' The method walks the siblings starting at CurrentElement and recurses into directories.
    ''' Only leaf parameters are substituted, each tag being the parameter's FullName and the
    ''' value its Value. The text is passed ByRef because every replacement changes it.
    ''' </summary>
    Private Sub ReplaceDtmParameters(ByVal XMLHelpers As CRTXmlHelpers, ByRef anXmlString As String, _
                                     ByVal aParameterList As IRTParameterList, _
                                     ByVal CurrentElement As IRTParameter)

        Do While Not CurrentElement Is Nothing
            If CurrentElement.IsDirectory Then
                ReplaceDtmParameters(XMLHelpers, anXmlString, aParameterList, _
                                     aParameterList.FirstChildOf(CurrentElement))
            Else
                XMLHelpers.ReplaceXMLFormTag(anXmlString, CurrentElement.FullName, _
                                            CurrentElement.Value, True)
            End If
            CurrentElement = aParameterList.NextOf(CurrentElement)
        Loop

    End Sub

    ''' <summary>
    ''' Add document variables to the DTM instance XML doc for further reference
    ''' within other XML sections.
    ''' </summary>
    Private Function CreateDocVariables(ByVal XMLHelpers As CRTXmlHelpers, _
        ByVal aRoot As XmlNode, ByVal aRootPath As String, _
        ByVal aParameterList As IRTParameterList, _
        ByVal CurrentElement As IRTParameter) As Boolean

        ' Name space fdt as in ProtoPanel.xml, but if declared,
        ' may contain other name spaces apart from "fdt" to have
        ' AddAttribute prevent declaring additional master name spaces: 
        ' Assume name space of parent node
        ' Assume input root layer
        If aRoot Is Nothing OrElse aRoot.LocalName <> "DocumentVariables" Then
            ' A missing or differently named root gives False, and no variables are added.
            Return False
        End If

        If aRootPath Is Nothing Then aRootPath = String.Empty
        CRTParameterPath.SupplyLeadingSeparator(aRootPath)
        ' The root path always gets a leading and trailing separator, with Nothing treated as
        ' empty, so the StartsWith test below matches whole path segments.
        CRTParameterPath.SupplyTrailingSeparator(aRootPath)
        ' The URI already bound to the fdt prefix is reused, so AddAttribute does not declare
        ' the namespace again.
        Dim strFDTNameSpace As String = aRoot.GetNamespaceOfPrefix("fdt")

        Do While Not CurrentElement Is Nothing
            Dim strShortName As String = CurrentElement.FullName
            CRTParameterPath.SupplyLeadingSeparator(strShortName)
            ' Elements outside the current root path are skipped. The prefix is stripped to
            ' give the path relative to this level.
            If strShortName.StartsWith(aRootPath) Then
                strShortName = strShortName.Remove(0, aRootPath.Length)
                If CurrentElement.IsDirectory Then
                    ' If this is a directory:
                    ' Append new DocumentVariables node in aRoot, set its name attribute
                    CRTParameterPath.SupplyTrailingSeparator(strShortName)
                    Dim aNewDir As XmlElement = XMLHelpers.AddElement( _
                                                "DocumentVariables", aRoot, Nothing)
                    ' The name attribute carries the Label, not the path.
                    XMLHelpers.AddAttribute("fdt:name", CurrentElement.Label, aNewDir, strFDTNameSpace)
                    ' And add the parameters in that directory into the new node:
                    If Not CreateDocVariables(XMLHelpers, aNewDir, _
                                              CRTParameterPath.CombinePaths( _
                                                 aRootPath, strShortName), _
                                              aParameterList, _
                                              aParameterList.FirstChildOf( _
                                                 CurrentElement)) _
                    Then
                        ' The first failure stops the whole walk. Nodes added before it stay
                        ' in the document.
                        Return False
                    End If
                Else
                    ' If a parameter element
                    ' Append new DocumentVariable node in aRoot, set its name attribute
                    Dim aNewElem As XmlElement = XMLHelpers.AddElement( _
                                                "DocumentVariable", aRoot, Nothing)
                    XMLHelpers.AddAttribute("fdt:name", CurrentElement.Label, aNewElem, strFDTNameSpace)
                    ' And write the XML content to the node:
                    If Not CurrentElement.WriteToDocVariable(aNewElem) Then
                        Return False
                    End If
                End If
            End If
            CurrentElement = aParameterList.NextOf(CurrentElement)
        Loop

        ' If everything worked OK at this level:
        Return True

    End Function

    ''' <summary>
    ''' CreateXML replaces all device specific runtime dictionary references
    ''' in the supplied documentations defintion XML file, with values from
    ''' the runtime dictionary owned by the package to which the calling DTM
    ''' finally belongs too.
    ''' </summary>
    ''' <param name="RTContext">Reference to the package instance.</param>
    ''' <param name="aDocName">Name of dtm documentation definition data XML file located
    ''' at the DTM's XMLForm directory like F2000.xml.</param>
    ''' <returns>Modified documentation definition data owned by RTContext.</returns>
    Public Function CreateXML(ByVal RTContext As CRTContext, _
                              ByVal aDocName As String, _
                              ByVal aParameterList As IRTParameterList) As String

        Dim aWorkXMLString As String = String.Empty

        Try
            With RTContext.XMLHelpers

                '------------------------------------------------------------------------------
                ' Replace DTM global information 
                aWorkXMLString = .GetInstanceXMLForm(aDocName)

                'Add language information to XML
                Dim nLangId As Integer = RTContext.CurrentLanguageId
                ' This is the same language derivation as in CRTDtmFunctions.CreateXML.
                ' PrimaryLanguageId comes from the parent of a specific culture.
                .ReplaceXMLFormTag(aWorkXMLString, "LanguageId", Right(CRTConvStr.GetIntegerHexStr(nLangId), 4))
                Dim CultureInfo = New System.Globalization.CultureInfo(nLangId)
                If CultureInfo.LCID <> System.Globalization.CultureInfo.InvariantCulture.LCID _
                                            AndAlso Not CultureInfo.IsNeutralCulture Then
                    nLangId = CultureInfo.Parent.LCID
                End If
                .ReplaceXMLFormTag(aWorkXMLString, "PrimaryLanguageId", Right(CRTConvStr.GetIntegerHexStr(nLangId), 3))
                .ReplaceXMLFormTag(aWorkXMLString, "ThreeLetterISOLanguageName", CultureInfo.ThreeLetterISOLanguageName)

                .ReplaceXMLFormTag(aWorkXMLString, "XMLDataPath", .XMLFormPath)
                .ReplaceXMLFormTag(aWorkXMLString, "AppPath", .AppPath)
                .ReplaceXMLFormTag(aWorkXMLString, "DTMName", RTContext.DataModel.DtmProperty( _
                                  IRTDataModel.RTDtmPropertyKey.DtmName))
                .ReplaceXMLFormTag(aWorkXMLString, "DTMVendor", RTContext.DataModel.DtmProperty( _
                                  IRTDataModel.RTDtmPropertyKey.DtmVendor))
                .ReplaceXMLFormTag(aWorkXMLString, "DTMVersion", RTContext.DataModel.DtmProperty( _
                                  IRTDataModel.RTDtmPropertyKey.DtmVersion))
                .ReplaceXMLFormTag(aWorkXMLString, "DTMDate", RTContext.DataModel.DtmProperty( _
                                  IRTDataModel.RTDtmPropertyKey.DtmDate))
                .ReplaceXMLFormTag(aWorkXMLString, "DTMDescriptor", RTContext.DataModel.DtmProperty( _
                                  IRTDataModel.RTDtmPropertyKey.DtmDescriptor))

                Dim di As CRTDtmInit = RTContext.DtmDeviceInfo()
                .ReplaceXMLFormTag(aWorkXMLString, "ManufacturerId", di.ManufacturerId)
                .ReplaceXMLFormTag(aWorkXMLString, "DeviceTypeId", di.DeviceTypeId)
                .ReplaceXMLFormTag(aWorkXMLString, "SubDeviceType", di.SubDeviceType)
                .ReplaceXMLFormTag(aWorkXMLString, "DeviceTypeInformation", di.DeviceTypeInformation)
                .ReplaceXMLFormTag(aWorkXMLString, "ClassificationId", di.ClassificationId)

                .ReplaceXMLFormTag(aWorkXMLString, "DevName", di.DeviceName)
                .ReplaceXMLFormTag(aWorkXMLString, "DevVendor", di.DeviceVendor)
                .ReplaceXMLFormTag(aWorkXMLString, "DevVersion", di.DeviceVersion)
                .ReplaceXMLFormTag(aWorkXMLString, "DevDate", di.DeviceDate)
                .ReplaceXMLFormTag(aWorkXMLString, "DevDescriptor", di.DeviceDescriptor)
                ' The value is the date of generation, not a stored value.
                .ReplaceXMLFormTag(aWorkXMLString, "Date", Date.Today)

                Dim e As IRTDataModel.RTDeviceDataKey
                ' Every RTDeviceDataKey member becomes a tag named "DeviceData" plus the
                ' member name. Adding or renaming a member therefore adds or renames a tag the
                ' forms can use.
                For Each e In [Enum].GetValues(GetType(IRTDataModel.RTDeviceDataKey))
                    .ReplaceXMLFormTag(aWorkXMLString, _
                                       "DeviceData" & e.ToString(), RTContext.DataModel.DeviceData(e))
                Next e

                ' Parameter values are substituted in the raw text before parsing. The
                ' DocumentVariables tree below is built on the parsed DOM.
                ReplaceDtmParameters(RTContext.XmlHelpers, aWorkXMLString, _
                                     aParameterList, aParameterList.First)
                Dim aDocOut As XmlDocument = .CreateDocFromXML(aWorkXMLString)

                ' A Nothing root path makes every top-level parameter qualify. The Boolean
                ' result is ignored, so a partial tree is still returned.
                CreateDocVariables(RTContext.XmlHelpers, .SelectSingleNode( _
                                   aDocOut.DocumentElement, "DocumentVariables", False, Nothing), _
                                   Nothing, _
                                   aParameterList, aParameterList.First)

                aWorkXMLString = aDocOut.OuterXml

                ' File references are resolved before dictionary references, and both work on
                ' the serialised text.
                CRTFileResolver.ResolveFileReferences(RTContext, aWorkXMLString)
                ' A True result triggers these two tags to be substituted again, so that
                ' occurrences inside resolved dictionary text are filled in as well.
                If CRTDictResolver.ResolveDictionaryReferences(RTContext, aWorkXMLString, "DTMDocumentation") Then
                    .ReplaceXMLFormTag(aWorkXMLString, "XMLDataPath", .XMLFormPath)
                    .ReplaceXMLFormTag(aWorkXMLString, "AppPath", .AppPath)
                End If

            End With
            CreateXML = aWorkXMLString
        Catch ex As ApplicationException
            ' Only ApplicationException is turned into an empty result and a log entry. Other
            ' exceptions reach the caller.
            CreateXML = String.Empty
            RTContext.LogErrorMessage(Me.GetType().FullName & ": " & _
                                      RTContext.GetRuntimeDictionaryMessage("xml_create_error") & _
                                      System.Environment.NewLine & System.Environment.NewLine & _
                                      ex.Message)
        End Try
    End Function

End Class
