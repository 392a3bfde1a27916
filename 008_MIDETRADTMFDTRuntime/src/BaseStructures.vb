' Keeps device-type identification data for a DTM and moves it between three forms: a persisted
' property bag, XML filled in from a template form, and the DtmDeviceType elements of the DTM
' information XML. CRTDtmInit writes its fields under "DTMDeviceInfo." keys and skips values that
' count as unset. When reading them back it clears each field first, and it stores arrays as
' LBound/UBound entries plus one entry per element. CRTDtmInformation builds the DTM information
' XML from the data model and parses it into version fields and one CRTDtmInit per device type.
' GetMatchingDeviceInformation joins the two classes by searching that XML for the one device type
' whose ids and sub type equal this object's. XML helpers and error logging come from the
' CRTContext passed in, and ApplicationException failures are logged and turned into empty,
' Nothing or False results.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Xml
''' --------------------------------------------------------------------------------
''' <summary>
''' DTM initialization structure.
''' </summary>
''' --------------------------------------------------------------------------------
<ComVisible(False)> _
Public Class CRTDtmInit
    Implements IRTPersist
    ' ------------------------------------------------------------------------------
    '   Attributes (to be stored persistent)
    ' ------------------------------------------------------------------------------
    Public ManufacturerId As Integer
    ''' <summary>
    ''' A value of 0 here and in ManufacturerId counts as unset: WriteToPropBag skips it, CreateXML
    ''' passes Nothing instead, and GetMatchingDeviceInformation needs both ids nonzero before it
    ''' searches.
    ''' </summary>
    Public DeviceTypeId As Integer
    ''' <summary>
    ''' Nothing means no sub type; when matching, Nothing on either side is compared as an empty
    ''' string.
    ''' </summary>
    Public SubDeviceType As String
    Public DeviceTypeInformation As String
    Public ClassificationId As String
    Public DeviceName As String
    Public DeviceVendor As String
    Public DeviceVersion As String
    ''' <summary>
    ''' Nothing gives the default Date with Ticks = 0, which WriteToPropBag and CreateXML treat as
    ''' "no date".
    ''' </summary>
    Public DeviceDate As Date = Nothing
    Public DeviceDescriptor As String
    Public DeviceIconPath As String
    ''' <summary>
    ''' Nothing for this or BusCategories means no entries are persisted; InitNew clones these
    ''' arrays instead of sharing them.
    ''' </summary>
    Public LanguageIds() As Integer
    Public BusCategories() As String

    ''' ------------------------------------------------------------------------------
    ''' <summary>
    ''' Reads an array from the property bag.
    ''' </summary>
    ''' <param name="aPropBag">Source property bag.</param>
    ''' <param name="aName">Array name.</param>
    ''' <returns>The array or an empty one.</returns>
    ''' ------------------------------------------------------------------------------
    Private Function ReadArrayFromPropBag( _
                    ByVal aPropBag As CRTPropertyBag, _
                    ByVal aName As String _
                            ) As Object()
        ' Starts as a zero-length array, so a missing entry, an empty range or any failure returns
        ' an empty array and never Nothing.
        Dim lDeviceTypeArray() As Object = New Object() {}
        Dim lLBound, lUBound, i As Integer
        ' Keys are built as name + "." + suffix, e.g. "DTMDeviceInfo.LanguageIds.LBound",
        ' ".UBound", ".0", ".1".
        aName &= "."

        ' Any exception is swallowed. If it is raised after the ReDim, the array keeps its full
        ' length and the entries not yet read stay Nothing.
        Try
            lLBound = aPropBag.ReadProperty(aName & "LBound", 0)
            ' Default bounds 0 and -1 describe an empty array, which matches what
            ' WriteArrayToPropBag stores for Nothing or empty input.
            lUBound = aPropBag.ReadProperty(aName & "UBound", -1)
            ' Example: LBound 0 and UBound 2 give a three-element array filled from keys ".0",
            ' ".1" and ".2".
            If lLBound <= lUBound Then
                ReDim lDeviceTypeArray(lUBound - lLBound)
                ' Elements are read by zero-based offset i, while WriteArrayToPropBag keys them by
                ' the source array's own indexes; the two agree for zero-based arrays.
                For i = 0 To lUBound - lLBound
                    lDeviceTypeArray(i) = aPropBag.ReadProperty( _
                                                aName & CStr(i), Nothing)
                Next
            End If
        Catch ex As Exception
        End Try

        Return lDeviceTypeArray
    End Function

    ''' <summary>
    ''' Writes the array's bounds followed by one entry per element. A Nothing or empty array is
    ''' stored as bounds 0/-1 with no element entries.
    ''' </summary>
    Private Sub WriteArrayToPropBag(ByVal aPropBag As CRTPropertyBag, _
                            ByVal aName As String, _
                            ByVal aValues As Array)

        Dim i As Integer
        aName &= "."

        If (Not aValues Is Nothing) AndAlso (aValues.Length > 0) Then
            Dim lLBound As Integer = aValues.GetLowerBound(0)
            Dim lUBound As Integer = aValues.GetUpperBound(0)
            aPropBag.WriteProperty(aName & "LBound", lLBound)
            aPropBag.WriteProperty(aName & "UBound", lUBound)
            ' Element keys use the array's real indexes, so a zero-based array of two values
            ' writes ".0" and ".1".
            For i = lLBound To lUBound
                aPropBag.WriteProperty( _
                                aName & CStr(i), aValues.GetValue(i))
            Next
        Else
            aPropBag.WriteProperty(aName & "LBound", 0)
            aPropBag.WriteProperty(aName & "UBound", -1)
        End If

    End Sub

    ''' <summary>
    ''' Converts element by element with CType. Nothing in gives Nothing out, and an empty array
    ''' gives an empty array, since ReDim to upper bound -1 makes zero elements. A single element
    ''' that fails to convert raises a SystemException, and then the whole result is Nothing.
    ''' </summary>
    Private Function ConvertBoxedArrayToInt32Array(ByVal aBoxedArray() As Object) As Int32()
        Dim lArray() As Int32 = Nothing

        Dim i As Int32

        If Not aBoxedArray Is Nothing Then
            Try
                ReDim lArray(aBoxedArray.GetUpperBound(0))
                For i = 0 To aBoxedArray.GetUpperBound(0)
                    lArray(i) = CType(aBoxedArray.GetValue(i), Integer)
                Next
            Catch e As SystemException
                lArray = Nothing
            End Try
        End If

        ConvertBoxedArrayToInt32Array = lArray
    End Function

    ''' <summary>
    ''' Same scheme as the Int32 version; a Nothing element stays Nothing, and a SystemException on
    ''' any element discards the whole result.
    ''' </summary>
    Private Function ConvertBoxedArrayToStringArray(ByVal aBoxedArray() As Object) As String()
        Dim lArray() As String = Nothing
        Dim i As Int32

        If Not aBoxedArray Is Nothing Then
            Try
                ReDim lArray(aBoxedArray.GetUpperBound(0))
                For i = 0 To aBoxedArray.GetUpperBound(0)
                    lArray(i) = CType(aBoxedArray.GetValue(i), String)
                Next
            Catch e As SystemException
                lArray = Nothing
            End Try
        End If

        ConvertBoxedArrayToStringArray = lArray
    End Function

    ''' ------------------------------------------------------------------------------
    ''' <summary>
    ''' Initialise a new DTM init structure.
    ''' </summary>
    ''' <param name="aDtmInit">DTM init structure to copy from.</param>
    ''' ------------------------------------------------------------------------------
    Public Sub InitNew(ByVal aDtmInit As CRTDtmInit) Implements IRTPersist.InitNew
        ' Copies every field from aDtmInit; the scalar fields and strings are assigned directly.
        ManufacturerId = aDtmInit.ManufacturerId
        DeviceTypeId = aDtmInit.DeviceTypeId
        SubDeviceType = aDtmInit.SubDeviceType
        DeviceTypeInformation = aDtmInit.DeviceTypeInformation
        ClassificationId = aDtmInit.ClassificationId
        DeviceName = aDtmInit.DeviceName
        DeviceVendor = aDtmInit.DeviceVendor
        DeviceVersion = aDtmInit.DeviceVersion
        DeviceDate = aDtmInit.DeviceDate
        DeviceDescriptor = aDtmInit.DeviceDescriptor
        DeviceIconPath = aDtmInit.DeviceIconPath
        ' Arrays are cloned so that later element changes in the source array do not show up in
        ' this copy.
        If aDtmInit.LanguageIds Is Nothing Then
            LanguageIds = Nothing
        Else
            LanguageIds = CType(aDtmInit.LanguageIds.Clone, Int32())
        End If
        If aDtmInit.BusCategories Is Nothing Then
            BusCategories = Nothing
        Else
            BusCategories = CType(aDtmInit.BusCategories.Clone, String())
        End If
    End Sub

    ''' ------------------------------------------------------------------------------
    ''' <summary>
    ''' Reads the data of this object from aPropBag.
    ''' </summary>
    ''' <param name="aPropBag">Source property bag.</param>
    ''' ------------------------------------------------------------------------------
    Public Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.ReadFromPropBag
        ' With Resume Next, a read or conversion that fails is simply skipped. Each field is
        ' therefore cleared on the line before its read, so that it ends up unset instead of
        ' keeping a stale earlier value.
        On Error Resume Next
        ManufacturerId = 0
        ManufacturerId = aPropBag.ReadProperty("DTMDeviceInfo.ManufacturerId", Nothing)
        DeviceTypeId = 0
        DeviceTypeId = aPropBag.ReadProperty("DTMDeviceInfo.DeviceTypeId", Nothing)
        SubDeviceType = Nothing
        SubDeviceType = aPropBag.ReadProperty("DTMDeviceInfo.SubDeviceType", Nothing)
        DeviceTypeInformation = Nothing
        DeviceTypeInformation = aPropBag.ReadProperty("DTMDeviceInfo.DeviceTypeInformation", Nothing)
        ClassificationId = Nothing
        ClassificationId = aPropBag.ReadProperty("DTMDeviceInfo.ClassificationId", Nothing)
        DeviceName = Nothing
        DeviceName = aPropBag.ReadProperty("DTMDeviceInfo.DeviceName", Nothing)
        DeviceVendor = Nothing
        DeviceVendor = aPropBag.ReadProperty("DTMDeviceInfo.DeviceVendor", Nothing)
        DeviceVersion = Nothing
        DeviceVersion = aPropBag.ReadProperty("DTMDeviceInfo.DeviceVersion", Nothing)
        DeviceDate = Nothing
        ' Resetting to Nothing restores the zero-tick date, so a missing or unconvertible date
        ' stays "unset" for WriteToPropBag and CreateXML.
        DeviceDate = aPropBag.ReadProperty("DTMDeviceInfo.DeviceDate", Nothing)
        DeviceDescriptor = Nothing
        DeviceDescriptor = aPropBag.ReadProperty("DTMDeviceInfo.DeviceDescriptor", Nothing)
        DeviceIconPath = Nothing
        DeviceIconPath = aPropBag.ReadProperty("DTMDeviceInfo.DeviceIconPath", Nothing)
        LanguageIds = Nothing
        ' Because ReadArrayFromPropBag returns an empty array when no entries exist, an array that
        ' was Nothing when saved (and so skipped by WriteToPropBag) comes back as a zero-length
        ' array, not Nothing.
        LanguageIds = Me.ConvertBoxedArrayToInt32Array(Me.ReadArrayFromPropBag(aPropBag, "DTMDeviceInfo.LanguageIds"))
        BusCategories = Nothing
        BusCategories = Me.ConvertBoxedArrayToStringArray(Me.ReadArrayFromPropBag(aPropBag, "DTMDeviceInfo.BusCategories"))
        ' Restores normal exception handling after the tolerant reads.
        On Error GoTo 0
    End Sub

    ''' ------------------------------------------------------------------------------
    ''' <summary>
    ''' Writes all properties of the current object to aPropBag.
    ''' </summary>
    ''' <param name="aPropBag">Target property bag.</param>
    ''' ------------------------------------------------------------------------------
    Public Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.WriteToPropBag
        ' Only set values are written, so unset fields leave no key behind; ReadFromPropBag then
        ' restores them as unset because it clears every field before reading.
        If ManufacturerId <> 0 Then
            aPropBag.WriteProperty("DTMDeviceInfo.ManufacturerId", ManufacturerId)
        End If
        If DeviceTypeId <> 0 Then
            aPropBag.WriteProperty("DTMDeviceInfo.DeviceTypeId", DeviceTypeId)
        End If
        If Not SubDeviceType Is Nothing Then
            aPropBag.WriteProperty("DTMDeviceInfo.SubDeviceType", SubDeviceType)
        End If
        If Not DeviceTypeInformation Is Nothing Then
            aPropBag.WriteProperty("DTMDeviceInfo.DeviceTypeInformation", DeviceTypeInformation)
        End If
        If Not ClassificationId Is Nothing Then
            aPropBag.WriteProperty("DTMDeviceInfo.ClassificationId", ClassificationId)
        End If
        If Not DeviceName Is Nothing Then
            aPropBag.WriteProperty("DTMDeviceInfo.DeviceName", DeviceName)
        End If
        If Not DeviceVendor Is Nothing Then
            aPropBag.WriteProperty("DTMDeviceInfo.DeviceVendor", DeviceVendor)
        End If
        If Not DeviceVersion Is Nothing Then
            aPropBag.WriteProperty("DTMDeviceInfo.DeviceVersion", DeviceVersion)
        End If
        ' A zero-tick date is the default Date assigned at declaration and counts as unset.
        If DeviceDate.Ticks <> 0 Then
            aPropBag.WriteProperty("DTMDeviceInfo.DeviceDate", DeviceDate)
        End If
        If Not DeviceDescriptor Is Nothing Then
            aPropBag.WriteProperty("DTMDeviceInfo.DeviceDescriptor", DeviceDescriptor)
        End If
        If Not DeviceIconPath Is Nothing Then
            aPropBag.WriteProperty("DTMDeviceInfo.DeviceIconPath", DeviceIconPath)
        End If
        If Not LanguageIds Is Nothing Then
            WriteArrayToPropBag(aPropBag, "DTMDeviceInfo.LanguageIds", LanguageIds)
        End If
        If Not BusCategories Is Nothing Then
            WriteArrayToPropBag(aPropBag, "DTMDeviceInfo.BusCategories", BusCategories)
        End If
    End Sub

    ''' <summary>
    ''' Builds the full DTMInit XML through CreateXML, parses it and returns only the outer XML of
    ''' the fdt:DtmDeviceType element under the root. It returns an empty string if CreateXML
    ''' produced nothing or an ApplicationException is raised.
    ''' </summary>
    Public Function CreateDtmDeviceTypeElementXML(ByVal RTContext As CRTContext) As String
        CreateDtmDeviceTypeElementXML = String.Empty
        Dim lDeviceXML As String = CreateXML(RTContext)
        Dim lDoc As XmlDocument
        If lDeviceXML.Length > 0 Then
            Try
                With RTContext.XmlHelpers
                    lDoc = .CreateDocFromXML(lDeviceXML)
                    Dim lDtmDevice As XmlNode
                    lDtmDevice = .SelectSingleNode(lDoc.DocumentElement, "fdt:DtmDeviceType", True)
                    CreateDtmDeviceTypeElementXML = lDtmDevice.OuterXml
                End With
            Catch ex As ApplicationException
                RTContext.LogErrorMessage( _
                                Me.GetType.FullName & ": " & _
                                RTContext.GetRuntimeDictionaryMessage("xml_create_error") & _
                                Environment.NewLine & Environment.NewLine & _
                                ex.Message)
            End Try
        End If
    End Function

    ''' ------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets Xml string for the unique DTM.
    ''' </summary>
    ''' <param name="RTContext">Context of the DTM.</param>
    ''' <returns>Xml string.</returns>
    ''' ------------------------------------------------------------------------------
    Public Function CreateXML(ByVal RTContext As CRTContext) As String

        ' Stays empty unless every placeholder has been processed without an ApplicationException.
        CreateXML = String.Empty
        Dim lDtmInitXml As String
        Try
            With RTContext.XmlHelpers
                ' The "DTMInit" template form is fetched and then passed to each helper below, and
                ' after the last helper the string is returned.
                lDtmInitXml = .GetInstanceXMLForm("DTMInit")

                'replace all references of the composite xml:
                .ProcessXMLFormTagAttribute(lDtmInitXml, "manufacturerId", IIf(Me.ManufacturerId <> 0, Me.ManufacturerId, Nothing))
                ' Zero ids and a zero-tick date are passed as Nothing, matching the "unset"
                ' convention used by WriteToPropBag.
                .ProcessXMLFormTagAttribute(lDtmInitXml, "deviceTypeId", IIf(Me.DeviceTypeId <> 0, Me.DeviceTypeId, Nothing))
                .ProcessXMLFormTagAttribute(lDtmInitXml, "subDeviceType", Me.SubDeviceType)
                .ProcessXMLFormTagAttribute(lDtmInitXml, "deviceTypeInformation", Me.DeviceTypeInformation)
                .ProcessXMLFormTagAttribute(lDtmInitXml, "classificationId", Me.ClassificationId)
                .ReplaceXMLFormTag(lDtmInitXml, "DevName", Me.DeviceName)
                .ProcessXMLFormTagAttribute(lDtmInitXml, "DevVendor", Me.DeviceVendor)
                .ProcessXMLFormTagAttribute(lDtmInitXml, "DevVersion", Me.DeviceVersion)
                .ProcessXMLFormTagAttribute(lDtmInitXml, "DevDate", IIf(Me.DeviceDate.Ticks <> 0, Me.DeviceDate, Nothing))
                .ProcessXMLFormTagAttribute(lDtmInitXml, "DevDescriptor", Me.DeviceDescriptor)
                ' The icon path and both arrays go through the element-list helper, while the
                ' other values are handled as tag attributes or, for DevName, by tag replacement.
                .ProcessXMLFormTagElementList(lDtmInitXml, "DevIconPath", Me.DeviceIconPath)
                .ProcessXMLFormTagElementList(lDtmInitXml, "languageId", Me.LanguageIds)
                .ProcessXMLFormTagElementList(lDtmInitXml, "busCategory", Me.BusCategories)

                CreateXML = lDtmInitXml
            End With
        Catch ex As ApplicationException
            CreateXML = String.Empty
            RTContext.LogErrorMessage( _
                            Me.GetType.FullName & ": " & _
                            RTContext.GetRuntimeDictionaryMessage("xml_create_error") & _
                            Environment.NewLine & Environment.NewLine & _
                            ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns a new CRTDtmInit read from the single matching DtmDeviceType element. It returns
    ''' Nothing if either id is 0, the information XML is empty, no element matches, more than one
    ''' element matches, the element cannot be read, or an ApplicationException is raised. Me is
    ''' never modified.
    ''' </summary>
    Public Function GetMatchingDeviceInformation(ByVal RTContext As CRTContext) As CRTDtmInit

        If ManufacturerId <> 0 And DeviceTypeId <> 0 Then
            ' The information XML is rebuilt from the context's data model on every call rather
            ' than taken from a loaded CRTDtmInformation.
            Dim lDataModelInfo As New CRTDtmInformation
            Dim lInfoXml As String = lDataModelInfo.CreateXML(RTContext)
            If lInfoXml.Length <> 0 Then
                Dim lNodeList As XmlNodeList
                Dim lDtmInformation As XmlDocument
                Try
                    With RTContext.XmlHelpers
                        lDtmInformation = .CreateDocFromXML(lInfoXml)
                        ' The device types are taken only from the DtmInfo/DtmDeviceTypes path
                        ' below the document element.
                        lNodeList = .SelectNodes(lDtmInformation.DocumentElement, "DtmInfo/DtmDeviceTypes/fdt:DtmDeviceType", False)
                        If Not lNodeList Is Nothing Then
                            Dim lElementDevice As XmlNode = Nothing
                            Dim lManuIdStr As Int32
                            Dim lDevIdStr As Int32
                            For Each lDeviceElement As XmlNode In lNodeList
                                lManuIdStr = CInt(CRTConvStr.EmptyStringToNothing(.ReadAttribute("manufacturerId", lDeviceElement)))
                                lDevIdStr = CInt(CRTConvStr.EmptyStringToNothing(.ReadAttribute("deviceTypeId", lDeviceElement)))

                                ' An element matches only when both ids are equal and the sub
                                ' types are equal. A missing sub type on either side counts as an
                                ' empty string, so a Nothing SubDeviceType matches an element with
                                ' no subDeviceType attribute.
                                If lManuIdStr = Me.ManufacturerId And lDevIdStr = Me.DeviceTypeId Then
                                    Dim lDevTypeStr As String = .ReadAttribute("subDeviceType", lDeviceElement)
                                    If lDevTypeStr Is Nothing Then
                                        lDevTypeStr = String.Empty
                                    End If
                                    Dim mySubDeviceType As String = Me.SubDeviceType
                                    If mySubDeviceType Is Nothing Then
                                        mySubDeviceType = String.Empty
                                    End If
                                    If lDevTypeStr = mySubDeviceType Then
                                        ' The first match is kept. A second match exits at once
                                        ' with Nothing, so an ambiguous information file gives no
                                        ' result rather than an arbitrary one.
                                        If lElementDevice Is Nothing Then
                                            lElementDevice = lDeviceElement
                                        Else
                                            'sub device number already assigned ... Xml in DtmInfo is invalid!
                                            Exit Function
                                        End If
                                    End If
                                End If
                            Next

                            If Not lElementDevice Is Nothing Then
                                Dim lDtmInit As New CRTDtmInit
                                ' If reading the element fails, control falls through and the
                                ' function returns its default Nothing.
                                If lDtmInit.ReadFromDtmDeviceTypeElement(RTContext, lElementDevice) Then
                                    Return lDtmInit
                                End If
                            End If

                        End If
                    End With

                Catch ex As ApplicationException
                    ' After logging, the function returns its default Nothing.
                    RTContext.LogErrorMessage( _
                                    Me.GetType.FullName & ": " & _
                                    RTContext.GetRuntimeDictionaryMessage("xml_create_error") & _
                                    Environment.NewLine & Environment.NewLine & _
                                    ex.Message)
                End Try
            End If
        End If
    End Function
    ''' ------------------------------------------------------------------------------
    ''' <summary>
    ''' Populates the CRTDtmInit with data from a DtmDeviceTypeElement.
    ''' </summary>
    ''' <param name="RTContext">Context of the DTM.</param>
    ''' <param name="anElement">Element containing the data.</param>
    ''' <returns>True for success; false for failure.</returns>
    ''' ------------------------------------------------------------------------------
    Public Function ReadFromDtmDeviceTypeElement(ByVal RTContext As CRTContext, _
                                     ByVal anElement As XmlNode) As Boolean

        ' Fields are overwritten in order, so an exception midway leaves the fields before it
        ' updated while the result stays False. A Nothing element returns False and leaves every
        ' field untouched.
        ReadFromDtmDeviceTypeElement = False
        If Not anElement Is Nothing Then
            Dim lElementVersion As XmlNode
            With RTContext.XmlHelpers
                Try
                    ' The ids come from attributes of the DtmDeviceType element itself, while
                    ' name, vendor, version, date and descriptor come from its
                    ' fdt:VersionInformation child.
                    ManufacturerId = CInt(CRTConvStr.EmptyStringToNothing(.ReadAttribute("manufacturerId", anElement)))
                    DeviceTypeId = CInt(CRTConvStr.EmptyStringToNothing(.ReadAttribute("deviceTypeId", anElement)))
                    SubDeviceType = .ReadAttribute("subDeviceType", anElement)
                    DeviceTypeInformation = .ReadAttribute("deviceTypeInformation", anElement)
                    ClassificationId = .ReadAttribute("classificationId", anElement)

                    lElementVersion = .SelectSingleNode(anElement, "fdt:VersionInformation")
                    DeviceName = .ReadAttribute("name", lElementVersion)
                    DeviceVendor = .ReadAttribute("vendor", lElementVersion)
                    DeviceVersion = .ReadAttribute("version", lElementVersion)
                    DeviceDate = CRTConvStr.EmptyStringToNothing(.ReadAttribute("date", lElementVersion))
                    DeviceDescriptor = .ReadAttribute("descriptor", lElementVersion)

                    ' Language ids are the languageId attributes of every
                    ' SupportedLanguages/LanguageId child, converted to Int32. If any value fails
                    ' to convert, LanguageIds becomes Nothing.
                    LanguageIds = Me.ConvertBoxedArrayToInt32Array(.ReadAttributeArray("languageId", .SelectNodes(anElement, "fdt:SupportedLanguages/fdt:LanguageId"), _
                                                                      Nothing))
                    BusCategories = .ReadAttributeArray("busCategory", .SelectNodes(anElement, "fdt:BusCategories/fdt:BusCategory"), _
                                                                      Nothing)

                    ' The variable is reused for the fdt:DeviceIcon child, whose path attribute
                    ' gives DeviceIconPath.
                    lElementVersion = .SelectSingleNode(anElement, "fdt:DeviceIcon")
                    DeviceIconPath = .ReadAttribute("path", lElementVersion)

                    ' True is set only after every attribute above has been read without an
                    ' ApplicationException.
                    ReadFromDtmDeviceTypeElement = True
                Catch ex As ApplicationException
                    RTContext.LogErrorMessage( _
                                    Me.GetType.FullName & ": " & _
                                    RTContext.GetRuntimeDictionaryMessage("xml_read_error") & _
                                    Environment.NewLine & Environment.NewLine & _
                                    ex.Message)
                End Try
            End With
        End If

    End Function

    ''' ------------------------------------------------------------------------------
    ''' <summary>
    ''' Deserializes xmlString into this object.
    ''' </summary>
    ''' <param name="xmlString">Xml string to read from.</param>
    ''' <param name="RTContext">Context of the DTM.</param>
    ''' <returns>True for success; false for failure.</returns>
    ''' ------------------------------------------------------------------------------
    Public Function ReadXML(ByVal xmlString As String, ByVal RTContext As CRTContext) As Boolean
        ' Parses xmlString, finds fdt:DtmDeviceType below the root element and fills this object
        ' through ReadFromDtmDeviceTypeElement. That method logs its own read errors, while parse
        ' errors are logged here.
        ReadXML = False

        Try
            With RTContext.XmlHelpers
                Dim lDoc As XmlDocument = .CreateDocFromXML(xmlString)
                ReadXML = Me.ReadFromDtmDeviceTypeElement(RTContext, .SelectSingleNode(lDoc.DocumentElement, "fdt:DtmDeviceType", True))
            End With

        Catch ex As ApplicationException
            'error reading xml
            ReadXML = False
            RTContext.LogErrorMessage( _
                            Me.GetType.FullName & ": " & _
                            RTContext.GetRuntimeDictionaryMessage("xml_read_error") & _
                            Environment.NewLine & Environment.NewLine & _
                            ex.Message)
        End Try

    End Function

End Class


''' ----------------------------------------------------------------------------
''' <summary>
''' Reads DTM information file.
''' </summary>
''' ----------------------------------------------------------------------------
<ComVisible(False)> _
Public Class CRTDtmInformation
    ''' <summary>
    ''' All fields stay Nothing, or the default Date, until LoadDtmInformation succeeds; the
    ''' read-only properties below expose them.
    ''' </summary>
    Private m_DtmName As String = Nothing
    Private m_DtmVendor As String = Nothing
    Private m_DtmVersion As String = Nothing
    Private m_DtmDate As Date = Nothing
    Private m_DtmDescriptor As String = Nothing
    ''' <summary>
    ''' Holds one CRTDtmInit per DtmDeviceType element found by LoadDtmInformation.
    ''' </summary>
    Private m_DtmDeviceTypes() As CRTDtmInit = Nothing

    ''' ------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets Xml string for the unique DTM.
    ''' </summary>
    ''' <param name="RTContext">Context of the DTM.</param>
    ''' <returns>Xml string.</returns>
    ''' ------------------------------------------------------------------------------
    Public Function CreateXML(ByVal RTContext As CRTContext) As String

        ' Fills the "DTMInformation" template with the DTM properties from the data model and the
        ' XML form and application paths. It then resolves file references and after that
        ' dictionary references, in that order, and returns an empty string on an
        ' ApplicationException.
        CreateXML = String.Empty
        Dim lDataInfoXml As String
        Try
            With RTContext.XmlHelpers
                lDataInfoXml = .GetInstanceXMLForm("DTMInformation")

                'replace all references of the composite xml ...
                .ReplaceXMLFormTag(lDataInfoXml, "DTMName", RTContext.DataModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.DtmName))
                .ReplaceXMLFormTag(lDataInfoXml, "DTMVendor", RTContext.DataModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.DtmVendor))
                .ReplaceXMLFormTag(lDataInfoXml, "DTMVersion", RTContext.DataModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.DtmVersion))
                .ReplaceXMLFormTag(lDataInfoXml, "DTMDate", RTContext.DataModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.DtmDate))
                .ReplaceXMLFormTag(lDataInfoXml, "DTMDescriptor", RTContext.DataModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.DtmDescriptor))
                .ReplaceXMLFormTag(lDataInfoXml, "XMLDataPath", .XMLFormPath)
                .ReplaceXMLFormTag(lDataInfoXml, "AppPath", .AppPath)
                CRTFileResolver.ResolveFileReferences(RTContext, lDataInfoXml)
                CRTDictResolver.ResolveDictionaryReferences(RTContext, lDataInfoXml, "DTMInformation")
                'return string ...
                CreateXML = lDataInfoXml
            End With

        Catch ex As ApplicationException
            CreateXML = String.Empty
            RTContext.LogErrorMessage( _
                            Me.GetType.FullName & ": " & _
                            RTContext.GetRuntimeDictionaryMessage("xml_create_error") & _
                            Environment.NewLine & Environment.NewLine & _
                            ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Builds the information XML with CreateXML and parses its version data and device types into
    ''' the fields. It returns False when the XML is empty or an ApplicationException is raised, and
    ''' in that case the fields may already be partly overwritten.
    ''' </summary>
    Public Function LoadDtmInformation(ByVal aRTContext As CRTContext) As Boolean
        LoadDtmInformation = False

        Try
            Dim lInfoXml As String = CreateXML(aRTContext)

            If lInfoXml <> "" Then
                Dim lElementVersion As XmlNode
                Dim lElementDtmInfo As XmlNode
                Dim lDeviceTypeNodes As XmlNodeList

                Dim lDtmInformationDoc As XmlDocument
                With aRTContext.XmlHelpers
                    lDtmInformationDoc = .CreateDocFromXML(lInfoXml)
                    lElementDtmInfo = .SelectSingleNode(lDtmInformationDoc.DocumentElement, "DtmInfo", True)
                    lElementVersion = .SelectSingleNode(lElementDtmInfo, "fdt:VersionInformation", True)
                    m_DtmName = .ReadAttribute("name", lElementVersion, , True)
                    m_DtmVendor = .ReadAttribute("vendor", lElementVersion)
                    m_DtmVersion = .ReadAttribute("version", lElementVersion)
                    m_DtmDate = CRTConvStr.EmptyStringToNothing(.ReadAttribute("date", lElementVersion))
                    m_DtmDescriptor = .ReadAttribute("descriptor", lElementVersion)

                    'Get Device Types
                    lDeviceTypeNodes = .SelectNodes(lElementDtmInfo, ".//fdt:DtmDeviceType", True)
                    ' Zero nodes give ReDim(-1), which is an empty array, so after a successful
                    ' load DtmDeviceTypes is never Nothing. For example, three nodes fill indexes
                    ' 0 to 2.
                    ReDim m_DtmDeviceTypes(lDeviceTypeNodes.Count - 1)
                    For index As Int32 = 0 To lDeviceTypeNodes.Count - 1
                        m_DtmDeviceTypes(index) = New CRTDtmInit
                        ' The Boolean result is ignored, so an element that fails to read still
                        ' occupies its slot with whatever fields were read before the failure.
                        m_DtmDeviceTypes(index).ReadFromDtmDeviceTypeElement(aRTContext, lDeviceTypeNodes.Item(index))
                    Next

                    LoadDtmInformation = True
                End With
            End If

        Catch ex As ApplicationException
            'error reading xml-file --> file not available
            LoadDtmInformation = False
            aRTContext.LogErrorMessage( _
                            Me.GetType.FullName & ": " & _
                            aRTContext.GetRuntimeDictionaryMessage("xml_read_error") & _
                            Environment.NewLine & Environment.NewLine & _
                            ex.Message)

        End Try

    End Function
    ''' <summary>
    ''' This and the other properties return the values from the last successful LoadDtmInformation,
    ''' or Nothing / the default Date before it.
    ''' </summary>
    Public ReadOnly Property DtmName() As String
        Get
            Return m_DtmName
        End Get
    End Property
    Public ReadOnly Property DtmVendor() As String
        Get
            Return m_DtmVendor
        End Get
    End Property

    Public ReadOnly Property DtmVersion() As String
        Get
            Return m_DtmVersion
        End Get
    End Property

    Public ReadOnly Property DtmDate() As Date
        Get
            Return m_DtmDate
        End Get
    End Property

    Public ReadOnly Property DtmDescriptor() As String
        Get
            Return m_DtmDescriptor
        End Get
    End Property
    ''' <summary>
    ''' Returns the stored array itself, so changes to its elements affect this object's data.
    ''' </summary>
    Public ReadOnly Property DtmDeviceTypes() As CRTDtmInit()
        Get
            Return m_DtmDeviceTypes
        End Get
    End Property

End Class
