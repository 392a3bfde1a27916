Imports System.IO
Imports System.Drawing
Imports System.Xml

''' <summary>
''' CRTDtmFunctions encapsulates maintains function status.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTDtmFunctions

#Region "RTFunction filter interface"

    ''' <summary>
    '''   Function status flags
    ''' </summary>
    Public Enum RTFunctionStatusFlags
        ''' <summary>
        ''' Each member is a single bit so members can be ORed together. CreateXML turns each
        ''' bit into its own "1"/"0" attribute on the Status element.
        ''' </summary>
        fsfNone = &H0&
        fsfToggle = &H1&
        fsfChecked = &H2&
        fsfEnabled = &H4&
        fsfHidden = &H8&
        fsfSeparator = &H10&
    End Enum

    ''' <summary>
    '''  This class provides functionality to easily maintain a persistent collection 
    '''  of function status filters. Setting a function state filter causes
    '''  the DTM interface to explicitely set or remove the specified function state flags 
    '''  when the function is created through CRTdtmFunctions.CreateXML within the 
    '''  specified DTM operation phase.
    ''' </summary>
    Public Class CRTFunctionFilter
        ''' <summary>
        ''' When True, CreateXML deletes the whole function element and ignores nStatusFlags.
        ''' </summary>
        Public bRemove As Boolean = False
        ''' <summary>
        ''' With the default flags a filter sets toggle to "1" and checked, enabled, hidden and
        ''' separator to "0". A default filter therefore disables the function.
        ''' </summary>
        Public nStatusFlags As RTFunctionStatusFlags = RTFunctionStatusFlags.fsfToggle
    End Class

    ''' <summary>
    ''' This is the enumerated function filter delegate type.
    ''' A delegate of this type may be assigned as property to CRTDtmFunctions, to
    ''' dynamically decide which function status settings shall be used for a DTM operation
    ''' phase.
    ''' </summary>
    ''' <param name="aOpPhase">DTM operation phase</param>
    ''' <param name="aFunctionName">Name of the function node</param>
    ''' <param name="aFunctionNode">The regarding function node being processed.</param>
    ''' <returns>Function status filter to be applied for the specified function node or Nothing
    ''' if no filter to be applied or constant filtering is to be applied.</returns>
    Public Delegate Function DEnumeratedFunctionFilter(
                ByVal aOpPhase As CRTOperationPhase.RTDtmOperationPhase, _
                ByVal aFunctionName As String, _
                ByVal aFunctionNode As XmlElement) As CRTFunctionFilter

#End Region

#Region "Global function information"

    ''' <summary>
    ''' This class provides information upon a specific function found in XML.
    ''' Instances of this class are cached in CRTDtmFunctions. A CRTFunctionInfo instance
    ''' for a specific function is created and cached at its first occurence in any
    ''' documentation or parameters forming the device type description. That is, to cache
    ''' the properties of all DTM functions, you need to generate all DTM documentations 
    ''' and parameters known by the runtime. 
    ''' CAUTION: The FunctionId used as a key to access CRTFunctionInfo instances is not 
    ''' necessarily distinct across different applications. A specific FunctionId can be
    ''' associated with multiple function names, provided that the application Ids of all 
    ''' associated functions are disjoint!
    ''' If the Name property provided by DEnumeratedFunctionFilter is not sufficient to
    ''' decide about further function properties, the FunctionInfo instances can be used to
    ''' distinguish enumerated functions within one application Id.
    ''' </summary>
    Public Class CRTFunctionInfo
        ''' <summary>
        ''' Name of the function specified in XML.
        ''' </summary>
        Public Name As String

        ''' <summary>
        ''' FunctionId specified in XML.
        ''' </summary>
        ''' <remarks>Should be unique across the DTM.</remarks>
        Public FunctionId As Integer

        ''' <summary>
        ''' Application Id specified in XML.
        ''' </summary>
        Public ApplicationId As CRTFunctionCall.RTFdtApplicationId

        ''' <summary>
        ''' True if the function is predefined.
        ''' </summary>
        Public IsStandard As Boolean

        ''' <summary>
        ''' Defines whether the function is printable.
        ''' </summary>
        Public Printable As Boolean

        ''' <summary>
        ''' Defines whether the function is resizable.
        ''' </summary>
        Public Resizable As Boolean

        ''' <summary>
        ''' Defines whether the DTM function provides any kind of GUI.
        ''' </summary>
        Public HasGui As Boolean
    End Class

#End Region

#Region "Private data members"

    ''' <summary>
    ''' Holds the registered function status filters
    ''' Key:    Function name + "::" + DTM operation phase
    ''' Value:  CRTFunctionFilter objects
    ''' </summary>
    Private m_Filters As New Collections.Hashtable

    ''' <summary>
    ''' Hold the cached CRTFunctionInfo instances. CRTFunctionInfo instances
    ''' are created at the first reference to a DTM function, and maintained
    ''' as long as existing a strong reference to the CRTdtmFunctions instance.
    ''' Key:    FunctionId
    ''' Value:  CRTFunctionInfo object
    ''' </summary>
    Private m_Functions As New Collections.Hashtable

    ''' <summary>
    ''' This member holds an user defined delegate of type DEnumeratedFunctionFilter,
    ''' which may be adopted to provide customized function filtering.
    ''' </summary>
    Private m_EnumeratedFunctionFilterDelegate As DEnumeratedFunctionFilter = Nothing

#End Region

#Region "Helpers"

    ''' <summary>
    ''' Build the hash key from function name and DTM operation phase.
    ''' </summary>
    ''' <param name="nOpPhase">DTM operation phase</param>
    ''' <param name="aFunctionName">Name of function.</param>
    ''' <returns>A string consisting of the combined function name and operation phase.</returns>
    Protected Function BuildFunctionFilterKey( _
                    ByVal nOpPhase As Integer, _
                    ByVal aFunctionName As String) As String

        ' The phase is appended as its integer value. For example, function "Setup" in phase 4
        ' gives the key "Setup::4". SetFunctionFilter and RemoveFunctionFilter store one key
        ' per single phase bit, while CreateXML looks up the phase value exactly as passed in.
        Return aFunctionName & "::" & nOpPhase

    End Function

#End Region

#Region "Public functions"

    ''' <summary>
    ''' CreateXML replaces all device specific runtime dictionary references
    ''' in the supplied FDTFunction defintion XML file, with values from
    ''' the runtime dictionary owned by the package to which the calling DTM
    ''' finally belongs too.
    ''' </summary>
    ''' <param name="RTContext">Reference to the package instance.</param>
    ''' <param name="aDocName">Name of FDT function definition data XML file located
    ''' at the DTM's XMLForm directory like F2000.xml.</param>
    ''' <returns>Modified FDT function definition data owned by DTM.</returns>
    Public Function CreateXML(ByVal RTContext As CRTContext, _
                              ByVal aDocName As String, _
                              ByVal aOpPhase As CRTOperationPhase.RTDtmOperationPhase) As String

        Dim aWorkXMLString As String = String.Empty
        Try

            ' Only ApplicationException is caught below. A Nothing context, an unknown LCID or a
            ' non-numeric functionId all raise other exception
            ' types, and these reach the caller.
            With RTContext.XMLHelpers

                '------------------------------------------------------------------------------
                ' Replace DTM global information 
                aWorkXMLString = .GetInstanceXMLForm(aDocName, True)

                'Add language information to XML
                Dim nLangId As Integer = RTContext.CurrentLanguageId
                ' Right keeps only the last four characters of the hex text. An LCID fits in
                ' four hex digits, for example 1031 is 407 in hex.
                .ReplaceXMLFormTag(aWorkXMLString, "LanguageId", Right(CRTConvStr.GetIntegerHexStr(nLangId), 4), True)
                ' A specific culture is replaced below by its parent so that the primary
                ' language is used. For example, de-DE (1031) has the parent de (7). The
                ' invariant culture and neutral cultures keep their own LCID.
                Dim CultureInfo = New System.Globalization.CultureInfo(nLangId)
                If CultureInfo.LCID <> System.Globalization.CultureInfo.InvariantCulture.LCID _
                                            AndAlso Not CultureInfo.IsNeutralCulture Then
                    nLangId = CultureInfo.Parent.LCID
                End If
                ' Right keeps only the last three characters of the parent's hex LCID.
                .ReplaceXMLFormTag(aWorkXMLString, "PrimaryLanguageId", Right(CRTConvStr.GetIntegerHexStr(nLangId), 3), True)
                ' This takes the three-letter name from the culture built from the original
                ' LCID, not from the parent.
                .ReplaceXMLFormTag(aWorkXMLString, "ThreeLetterISOLanguageName", CultureInfo.ThreeLetterISOLanguageName, True)

                .ReplaceXMLFormTag(aWorkXMLString, "XMLDataPath", .XMLFormPath, True)
                .ReplaceXMLFormTag(aWorkXMLString, "AppPath", .AppPath, True)

                ' Replace runtime dictionary references
                CRTDictResolver.ResolveDictionaryReferences(RTContext, aWorkXMLString, "DTMFunctions")

                ' All substitutions must be finished before parsing. The function cache is
                ' kept across calls, so GetCachedFunctionInfo reflects every document
                ' built by CreateXML.
                Dim aDocOut As XmlDocument = .CreateDocFromXML(aWorkXMLString)

                ' Fill the FunctionInfo hash 

                ' Apply user defined function filters, if any:
                Dim aStatusNodes As XmlNodeList = .SelectNodes(aDocOut.DocumentElement, _
                  "Functions//Status", False, Nothing)
                ' Every Status element under Functions, at any depth, is treated as belonging
                ' to its direct parent element.
                For Each aStatusNode As XmlElement In aStatusNodes.Cast(Of XmlElement)().ToArray()

                    Dim aFunctionNode As XmlElement = CType(aStatusNode.ParentNode, XmlElement)
                    Dim sFunctionId As String = aFunctionNode.GetAttribute("functionId")
                    ' GetAttribute matches the qualified name, so the prefix must literally be
                    ' "fdt". A missing attribute yields an empty string.
                    Dim sName As String = aFunctionNode.GetAttribute("fdt:name")
                    ' A function that lacks a name or an id is neither cached nor filtered.
                    ' Its Status is left as written in the file.
                    If sName.Length > 0 And sFunctionId.Length > 0 Then

                        ' Update FunctionInfo hash, if name and id nonempty only
                        Dim aFunctionInfo As New CRTFunctionInfo
                        With aFunctionInfo
                            .Name = sName
                            ' CInt throws InvalidCastException for non-numeric text, and that
                            ' exception is not handled by the catch below.
                            .FunctionId = CInt(sFunctionId)
                            ' This is the starting value for the OR accumulation below.
                            .ApplicationId = CRTFunctionCall.RTFdtApplicationId.faiNone
                            ' Name is the qualified name, so only an element written without a
                            ' prefix as StandardFunction counts as standard.
                            .IsStandard = (aFunctionNode.Name = "StandardFunction")

                            Dim nodeIdIter As XmlNode
                            If .IsStandard Then
                                Dim sPrintable As String = _
                                    aFunctionNode.GetAttribute("printableStandardFunction")
                                ' For standard functions, anything other than "0", including a
                                ' missing attribute, means True. Standard functions always
                                ' report a GUI.
                                .Printable = (sPrintable <> "0")
                                Dim sResizable As String = _
                                    aFunctionNode.GetAttribute("resizableStandardFunction")
                                .Resizable = (sResizable <> "0")
                                .HasGui = True
                            Else
                                Dim sPrintable As String = aFunctionNode.GetAttribute("printable")
                                ' For other functions only "1" means True, so a missing
                                ' attribute means False.
                                .Printable = (sPrintable = "1")
                                Dim sResizable As String = aFunctionNode.GetAttribute("resizable")
                                .Resizable = (sResizable = "1")
                                Dim sHasGUI As String = aFunctionNode.GetAttribute("hasGUI")
                                .HasGui = (sHasGUI = "1")
                            End If

                            ' Traverse function node for application Id specifications and
                            ' combine all application Ids found here.
                            For Each nodeIdIter In aFunctionNode.SelectNodes( _
                                      ".//*[@applicationId]/@applicationId")
                                ' The ids on all descendant elements are ORed together, so the
                                ' result is the union of every application the function
                                ' declares.
                                .ApplicationId = .ApplicationId Or _
                                                 CRTFunctionCall.DecodeApplicationID( _
                                                    CType(nodeIdIter, XmlAttribute).Value)
                            Next
                        End With
                        ' A functionId is cached at its first occurrence only.
                        If Not m_Functions.ContainsKey(aFunctionInfo.FunctionId) Then
                            m_Functions.Add(aFunctionInfo.FunctionId, aFunctionInfo)
                        End If

                        ' Note, that a renaming filter newName would cause a dictionary
                        ' resolve issue, if any enumerated function filter name decision
                        ' depends on the new name. In this case, the new name has to be build
                        ' up by the user defined EnumeratedFunctionFilter handler itself.

                        Dim CurrentFilter As CRTFunctionFilter = Nothing
                        ' The delegate takes precedence. The registered filter is consulted
                        ' only when the delegate returns Nothing.
                        If m_EnumeratedFunctionFilterDelegate IsNot Nothing Then
                            CurrentFilter = m_EnumeratedFunctionFilterDelegate( _
                              aOpPhase, sName, aFunctionNode)
                        End If
                        ' Try finding filter by function name
                        If CurrentFilter Is Nothing Then
                            ' Hashtable.Item returns Nothing for an unknown key, which means
                            ' no filter applies.
                            CurrentFilter = CType(m_Filters.Item(BuildFunctionFilterKey(aOpPhase, sName)), _
                                                  CRTFunctionFilter)
                        End If

                        If CurrentFilter IsNot Nothing Then
                            If CurrentFilter.bRemove Then
                                ' Removing the function element also removes its Status
                                ' element and every nested element.
                                aFunctionNode.ParentNode.RemoveChild(aFunctionNode)
                            Else
                                ' A filter overwrites all five attributes. Any flag that is
                                ' not set becomes "0", so a filter cannot leave an attribute
                                ' as it stood in the file.
                                aStatusNode.SetAttribute("toggle", _
                                                         IIf(((CurrentFilter.nStatusFlags And _
                                                               RTFunctionStatusFlags.fsfToggle) <> 0), _
                                                             "1", "0"))
                                aStatusNode.SetAttribute("checked", _
                                                         IIf(((CurrentFilter.nStatusFlags And _
                                                               RTFunctionStatusFlags.fsfChecked) <> 0), _
                                                             "1", "0"))
                                aStatusNode.SetAttribute("enabled", _
                                                         IIf(((CurrentFilter.nStatusFlags And _
                                                               RTFunctionStatusFlags.fsfEnabled) <> 0), _
                                                             "1", "0"))
                                aStatusNode.SetAttribute("hidden", _
                                                         IIf(((CurrentFilter.nStatusFlags And _
                                                               RTFunctionStatusFlags.fsfHidden) <> 0), _
                                                             "1", "0"))
                                aStatusNode.SetAttribute("separator", _
                                                         IIf(((CurrentFilter.nStatusFlags And _
                                                               RTFunctionStatusFlags.fsfSeparator) <> 0), _
                                                             "1", "0"))
                            End If
                        End If

                    End If

                Next

                ' The filtered DOM is serialised again, including any removed nodes and
                ' rewritten Status attributes.
                aWorkXMLString = aDocOut.OuterXml
            End With
            CreateXML = aWorkXMLString
        Catch ex As ApplicationException
            ' An ApplicationException yields an empty string and a log entry, never a partial
            ' document.
            CreateXML = String.Empty
            RTContext.LogErrorMessage(Me.GetType().FullName & ": " & _
                                      RTContext.GetRuntimeDictionaryMessage("xml_create_error") & _
                                      System.Environment.NewLine & System.Environment.NewLine & _
                                      ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Removes a previously set function filter.
    ''' </summary>
    ''' <param name="aFunctionName">The name of the function, as specified in XML.</param>
    ''' <param name="aOpPhaseSet">Operation phases, for which the function filter shall be removed.</param>
    Public Sub RemoveFunctionFilter(ByVal aFunctionName As String, _
                                    Optional ByVal aOpPhaseSet As CRTOperationPhase.RTDtmOperationPhase _
                                                        = CRTOperationPhase.RTDtmOperationPhase.dopFilterAll)

        Dim nBitMask, nPhaseMask As Integer
        nPhaseMask = aOpPhaseSet
        ' The loop walks the bits 1, 2, 4 and so on up to the mask. For example, mask 5
        ' removes the keys for phases 1 and 4. A zero or negative mask removes nothing.
        nBitMask = 1
        Do While nBitMask <= nPhaseMask
            If (nBitMask And nPhaseMask) <> 0 Then
                Try
                    m_Filters.Remove(BuildFunctionFilterKey(nBitMask, aFunctionName))
                Catch
                End Try
            End If
            nBitMask *= 2
        Loop
    End Sub

    ''' <summary>
    ''' Sets the function filter for specific operation phases. An already set filter
    ''' is silently overwritten.
    ''' </summary>
    ''' <param name="aFunctionName">The name of the function, as specified in XML.</param>
    ''' <param name="aStatusFlags">Function status flags to be applied.</param>
    ''' <param name="aRemove">True to remove the function node.</param>
    ''' <param name="aOpPhaseSet">Operation phases, for which the function filter shall be applied.</param>
    Public Sub SetFunctionFilter(ByVal aFunctionName As String, _
                                 ByVal aStatusFlags As RTFunctionStatusFlags, ByVal aRemove As Boolean, _
                                 Optional ByVal aOpPhaseSet As CRTOperationPhase.RTDtmOperationPhase _
                                                        = CRTOperationPhase.RTDtmOperationPhase.dopFilterAll)

        ' One new filter instance is created per call and stored under every selected phase
        ' key. Filters from earlier calls are never modified.
        Dim aFunctionFilter As New CRTFunctionFilter
        With aFunctionFilter
            .nStatusFlags = aStatusFlags
            .bRemove = aRemove
        End With

        Dim nBitMask, nPhaseMask As Integer
        nPhaseMask = aOpPhaseSet
        nBitMask = 1
        Do While nBitMask <= nPhaseMask
            If (nBitMask And nPhaseMask) <> 0 Then
                ' Assigning through Item adds a new key or replaces an existing one, so a
                ' repeated call overwrites the earlier filter without raising an error.
                m_Filters.Item(BuildFunctionFilterKey(nBitMask, aFunctionName)) = aFunctionFilter
            End If
            nBitMask *= 2
        Loop

    End Sub

    ''' <summary>
    ''' Returns the CRTFunctionInfo object cached for a given FunctionId or Nothing
    ''' if none available.
    ''' </summary>
    ''' <param name="aFunctionId">FunctionId to look up the CRTFunctionInfo object for.</param>
    ''' <returns>The CRTFunctionInfo object cached for aFunctionId or Nothing if none available.</returns>
    Public Function GetCachedFunctionInfo(ByVal aFunctionId As Integer) As CRTFunctionInfo
        ' This returns Nothing when the id was not part of any document built by
        ' CreateXML.
        Return CType(m_Functions.Item(aFunctionId), CRTFunctionInfo)
    End Function

#End Region

#Region "Public Property"

    ''' <summary>
    ''' Setting this property to a user defined handler of type DEnumeratedFunctionFilter
    ''' allows dynamic function status decisions for transient function states, without
    ''' need of explicitely registering persistent function filters with SetFunctionFilter.
    ''' If EnumeratedFunctionFilter and persistent function filters are applied for 
    ''' the same DTM operation phase and function node, the persistent function filter prevails,
    ''' if EnumeratedFunctionFilter returns NULL.
    ''' </summary>
    Public Property EnumeratedFunctionFilter As DEnumeratedFunctionFilter
        Get
            Return m_EnumeratedFunctionFilterDelegate
        End Get
        Set(ByVal aDelegate As DEnumeratedFunctionFilter)
            ' Setting Nothing leaves only the filters registered through SetFunctionFilter in
            ' effect.
            m_EnumeratedFunctionFilterDelegate = aDelegate
        End Set
    End Property

#End Region

End Class
