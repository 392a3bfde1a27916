Imports System.Xml
Imports System.Xml.Schema
Imports System.Text
Imports System.Globalization
Imports System.IO
Imports System.Reflection

'===============================================================================
'Helper functions dealing with XML-documents.
'
'Input:  None
'Output: -
'
'===============================================================================
<System.Runtime.InteropServices.ComVisible(False)>
Public Class CRTXmlHelpers

  'Specific exception class for all XML related errors.
  '-----------------------------------------------------
  Public Class CRTXmlException
    Inherits System.ApplicationException
  
    Public Sub New(ByVal aMessage As String)
    
      MyBase.New(aMessage)
    End Sub

    Public Sub New(ByVal aMessage As String, ByVal aInnerException As Exception)

      MyBase.New(aMessage, aInnerException)
    End Sub

    ''' <summary>
    ''' With an inner exception, the text is this message, a blank line, "Detail:", then the inner
    ''' message. Deeper inner exceptions are not included.
    ''' </summary>
    Public Overrides ReadOnly Property Message() As String
      Get
        If (Me.InnerException Is Nothing) Then
          Return MyBase.Message
        Else
          Return MyBase.Message & System.Environment.NewLine & _
          System.Environment.NewLine & "Detail:" & System.Environment.NewLine & _
          Me.InnerException.Message
        End If
      End Get
    End Property
  End Class


  'Specific xml resolver class for XML Schema files management
  'Note: We need to override the original XmlResolver in order to collect additional schemas.
  ' The ResolveUri method is a fine place to register additional schemas.
  '---------------------------------------------------------------------------------------------
  Private Class CRTXmlResolver
    Inherits XmlUrlResolver

    ''' <summary>
    ''' Resolved schemas are added to this helper's cache and are looked up in its SchemaPath.
    ''' </summary>
    Private m_XmlHelpers As CRTXmlHelpers

    Public Sub New(ByVal aXmlHelpers As CRTXmlHelpers)
      m_XmlHelpers = aXmlHelpers
    End Sub

    ''' <summary>
    ''' Only bare file names (no directory part) get special handling. A schema is recognized by a
    ''' name without extension ending in "schema" in any case, e.g. "DTMInitSchema.xml".
    ''' </summary>
    Public Overrides Function ResolveUri(ByVal baseUri As System.Uri, ByVal relativeUri As String) As System.Uri
      Dim theUri As System.Uri = Nothing

      'Relative URIs, check if the file exists
      If Path.GetFileName(relativeUri) = relativeUri Then

        'Detect Schema imports and add missing schema files if not yet listed in the cache.
        Dim bIsSchema As Boolean = Path.GetFileNameWithoutExtension(relativeUri).ToLower().EndsWith("schema")

        ' A document read from a string has no base URI, so the sibling check is skipped and the
        ' shared schema directory is tried.
        If Not (baseUri Is Nothing) AndAlso File.Exists(Path.Combine(Path.GetDirectoryName(baseUri.LocalPath), relativeUri)) Then

          ' Sibling schemas are cached only when the referring document lives in SchemaPath
          ' itself. The directory gets a trailing separator to match SchemaPath's form, and the
          ' comparison ignores case.
          If bIsSchema AndAlso _
            String.Compare(CompleteDirectoryString(Path.GetDirectoryName(baseUri.LocalPath)), m_XmlHelpers.SchemaPath, True) = 0 Then

            m_XmlHelpers.AddSchema(relativeUri)
          End If

          theUri = MyBase.ResolveUri(baseUri, relativeUri)

        Else

          'Use the schema path files if available (shared directory)
          If m_XmlHelpers.SchemaPath.Length > 0 AndAlso File.Exists(m_XmlHelpers.SchemaPath & relativeUri) Then

            ' Plain concatenation works because SchemaPath always ends in a separator once it is
            ' set. A schema found here resolves to the shared copy wherever the referring document
            ' is.
            If bIsSchema Then
              m_XmlHelpers.AddSchema(relativeUri)
            End If

            theUri = New System.Uri(m_XmlHelpers.SchemaPath & relativeUri)

          Else

            'Leave the rest untouched.
            theUri = MyBase.ResolveUri(baseUri, relativeUri)
          End If
        End If

      Else
        'Leave the rest untouched.
        theUri = MyBase.ResolveUri(baseUri, relativeUri)
      End If

      Return theUri
    End Function
  End Class


  'Declarations
  '-------------

  'XPath separator for multi-level XPath expressions
  Private Const XPATH_ELEMENT_SEPARATOR As Char = "/"c

  'Namespace separators used in XPath expressions
  Private Const NAMESPACE_PREFIX_SEPARATOR As Char = ":"c

  'Default namespace prefix
  'Note:
  'The XPath needs a prefix in order to work.
  'The prefix applies also for the default namespace "xmlns=".
  Private Const DEFAULT_NAMESPACE_PREFIX As [String] = "my"

  'The URI prefix used in the schema cache.
  Private Const URI_PREFIX As [String] = "x-schema:"

  'Sub directory below the application directory containing data files
  Private Const XMLDATA_SUBDIR As [String] = "XMLData"

  'Files containing common schema definition files included in the FDT namespace
  '(load them with additional schemas while initializing)
  Private COMMON_SCHEMA_FILES As String() = New [String]() {"FDTDataTypesSchema.xml", _
                                                            "FDTApplicationIdSchema.xml", _
                                                            "FDTOperationPhaseSchema.xml", _
                                                            "FDTUserInformationSchema.xml", _
                                                            "FDTUserMessageSchema.xml", _
                                                            "FDTBasicChannelParameterSchema.xml", _
                                                            "FDTComplexVariableSchema.xml", _
                                                            "FDTFailSafeDataSchema.xml", _
                                                            "FDTImageSchema.xml", _
                                                            "DTMFunctionsSchema.xml", _
                                                            "DTMFunctionCallSchema.xml", _
                                                            "DTMInformationSchema.xml", _
                                                            "DTMInitSchema.xml", _
                                                            "DTMParameterSchema.xml", _
                                                            "DTMProtocolsSchema.xml", _
                                                            "DTMDocumentationSchema.xml", _
                                                            "DTMCommunicationErrorSchema.xml", _
                                                            "DTMAuditTrailSchema.xml", _
                                                            "DTMChannelFunctionsSchema.xml", _
                                                            "DTMDeviceStatusSchema.xml", _
                                                            "DTMOnlineCompareSchema.xml"}

  ' Private Members
  '-----------------

  'Typical locations to be supplied by the calling code.
  Private m_sSchemaPath As [String] = [String].Empty
  ''' <summary>
  ''' Keys are "x-schema:" + file name for files in SchemaPath. The cache is rebuilt whenever
  ''' SchemaPath changes.
  ''' </summary>
  Private m_SchemaCache As XmlSchemaCollection = Nothing

  'XML Forms paths
  Private m_sSharedXMLFormPath As [String] = [String].Empty
  Private m_XMLFormCache As Hashtable = Nothing
  Private m_sXMLFormPath As [String] = [String].Empty

  Private m_sAppPath As [String] = [String].Empty

  '===============================================================================
  ' Constructors & destructors
  '===============================================================================
  
  'Creates and initializes the class instance.
  '---------------------------------------------
  Public Sub New()
    
    'Initialize the built-in schema cache for basic type definitions.
    '------------------------------------------------------------
    Call InitSchemaCache()

    'Initialize the XML Form Cache
    m_XMLFormCache = New Hashtable

    'Setup the default working (application) path
    m_sAppPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)

    'Setup the XML form template paths (shared by default)
    m_sSharedXMLFormPath = Path.Combine(m_sAppPath, XMLDATA_SUBDIR & Path.DirectorySeparatorChar)
    ' Path.Combine supplies the separator because m_sAppPath has no trailing separator yet. Both
    ' form paths start identical, so a relative form is looked up in the same directory twice
    ' until XMLFormPath is changed. SchemaPath is still empty, so the schema cache built above
    ' stays empty until SchemaPath is set.
    m_sXMLFormPath = m_sSharedXMLFormPath

    'Complete the application path setting to a string which can easily be used
    'in combination with other file name components.
    '--------------------------------------------------------------------------
    m_sAppPath = CompleteDirectoryString(m_sAppPath)
  End Sub


  '===============================================================================
  ' Other methods
  '===============================================================================
  
  ' Helper methods
  ' --------------

  'Initialize the schema cache, load all standard schema definition files
  '-----------------------------------------------------------------------
  Private Sub InitSchemaCache()

    'Initialize the build-in SchemaCache
    m_SchemaCache = New XmlSchemaCollection()
    ' This replaces the whole cache, dropping every schema added before, including those from
    ' AddSchema(ns, uri) and from the resolver. While SchemaPath is still empty, AddSchema adds
    ' nothing, so the cache stays empty.
    Dim v As Integer = COMMON_SCHEMA_FILES.GetUpperBound(0)
    Dim i As Integer

    'Add the built-in schema definitions to the schema cache
    '--------------------------------------------------------

    For i = 0 To v

      'Enable error recovery (to load at least the schemas which are there).
      '-----------------------------------------------------------------------
      On Error Resume Next

      ' With On Error Resume Next, a missing or unreadable schema file is skipped without notice
      ' and the loop goes on with the next one.
      Call Me.AddSchema(COMMON_SCHEMA_FILES(i))

      'Disable error recovery
      '-----------------------
      On Error GoTo 0

    Next i
  End Sub


  'Complete a dir string with a directory separator if not yet let
  ' (often necessary to add file names in the .NET environment)
  '---------------------------------------------------------------------
  Private Shared Function CompleteDirectoryString(ByVal aDir As [String]) As [String]

    ' An empty string stays empty, so it never turns into a root path. A trailing
    ' DirectorySeparatorChar or AltDirectorySeparatorChar is kept as is, otherwise
    ' DirectorySeparatorChar is appended.
    If aDir.Length > 0 Then
      Dim c As Char = aDir.Chars(aDir.Length - 1)

      If Not c = Path.DirectorySeparatorChar And _
            Not c = Path.AltDirectorySeparatorChar Then

        aDir += Path.DirectorySeparatorChar
      End If
    End If

    Return aDir
  End Function


  'Encode an XML Form Variable, convert the string tag into $(tag) format
  '-----------------------------------------------------------------------

  Private Shared Function BuildFormVariable(ByVal aTag As [String]) As [String]

    Return "$(" + aTag + ")"
  End Function


  'Detect XML Form Variables in a string of the format $(tag)
  ' and return start and end position and the tag itself for the first
  ' variable found.
  '
  'Returns true if a variable was found.
  'The variable is detected beginning with the first $ character if the
  'string starts with "$(", until the matching closing parath ")" if found
  '(i.e. If the parath are not balanced, the variable matches until the end of the
  '  string. A unbalanced closing parath is considered to be part of the
  '  variable name. For example this enables access to XML 1.1 NORMALIZED_TEXT
  ' attributes).
  '---------------------------------------------------------------------------
  Private Shared Function GetNextFormVariable(ByVal aSearchStr As [String], ByVal aSearchPos As Integer, _
                                              ByRef aTag As [String], ByRef aVarStartPos As Integer, _
                                              ByRef aVarEndPos As Integer) As Boolean


    Dim bIsFormVarFound As Boolean = False
    ' Scanning starts at aSearchPos, so callers can step past variables they have already handled.
    Dim markerPos As Integer = aSearchStr.IndexOf("$(", aSearchPos)

    If markerPos >= 0 Then
      Dim i, iParathLevel As Integer
      Dim c As Char = " "c

      'Search for matching closing parath
      i = markerPos + 2
      iParathLevel = 0

      While i < aSearchStr.Length

        c = aSearchStr.Chars(i)

        If c = "("c Then
          iParathLevel += 1
        ElseIf c = ")"c Then
          ' Only a ')' at nesting level 0 ends the variable. Example: in "a$(x(y))b" the tag is
          ' "x(y)", start 1, end 7.
          If iParathLevel = 0 Then Exit While
          iParathLevel -= 1
        End If

        i += 1
      End While


      'Extract tag and return start and end positions if detected.
      If i >= (markerPos + 2) Then
        'Found
        bIsFormVarFound = True
        ' Any "$(" counts as found: i starts at markerPos + 2, so the test above always holds.
        ' aVarEndPos is the index of the matching ')' or aSearchStr.Length when none closes. "$()"
        ' yields an empty tag.
        aVarStartPos = markerPos
        aVarEndPos = i
        aTag = aSearchStr.Substring(markerPos + 2, i - (markerPos + 2))
      End If

    End If

    Return bIsFormVarFound
  End Function


  'Detect an XML Form attribute tag placement inside an XML string
  '  of the format sAttributeName="$(tag)" and return the start and
  ' the end position within the string. The value is supposed to directly
  '  follow the end paranthese of the form variable, i.e. "$(tag)"
  ' In addition to a proper tag, the following XML markup variable is expected:
  '
  '  --------------------------------------------------------------------------------
  '  aStr: <XMLElement xmlns:ns0="..." 
  '         Attrib="$(tag)" col=".Test">#PCDATA</XMLElement>"
  '  ---------------------------------------------------------------------------------
  '
  ' Returns true if an attribute was found and returns the happened start and end position
  ' within the string aTag contains the name of the attribute.
  ' The found string contains the string for the attribute name and its value 
  ' attrib="$(tag)".  <Attrib="$(tag)" with leading white space after the parent element name but
  ' not including the initial white space preceding the next attribute.
  '
  ' Returns the entire string location between the beginning of a white space preceding
  ' a new attribute definition and the ending quote of the last attribute value.
  ' Blanks around the equal sign are not required.
  '----------------------------------------------------------------------------------------------
  '
  Private Shared Function GetTaggedXMLAttributePos(ByVal aStr As [String], ByVal aTag As [String], _
                                                   ByRef aFoundStartPos As Integer, _
                                                   ByRef aFoundEndPos As Integer) As Boolean

    Const EQUALS_CHAR As [String] = "="""
    ' Example: for `<E a="x" B="$(t)"/>` the range is 8..16, i.e. ` B="$(t)"` including the space
    ' before B. The start comes from the last `="` at or before the variable; the end is the first
    ' quote after "$(".
    Dim bRet As Boolean = False
    Dim iVarStartPos As Integer

    'Search for the tagged variable
    iVarStartPos = aStr.IndexOf(BuildFormVariable(aTag))

    'We have it
    If iVarStartPos >= 0 Then

      'Search backward until a space character is encountered. This
      ' is the whitespace preceding the attribute name.
      '------------------------------------------------------------
      aFoundStartPos = aStr.LastIndexOf(EQUALS_CHAR, iVarStartPos)

      ' Each backward walk reads the character before aFoundStartPos, so the start must stay at 1
      ' or more. Running down to index 0 returns False. ByRef positions may hold partial values on
      ' False, so callers must check the result.
      If aFoundStartPos >= 1 Then

        ' This loop runs exactly once; it only gives the three backward walks a block to leave
        ' with Exit While or bail out of with GoTo.
        While True

          'Skip whitespace preceding the equal sign
          '-----------------------------------------
          While aStr.Chars(aFoundStartPos - 1) <= " "c
            aFoundStartPos -= 1
            If aFoundStartPos < 1 Then GoTo Return_Value
          End While

          'Search backwards for start of attribute name ( end of a whitespace preceding the previous attribute)
          'whitespace. 
          '-----------------------------------------------------------------------------------------
          While aStr.Chars(aFoundStartPos - 1) > " "c
            aFoundStartPos -= 1
            If aFoundStartPos < 1 Then GoTo Return_Value
          End While

          'Search backwards for end of a whitespace preceding the previous attribute (Validate the white spaces)
          'and test if done
          '---------------------------------------------------------------------------------------------------

          While aStr.Chars(aFoundStartPos - 1) <= " "c
            aFoundStartPos -= 1
            If aFoundStartPos < 1 Then GoTo Return_Value
          End While
          Exit While
        End While

      Else
        GoTo Return_Value
      End If

      'Search for the last quote to terminate the selection range
      '-----------------------------------------------------------
      aFoundEndPos = aStr.IndexOf(""""c, iVarStartPos)

      ' The end is the first quote after "$(", which is the closing quote of the attribute value.
      If aFoundStartPos >= 0 And aFoundEndPos > iVarStartPos Then
        bRet = True
      End If
    End If

Return_Value:
    Return bRet
  End Function


  'Detect a complete XML element containing an XML Form tag inside an XML string.
  ' The elements start and end position within the string is determined. The value is
  ' supposed to directly follow the end paranthese of the form variable, i.e. "$(tag)"
  ' In addition to a proper tag, the following XML markup variable is expected:
  '
  '  --------------------------------------------------------------------------------
  '  aStr: <XMLElement xmlns:ns0="..." 
  '         Attrib="SomeDefaultAttrib">$(tag)</XMLElement>"
  '  ---------------------------------------------------------------------------------
  '
  'The method detects the element start on position aFoundStartPos and the element end
  'at aFoundEndPos. If a valdi XML element has been found the method returns true.
  '
  'Self contained elements in the form <Element element1="...." element2="...."/> are
  ' also taken into consideration. In this case the element end is detected as the first
  ' "/>" following the closing paranthese after the start tag.
  '
  ' Complex start tags (e.g. with attributes) are not detected as real element ends,
  ' i.e. the correct complete element end tag, e.g "</Element>", is searched.
  '----------------------------------------------------------------------------------------------------
  '
  Private Shared Function GetTaggedXMLElementPos(ByVal aStr As [String], ByVal aTag As [String], _
                                                 ByRef aFoundStartPos As Integer, _
                                                 ByRef aFoundEndPos As Integer) As Boolean

    ' Example: for `<R> <E>$(t)</E></R>` the range is 3..14, i.e. ` <E>$(t)</E>`. The start is the
    ' last '<' before the variable, widened back over the preceding whitespace.
    Dim bRet As Boolean = False
    Dim iVarStartPos As Integer
    Dim sFormVar As [String] = BuildFormVariable(aTag)

    'Search for the tagged variable
    iVarStartPos = aStr.IndexOf(sFormVar)

    'We have it
    If iVarStartPos >= 0 Then

      'Search backward for the element start < not after it (not escapable anyway)
      aFoundStartPos = aStr.LastIndexOf("<"c, iVarStartPos)

      'Search label end forward regardless if a value is there
      aFoundEndPos = aStr.IndexOf(">"c, iVarStartPos)

      'Does not work for non-self contained elements without a value in between
      '------------------------------------------------------------------------
      If aFoundStartPos >= 0 And aFoundEndPos > iVarStartPos Then
        ' The element counts as self-closing only when the first '>' after the variable is
        ' preceded by '/'. For `<E>$(t)</E>` that '>' belongs to the end tag, and for `<E
        ' a="$(t)">` it ends the start tag. Either way the matching end tag is searched.
        If aStr.Chars(aFoundEndPos - 1) <> "/"c Then

          'Detect the end of the element by searching for the element end tag.
          '---------------------------------------------------------------------

          'Extract the element name from the start tag
          Dim i As Integer = aFoundStartPos
          ' The name scan stops at whitespace, '>' or the variable itself. A prefix stays part of
          ' the name, so `<ns:E a=..>` looks for `</ns:E>`.
          While i + 1 < iVarStartPos AndAlso Not (aStr.Chars(i + 1) <= " "c OrElse aStr.Chars(i + 1) = ">"c)
            i += 1
          End While

          If i > aFoundStartPos Then

            'Search for the element end tag after the form variable and update the end tag position.
            aTag = "</" + aStr.Substring(aFoundStartPos + 1, i - aFoundStartPos) + ">"
            ' aTag is ByVal and is reused here to hold the end tag. The first such end tag after
            ' the variable is taken.
            aFoundEndPos = aStr.IndexOf(aTag, iVarStartPos + sFormVar.Length)

            If aFoundEndPos >= 0 Then
              ' Moves the end from the start of the end tag to its final '>', so the inclusive
              ' range covers the whole element.
              aFoundEndPos += aTag.Length - 1
            End If

          Else
            'Invalid element tag
            aFoundEndPos = -1
          End If

        End If
      End If

      'Extract element is valid
      '-------------------------
      If aFoundStartPos >= 0 And aFoundEndPos > aFoundStartPos Then
        'Extend the start marker backwards to include the preceeding whitespace.
        While aFoundStartPos > 1 AndAlso aStr.Chars(aFoundStartPos - 1) <= " "c
          ' Preceding whitespace is included, so removal also takes the element's indentation. The
          ' start never moves below index 1.
          aFoundStartPos -= 1
        End While
        bRet = True
      End If
    End If

    Return bRet
  End Function


  'Qualify a given XPath Component
  '---------------------------------
  Private Shared Sub QualifyXPathComponent(ByVal aNode As XmlNode, ByVal aRootPrefix As [String], ByRef aComponent As [String], ByVal aNameSpaceMgr As XmlNamespaceManager)

    ' Empty steps, attribute steps and "."/".." steps are never prefixed. Unprefixed names get the
    ' root prefix only when the node has a namespace.
    If aComponent.Length > 0 AndAlso (aComponent.Chars(0) <> "@"c) AndAlso (aComponent.Chars(0) <> "."c) Then

      'Relative (non-qualified) string found, add namespace if root is available
      '----------------------------------------------------------------------
      Dim iCompSeparator As Integer = aComponent.IndexOf(NAMESPACE_PREFIX_SEPARATOR)

      If iCompSeparator < 0 Then
        'No namespace, add namespace prefix
        If Not aRootPrefix Is Nothing Then
          aComponent = aRootPrefix + NAMESPACE_PREFIX_SEPARATOR + aComponent
        End If
      Else

        'Namespace detected, check prefixes for lookup.
        '-----------------------------------------------

        'Separate the prefix from the rest of the component
        Dim sPrefix As [String] = aComponent.Substring(0, iCompSeparator)
        Dim sResolvedPrefix As [String] = aNameSpaceMgr.NameTable.Get(sPrefix)

        'Is the prefix defined in the node? Then resolve it using this prefix
        If Not sResolvedPrefix Is Nothing Then
          sPrefix = sResolvedPrefix
        End If

        'Add the prefix to the namespace manager if not yet available
        If Not aNameSpaceMgr.HasNamespace(sPrefix) Then
          ' The prefix is mapped to the URI it has in scope at aNode, so it must be declared on
          ' aNode or an ancestor. A prefix already in the manager keeps its earlier mapping.
          aNameSpaceMgr.AddNamespace(sPrefix, aNode.GetNamespaceOfPrefix(sPrefix))
        End If
      End If
    End If
  End Sub

    'Utility method to remove a specific Xml node from the tree including attribute treatment.
    '--------------------------------------------------------------------------------------------
    Public Shared Function RemoveAnyXmlNode(ByVal aNode As XmlNode) As XmlNode
        ' An attribute has no ParentNode, so it is removed through its owner element. Returns the
        ' removed node, or Nothing for Nothing input or a detached node.
        Dim oXmlNodeReturn As XmlNode = Nothing

        If Not aNode Is Nothing Then
            If TypeOf aNode Is XmlAttribute Then
                Dim xAttr As XmlAttribute = CType(aNode, XmlAttribute)

                'We have an attribute, remove it from its owner element.
                '---------------------------------------------------------------------------------------------
                Dim xeOwner As XmlElement = xAttr.OwnerElement
                If Not xeOwner Is Nothing Then
                    oXmlNodeReturn = xeOwner.RemoveAttributeNode(xAttr)
                End If
            Else
                Dim nParent As XmlNode = aNode.ParentNode
                If Not nParent Is Nothing Then
                    oXmlNodeReturn = nParent.RemoveChild(aNode)
                End If
            End If
        End If
        RemoveAnyXmlNode = oXmlNodeReturn
    End Function

    '===============================================================================
    ' Initialization & organizatorial methods
    '===============================================================================

    'Adds another XML Schema to the Schema Cache
    '--------------------------------------------
    Public Overloads Sub AddSchema(ByVal aNameSpace As [String], ByVal anUri As [String])

        ' Entries are keyed by the namespace string. A duplicate key is traced and skipped, so the
        ' first registration wins. Nothing is added before the cache exists.
        If Not m_SchemaCache Is Nothing Then

            'Add only if not yet there.
            '---------------------------
            If Not m_SchemaCache.Contains(aNameSpace) Then

                m_SchemaCache.Add(aNameSpace, anUri)

            Else

                'Redundant usage, log and ignore.
                Trace.WriteLine("Remark: Duplicated schema namespace definition " & aNameSpace & " skipped.", _
                                MyClass.[GetType]().Name)

            End If

        End If
    End Sub


    'Adds another XML Schema to the Schema Cache located in the cache directory
    '--------------------------------------------------------------------------
    Public Overloads Sub AddSchema(ByVal aShortUri As [String])

        'Load file names with full path only.
        If m_sSchemaPath.Length > 0 Then
            ' Example: "DTMInitSchema.xml" is keyed as "x-schema:DTMInitSchema.xml" and loaded
            ' from SchemaPath. While SchemaPath is empty, the call does nothing.
            AddSchema(URI_PREFIX + aShortUri, m_sSchemaPath + aShortUri)
        End If
    End Sub

    ' XML Textreader and Document creation
    ' -------------------------------------

    'Create an XML document passing the data in an XMLTextReader
    '-------------------------------------------------------------
    Public Function CreateDocFromReader(ByVal anXmlTxtReader As XmlTextReader) As XmlDocument

        ' The reader is always closed, on success as well as on failure, so callers must not reuse
        ' it. DTDs are ignored, and content is validated against the schema cache.
        Dim ex As Exception = Nothing
        Dim theDoc As XmlDocument = Nothing

        Try
            Try
                'Create a markup validation reader for checking against the XML schema cache
                '-----------------------------------------------------------------------------
                anXmlTxtReader.DtdProcessing = DtdProcessing.Ignore
                Dim tXvReader As New XmlValidatingReader(anXmlTxtReader)
                tXvReader.Schemas.Add(m_SchemaCache)

                'Setup a specific URI Resolver which helps collecting new schemas during parsing
                '-----------------------------------------------------------------------------------
                tXvReader.XmlResolver = New CRTXmlResolver(Me)

                'Create and load the XML Document
                '---------------------------------
                Dim oXmlDoc As New XmlDocument()
                ' While loading, the resolver may add newly referenced schemas to m_SchemaCache.
                oXmlDoc.Load(tXvReader)
                theDoc = oXmlDoc

            Catch xe As XmlSchemaException

                ' Only XmlSchemaException and XmlException are wrapped. Other exceptions propagate
                ' unchanged after the reader is closed.
                ex = xe
            Catch xe As XmlException

                ex = xe
            End Try

            'Loading failed
            '==============================
            If Not ex Is Nothing Then
                'Build the exception and raise it.
                '---------------------------------
                Dim sMsg As [String] = "An XML document failed to load due the following error:" & _
                                       Environment.NewLine & "Line " & CType(anXmlTxtReader.LineNumber, _
                                       [String]) & ", position " & CType(anXmlTxtReader.LinePosition, _
                                       [String]) & Environment.NewLine & "Node name: '" + anXmlTxtReader.Name & _
                                       "'  Node value: '" & anXmlTxtReader.Value & "'"

                ' Line, position, name and value are read from the text reader at the failure
                ' point.
                Throw New CRTXmlException(sMsg, ex)
            End If


        Finally

            'Close the reader
            If Not anXmlTxtReader Is Nothing Then
                Call anXmlTxtReader.Close()
            End If
        End Try

        Return theDoc
    End Function


    'Create an XML document passing in the contents of an XML file on disk
    '-----------------------------------------------------------------------
    Public Overloads Function CreateDocFromFile(ByVal aFileName As [String]) As XmlDocument

        ' XmlTextReader opens the file only on first read, so a missing file surfaces as an
        ' IOException from inside CreateDocFromReader and is wrapped here. A CRTXmlException from
        ' parsing passes through unchanged.
        Dim ex As Exception = Nothing
        Dim theDoc As XmlDocument = Nothing

        Try
            'Load the XML Text reader
            '-------------------------
            theDoc = CreateDocFromReader(New XmlTextReader(aFileName))

        Catch se As UriFormatException

            ex = se
        Catch oe As InvalidOperationException

            ex = oe
        Catch ie As IOException

            ex = ie
        End Try

        If Not (ex Is Nothing) Then
            'Build the exception and raise it.
            '---------------------------------
            Dim sMsg As [String] = _
              "An XML document failed to load due the following error:" + Environment.NewLine + _
              "File name: " + aFileName
            Throw New CRTXmlException(sMsg, ex)
        End If

        Return theDoc
    End Function


    'Create an XML document passing the data in an XML string
    '---------------------------------------------------------
    Public Overloads Function CreateDocFromXML(ByVal anXmlString As [String]) As XmlDocument

        ' Nothing is treated as empty text. An empty document has no root element, so loading
        ' raises CRTXmlException rather than returning Nothing.
        If anXmlString Is Nothing Then anXmlString = [String].Empty
        Dim theDoc As XmlDocument = CreateDocFromReader(New XmlTextReader(New StringReader(anXmlString)))

        Return theDoc
    End Function

    ' XPath and node access methods
    '-------------------------------

    'Transform a simple XPath element description into a true, fully qualified XPath expression.
    '------------------------------------------------------------------------------------------------------------
    'Namespace prefixes are resolved as well to be consistent with other methods (even with 
    'partial internal namespace URIs).
    'XPaths starting with "." or "@" are not prefixed.
    '-------------------------------------------------------------------------------------------------------------
    Public Function GetQualifiedXPath(ByVal aNode As XmlNode, ByVal aXPath As [String], ByVal aNameSpaceMgr As XmlNamespaceManager) As [String]

        'Transform the supplied XPAth into a fully qualified XPath
        'and return it instead of the provided one
        'Evalualte the namespace of the supplied node and use it
        ' to access the XPath element.
        '---------------------------------------------------------
        Dim sQualifiedXPath As [String] = aXPath
        ' aNode must not be Nothing. As a side effect, the prefixes the path needs are registered
        ' in aNameSpaceMgr, which must be the manager used to evaluate the returned path.
        Dim sRootNodePrefix As [String] = Nothing

        ' For a node in no namespace the root prefix stays Nothing and unprefixed steps are left
        ' as they are.
        If aNode.NamespaceURI.Length > 0 Then

            sRootNodePrefix = aNode.GetPrefixOfNamespace(aNode.NamespaceURI)

            'If no prefix is set in the root node, invent one if no other one 
            'sharing the namespace. 
            '-----------------------------------------------------------------
            If sRootNodePrefix.Length = 0 Then

                ' XPath 1.0 has no default namespace: an unprefixed step only matches elements in
                ' no namespace. So an element in a default namespace needs an invented prefix
                ' mapped to its URI.
                sRootNodePrefix = DEFAULT_NAMESPACE_PREFIX

                'Search for a free namespace mapping
                Dim iCounter As Integer = 1
                Dim sDefinedNamespace As [String] = aNameSpaceMgr.NameTable.Get(sRootNodePrefix)

                If Not (sDefinedNamespace Is Nothing) Then
                    sRootNodePrefix = sDefinedNamespace
                End If

                'Note: We need to search for the (invented) prefix manually since the prefix "my" 
                'is not restricted within namespace manager.

                While (aNameSpaceMgr.HasNamespace(sRootNodePrefix)) AndAlso _
                        (aNameSpaceMgr.LookupNamespace(sRootNodePrefix) <> aNode.NamespaceURI)
                    ' Example: if "my" is already mapped to another URI, "my2" is tried next, then
                    ' "my3". "my1" is never used because the counter is raised before use. A
                    ' prefix already mapped to this node's URI is reused.
                    iCounter += 1
                    sRootNodePrefix = DEFAULT_NAMESPACE_PREFIX + iCounter.ToString

                    'Check namespace prefix resolution before adding the namespace
                    ' (resolve invented prefixes used within namespaces).
                    '-------------------------------------------------------------------
                    sDefinedNamespace = aNameSpaceMgr.NameTable.Get(sRootNodePrefix)

                    If Not (sDefinedNamespace Is Nothing) Then
                        sRootNodePrefix = sDefinedNamespace
                    End If

                End While
            End If

            ' This adds a mapping to the caller's manager on every call, so a manager reused
            ' across calls keeps all of them.
            aNameSpaceMgr.AddNamespace(sRootNodePrefix, aNode.NamespaceURI)
        End If


        'Parse the XPath, if it is a step path, check for the namespace prefix at every
        'single fragment, provide the default prefix if required.
        '--------------------------------------------------------------------------------

        If aXPath.IndexOf(XPATH_ELEMENT_SEPARATOR) >= 0 Then
            ' Empty pieces from a leading "/" or from "//" are kept, so the join restores them.
            ' Example: "/A//@b" becomes "/my:A//@b". The 100000 limit only caps how many pieces
            ' are split off.
            Dim theNames As [String]() = aXPath.Split(New Char() {XPATH_ELEMENT_SEPARATOR}, 100000)
            Dim i As Integer

            'Expand names without proper namespaces with the default prefix.
            '----------------------------------------------------------------
            For i = 0 To theNames.GetUpperBound(0) Step 1

                CRTXmlHelpers.QualifyXPathComponent(aNode, sRootNodePrefix, theNames(i), _
                                                    aNameSpaceMgr)
            Next i

            'Rejoin the path fragments
            '--------------------------
            sQualifiedXPath = [String].Join("/", theNames)
        Else
            ' Example: "A" becomes "my:A" and "@id" is unchanged. Only '/' splits steps, so names
            ' inside a predicate such as "A[B=1]" are not prefixed.
            CRTXmlHelpers.QualifyXPathComponent(aNode, sRootNodePrefix, aXPath, _
                                                aNameSpaceMgr)
            sQualifiedXPath = aXPath
        End If

        Return sQualifiedXPath
    End Function


    'Select a single node using the current document
    '--------------------------------------------------
    Public Function SelectSingleNode(ByVal aNode As XmlNode, ByVal aXPath As [String], _
                                     Optional ByVal bMandatory As Boolean = False, _
                                     Optional ByVal aNameSpaceMgr As XmlNamespaceManager = Nothing) As XmlNode

        'Perform node selection
        If Not aNode Is Nothing Then

            'Instantiate a namespace manager with the knowledge of the node's name table
            'If no name space manager is supplied
            '-------------------------------------------------------------------------------
            If aNameSpaceMgr Is Nothing Then
                ' A new manager is built per call when none is given. aNode must have an
                ' OwnerDocument, so pass an element rather than the document itself.
                aNameSpaceMgr = New XmlNamespaceManager(aNode.OwnerDocument.NameTable)
            End If

            'Note: In the XPath expression, a prefix is required in order to work,
            ' also for the default namespace.

            Dim xpathStr As [String] = GetQualifiedXPath(aNode, aXPath, aNameSpaceMgr)

            Try
                'If no node with the given path is found, this expression returns Nothing
                '------------------------------------------------------------------------
                SelectSingleNode = aNode.SelectSingleNode(xpathStr, aNameSpaceMgr)

            Catch xe As SystemException

                ' XPath errors are wrapped. The message does not include the qualified path.
                Throw New CRTXmlException("Error selecting nodes from qualified XPath.", xe)
            End Try

        Else

            ' A Nothing node yields Nothing, which still raises the mandatory error below.
            SelectSingleNode = Nothing
        End If

        'Check requirements with respect to mandatory existence
        If bMandatory AndAlso SelectSingleNode Is Nothing Then

            'The node element is mandatory. This will normally stop the operation
            'of the caller and propagate up.
            '-------------------------------------------------------------------
            Throw New CRTXmlException("Mandatory node " & aXPath & " not found in XML document")
        End If
    End Function


    'Select a node list using the current document
    '-------------------------------------------------
    Public Function SelectNodes(ByVal aNode As XmlNode, ByVal aXPath As [String], _
                                Optional ByVal bMandatory As Boolean = False, _
                                Optional ByVal aNameSpaceMgr As XmlNamespaceManager = Nothing) As XmlNodeList

        Dim theNodes As XmlNodeList

        
        If Not aNode Is Nothing Then

            'Perform node selection
            '-----------------------
            If aNameSpaceMgr Is Nothing Then
                aNameSpaceMgr = New XmlNamespaceManager(aNode.OwnerDocument.NameTable)
            End If


            Dim xpathStr As [String] = Me.GetQualifiedXPath(aNode, aXPath, aNameSpaceMgr)

            Try
                'If no node with the given path is found, this expression returns an empty list
                '------------------------------------------------------------------------
                theNodes = aNode.SelectNodes(xpathStr, aNameSpaceMgr)

            Catch xe As SystemException

                Throw New CRTXmlException("Error selecting nodes from qualified XPath.", xe)
            End Try

        Else
            ' A Nothing node gives Nothing, not an empty list. When mandatory, at least one node
            ' is required.
            theNodes = Nothing
        End If

        'Check requirements with respect to mandatory existence
        '-------------------------------------------------------
        If bMandatory Then

            If theNodes Is Nothing OrElse theNodes.Count = 0 Then
                'The node element is mandatory. This will normally stop the operation
                'of the caller and propagate up.
                '-------------------------------------------------------------------
                Throw New CRTXmlException("Mandatory nodes " & aXPath & " not found in XML document")
            End If
        End If

        Return theNodes

    End Function


    'Add an element node with proper namespace consideration
    '------------------------------------------------------------
    Public Function AddElement(ByVal aName As [String], _
                               ByVal aNode As XmlNode, Optional ByVal aNameSpace As [String] = Nothing) As XmlElement

        Try
            'Use the node namespace if not separately supplied
            '--------------------------------------------------
            If aNameSpace Is Nothing Then
                ' Without an explicit namespace the child joins the parent's namespace. Pass
                ' String.Empty for an element in no namespace. The element is appended as the last
                ' child.
                aNameSpace = aNode.NamespaceURI
            End If

            'Create a new element
            '-------------------------
            AddElement = aNode.OwnerDocument.CreateElement(aName, aNameSpace)

            'Append element to parent element
            '---------------------------------
            aNode.AppendChild(AddElement)

        Catch xe As SystemException

            Throw New CRTXmlException(MyClass.[GetType]().Name + "." + _
                                      System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                      " failed", xe)

        End Try
    End Function


    'Add an attribute node with proper namespace consideration
    '----------------------------------------------------------
    Public Overloads Function AddAttribute(ByVal aName As [String], ByVal aValue As Object, _
                                           ByVal aNode As XmlNode, _
                                           Optional ByVal aNameSpace As [String] = Nothing) As XmlAttribute

        Dim xea As XmlAttribute

        Try
            'Create a new attribute
            '------------------------
            If aNameSpace Is Nothing OrElse (aNameSpace = aNode.NamespaceURI) Then
                ' An unprefixed attribute belongs to no namespace, which is the usual form for
                ' attributes of the element's own vocabulary. SetNamedItem replaces an existing
                ' attribute of the same name. The value goes through ValueToString, so True is
                ' written as "1".
                xea = aNode.OwnerDocument.CreateAttribute(aName)
            Else
                xea = aNode.OwnerDocument.CreateAttribute(aName, aNameSpace)
            End If

            'Add the value
            '---------------


            xea.Value = ValueToString(aValue)

            'Set the new attribute
            '----------------------
            aNode.Attributes().SetNamedItem(xea)
            Return xea

        Catch xe As SystemException

            Throw New CRTXmlException(MyClass.[GetType]().Name + "." + _
                                      System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                      " failed", xe)

        End Try
    End Function


    'Remove a node which is selected from a XPath
    '------------------------------------------------------------------------------
    'Note: The code handles Attributes =specially due to the lack fo native 
    '       XmlNode.RemoveChild(XmlAttribute) support.
    '---------------------------------------------------------------------------------
    Public Function RemoveSingleNode(ByVal aXPath As [String], ByVal aXmlDoc As XmlDocument) As XmlNode

        Dim oReturn As XmlNode = Nothing

        'First stage: Select the node(s)
        If Not aXmlDoc Is Nothing Then

            ' The path is qualified against the root element's namespace. Only the first match is
            ' removed, and Nothing is returned when none matches.
            Dim theNode As XmlNode = SelectSingleNode(aXmlDoc.DocumentElement, aXPath, False)

            'Second stge: Remove the node(s)
            '-------------------------------------------------------
            oReturn = RemoveAnyXmlNode(theNode)
        End If

        Return oReturn
    End Function

    'Remove node which are selected from a XPath
    '------------------------------------------------------------------------------
    'Note: The code handles Attributes =specially due to the lack fo native 
    '       XmlNode.RemoveChild(XmlAttribute) support.
    '---------------------------------------------------------------------------------
    Public Function RemoveNodes(ByVal aXPath As [String], ByVal aXmlDoc As XmlDocument) As XmlNodeList

        Dim oReturn As XmlNodeList = Nothing

        'First stage: Select the node(s)
        If Not aXmlDoc Is Nothing Then

            Dim xnl As XmlNodeList = SelectNodes(aXmlDoc.DocumentElement, aXPath, False)

            'Second stge: Remove the node(s)
            '-------------------------------------------------------
            If Not xnl Is Nothing Then
                Dim xnCurr As XmlNode

                For Each xnCurr In xnl.Cast(Of XmlNode)().ToArray()
                    RemoveAnyXmlNode(xnCurr)
                    ' The result stays Nothing when nothing matched. Otherwise it is the selected
                    ' list, whose nodes are now detached.
                    oReturn = xnl
                Next
            End If
        End If

        Return oReturn
    End Function

    '===============================================================================
    ' Read (select & deliver attribute and element values) methods
    '===============================================================================

    'Read an attribute with proper namespace consideration
    '-------------------------------------------------------
    Public Function ReadAttribute(ByVal aName As [String], ByVal aNode As XmlNode, _
                                  Optional ByVal aNameSpace As [String] = Nothing, _
                                  Optional ByVal bMandatory As Boolean = False) As [String]

        Dim sFoundItem As [String] = Nothing

        'Read the attribute if a root node is supplied
        '-----------------------------------------------
        If Not aNode Is Nothing Then

            Dim xa As XmlAttribute = Nothing

            ' This mirrors AddAttribute. A missing attribute gives Nothing, unlike an empty value,
            ' and only absence triggers the mandatory error.
            If aNameSpace Is Nothing OrElse (aNameSpace = aNode.NamespaceURI) Then
                xa = aNode.Attributes().ItemOf(aName)
            Else
                xa = aNode.Attributes().ItemOf(aName, aNameSpace)
            End If

            'Select the value if present
            '----------------------------
            If Not xa Is Nothing Then
                sFoundItem = xa.Value
            End If
        End If

        'Return the value and check requirements with respect to mandatory existence
        '----------------------------------------------------------------------------
        If bMandatory AndAlso (sFoundItem Is Nothing) Then

            'The node attribute is mandatory. This will normally stop the operation
            'of the caller and propagate up.
            '-------------------------------------------------------------------
            Throw New CRTXmlException("Mandatory attribute " & aName & " not found")
        End If

        Return sFoundItem
    End Function


    'Read an array of attributes from a node list with proper namespace consideration
    '-----------------------------------------------------------------------------------
    Public Function ReadAttributeArray(ByVal aName As [String], ByVal aNodeList As XmlNodeList, _
                                       Optional ByVal aNameSpace As [String] = Nothing) As [String]()

        Dim theItems As [String]() = Nothing

        'Read the attributes only if a root node is supplied
        If (Not aNodeList Is Nothing) AndAlso (aNodeList.Count > 0) Then

            ' Nothing, not an empty array, is returned for a Nothing or empty list. Entries keep
            ' list order and are Nothing where the attribute is missing.
            theItems = New [String](aNodeList.Count - 1) {}

            'Replace the contents of the target object
            '-------------------------------------
            Dim i As Integer

            For i = 0 To aNodeList.Count - 1
                theItems(i) = ReadAttribute(aName, aNodeList.Item(i), aNameSpace)
            Next i
        End If

        Return theItems
    End Function


    '===============================================================================
    ' Write (build attribute and element definitions) methods
    '===============================================================================

    'Avoid control chars in XML data
    '---------------------------------------
    Public Function CodeXMLChars(ByVal aStr As [String]) As [String]

        Dim i As Integer
        ' The loop runs backwards so that insertions never shift characters not yet visited. The
        ' capacity is only a size hint of 1.5 times the input length. aStr must not be Nothing.
        Dim bld As New StringBuilder(aStr, (3 * aStr.Length) \ 2)

        For i = bld.Length - 1 To 0 Step -1
            Dim c As Char = bld.Chars(i)

            If c = "&"c Then
                ' The '&' itself is kept and "amp;" appended. Every other special character is
                ' overwritten with '&' and its entity name inserted after it.
                bld.Insert(i + 1, "amp;")    'Ampersand
            ElseIf c = "<"c Then
                bld.Chars(i) = "&"c
                bld.Insert(i + 1, "lt;")     'Less than
            ElseIf c = ">"c Then
                bld.Chars(i) = "&"c
                bld.Insert(i + 1, "gt;")     'Greater than
            ElseIf c = "'"c Then
                bld.Chars(i) = "&"c
                bld.Insert(i + 1, "apos;")   'Apostroph
            ElseIf c = """"c Then
                bld.Chars(i) = "&"c
                bld.Insert(i + 1, "quot;")   'Quote
            ElseIf c = Chr(9) Then
                bld.Chars(i) = "&"c
                bld.Insert(i + 1, "#9;")    'tab
            ElseIf c = Chr(10) Then
                bld.Chars(i) = "&"c
                bld.Insert(i + 1, "#10;")   'new line
            ElseIf c = Chr(13) Then
                ' Tab and line feed become character references, so attribute value normalization
                ' cannot turn them into spaces. Carriage returns are dropped: "a<b" + CR LF gives
                ' "a&lt;b&#10;".
                bld.Remove(i, 1)      'skip carriage return
            End If
        Next

        Return bld.ToString()
    End Function


    'Write a value to a string (convert value the same way it will be read back from the string)
    '-------------------------------------------------------------------------------
    'The text representation of a single character, i.e "A", is supported as well.
    '
    'Note: This method is used as well to format values in compare process, calculated values.
    '-------------------------------------------------------------------------------
    Public Function ValueToString(ByVal aValue As Object) As [String]

        ' A freshly constructed NumberFormatInfo uses invariant symbols ('.' as decimal
        ' separator), so output does not depend on the thread culture. Being Static, one instance
        ' is shared across calls on the same helper.
        Static numberFormatUS As New NumberFormatInfo()

        Dim sRetStr As [String]

        ' Nothing gives "". Scalar types not listed below, such as unsigned integers, also give ""
        ' without an error.
        If aValue Is Nothing Then
            sRetStr = [String].Empty
        Else

            Dim i As Integer
            Dim arr As Array

            'Build array representation
            '--------------------------
            If Not TypeOf aValue Is Array Then

                'Single elements
                'Note: These value types are used within FDT based XSD schemas.
                '---------------------------------------------------------------------
                If TypeOf aValue Is [String] OrElse TypeOf aValue Is Char Then

                    sRetStr = aValue.ToString

                ElseIf (TypeOf aValue Is Byte) OrElse (TypeOf aValue Is Int16) OrElse (TypeOf aValue Is Int32) OrElse _
                       (TypeOf aValue Is Int64) Then

                    'Integer types
                    sRetStr = aValue.ToString()

                ElseIf TypeOf aValue Is [Boolean] Then

                    ' "1" and "0" are valid xs:boolean forms.
                    If CType(aValue, [Boolean]) Then
                        sRetStr = "1"
                    Else
                        sRetStr = "0"
                    End If

                ElseIf TypeOf aValue Is Single Then

                    ' The empty format means general format: 1.5 gives "1.5" and 2.0 gives "2".
                    sRetStr = CType(aValue, Single).ToString("", numberFormatUS)

                ElseIf TypeOf aValue Is [Double] Then

                    Dim local_Double As Double = CDbl(aValue)
                    sRetStr = local_Double.ToString("", numberFormatUS)

                ElseIf TypeOf aValue Is [Decimal] Then

                    Dim local_Decimal As [Decimal] = CDec(aValue)
                    sRetStr = local_Decimal.ToString("", numberFormatUS)

                ElseIf TypeOf aValue Is DateTime Then

                    Dim dtm As DateTime = CType(aValue, DateTime)

                    ' Midnight values are written as date only. Otherwise whole seconds are
                    ' written, with no fraction and no offset. The quoted separators keep the
                    ' culture from replacing ':'.
                    If dtm.TimeOfDay.Ticks = 0 Then
                        sRetStr = dtm.ToString("yyyy'-'MM'-'dd")
                    Else
                        sRetStr = dtm.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss")
                    End If

                Else
                    'Not yet implemented type, return empty string, do NOT throw exception.
                    sRetStr = [String].Empty
                End If

            Else

                'Arrays
                '-------
                sRetStr = [String].Empty
                arr = CType(aValue, Array)

                ' An empty array gives "". Only the first dimension is read.
                If arr.GetLength(0) > 0 Then

                    'Check if byte array
                    '---------------------
                    Dim lowerBound As Integer = arr.GetLowerBound(0)
                    ' The element type is judged from the first element only. Byte, Int16 and
                    ' Int32 arrays go to the CRTConvStr hex helpers; anything else becomes a
                    ' space-separated list. Example: Double {1.5, 2.0} gives "1.5 2", and Nothing
                    ' elements give empty entries.
                    Dim [obj] As Object = arr.GetValue(lowerBound)

                    If TypeOf [obj] Is Byte Then
                        sRetStr = CRTConvStr.ByteArrayToHexStr(arr)

                    ElseIf TypeOf [obj] Is Int16 Then
                        sRetStr = CRTConvStr.ShortArrayToHexStr(arr)

                    ElseIf TypeOf [obj] Is Integer Then
                        sRetStr = CRTConvStr.IntegerArrayToHexStr(arr)

                    Else
                        'Add all elements
                        '----------------------------------------
                        Dim theItems As [String]() = New [String](arr.GetUpperBound(0) - lowerBound) {}
                        For i = lowerBound To arr.GetUpperBound(0)
                            theItems(i - lowerBound) = ValueToString(arr.GetValue(i))
                        Next i

                        'Join to a space separated string in order to be used as XML list
                        '----------------------------------
                        sRetStr = [String].Join(" ", theItems)
                    End If
                End If
            End If
        End If

        Return sRetStr
    End Function


    '===============================================================================
    ' XML Form manipulation methods
    '===============================================================================

    'Extract an XML Form with a given tag inside an XML string. The extracted string
    '  is supposed to directly follow the end paranthese of the form variable, i.e. "$(tag)"
    ' In addition to a proper tag, the following XML markup variable is expected:
    '
    '  --------------------------------------------------------------------------------
    '  aStr: <XMLElement xmlns:ns0="..." 
    '         Attrib="$(tag)" col=".Test">#PCDATA</XMLElement>"
    '  ---------------------------------------------------------------------------------
    '
    'The produced string contains the string for the tagged attribute 
    'attrib="$(tag)".  <Attrib="$(tag)" with leading whitespace
    '
    ' Both, the directly following white space and the "tag=" string are removed
    ' from the initial string an included in the resulting string.
    ' If no matching element is found, the resulting string will be empty and atPos will be set to -1
    '---------------------------------------------------------------------------------------------------
    Public Function ExtractXMLFormTaggedAttribute(ByRef aStr As [String], ByVal aTag As [String], ByRef atPos As Integer) As [String]

        ' Example: aStr `<E a="x" B="$(t)"/>` returns ` B="$(t)"`, sets atPos to 8 and leaves `<E
        ' a="x"/>`. Only the first occurrence of the variable is handled.
        atPos = -1

        Dim retStr As [String] = [String].Empty
        Dim iEnclosureStart As Integer
        Dim iEnclosureEnd As Integer

        If CRTXmlHelpers.GetTaggedXMLAttributePos(aStr, aTag, iEnclosureStart, iEnclosureEnd) Then
            atPos = iEnclosureStart
            ' The found range is inclusive at both ends, hence the + 1.
            retStr = aStr.Substring(iEnclosureStart, iEnclosureEnd - iEnclosureStart + 1)
            aStr = aStr.Remove(iEnclosureStart, iEnclosureEnd - iEnclosureStart + 1)
        End If

        Return retStr
    End Function


    'Extract an XML Form with a given tag inside an XML string. The extracted string
    '  is supposed to directly follow the end paranthese of the form variable, i.e. "$(tag)"
    ' In addition to a proper tag, the following XML markup variable is expected:
    '
    '  --------------------------------------------------------------------------------
    '  aStr: <XMLElement xmlns:ns0="..." 
    '         Attrib="SomeDefaultAttrib">$(tag)</XMLElement>"
    '  ---------------------------------------------------------------------------------
    '
    'The produced string contains the string for the entire label
    '<XMLElement xmlns:ns0="..." 
    '         Attrib="SomeDefaultAttrib">$(tag)</XMLElement> with leading whitespace
    '
    'Self contained elements in the form <Element element1="...." element2="...."/> are
    ' also taken into consideration. In this case the element end is detected as the first
    ' "/>" following the closing paranthese after the start tag.
    '
    ' Both, the directly preceeding white space and the entire label are removed
    ' from the initial string an included in the resulting string.
    ' If no matching element is found, the resulting string will be empty and atPos will be set to -1
    '---------------------------------------------------------------------------------------------------
    Public Function ExtractXMLFormTaggedElement(ByRef aStr As [String], ByVal aTag As [String], ByRef atPos As Integer) As [String]

        ' Example: aStr `<R> <E>$(t)</E></R>` returns ` <E>$(t)</E>`, sets atPos to 3 and leaves
        ' `<R></R>`.
        atPos = -1

        Dim retStr As [String] = [String].Empty
        Dim iEnclosureStart As Integer
        Dim iEnclosureEnd As Integer

        If CRTXmlHelpers.GetTaggedXMLElementPos(aStr, aTag, iEnclosureStart, iEnclosureEnd) Then
            atPos = iEnclosureStart
            retStr = aStr.Substring(iEnclosureStart, iEnclosureEnd - iEnclosureStart + 1)
            aStr = aStr.Remove(iEnclosureStart, iEnclosureEnd - iEnclosureStart + 1)
        End If

        Return retStr
    End Function


    'Replace the XML form variable with a certain tag, tag format is $(tag), by an object value.
    'XML character conding is used if requested (only applies to strings or single character values).
    '----------------------------------------------------------------------------------------
    Public Sub ReplaceXMLFormTag(ByRef aStr As [String], ByVal aTag As [String], ByVal aValue As Object, _
                                 Optional ByVal bCodeXMLChars As Boolean = True)

        ' Every occurrence of the variable is replaced, and Nothing simply removes it. Strings and
        ' chars are escaped unless bCodeXMLChars is False. Other types go through ValueToString
        ' and are not escaped.
        Dim sRep As [String] = [String].Empty

        'Replacement value ?
        '--------------------
        If Not aValue Is Nothing Then

            'Code & convert string values or single characters.
            '---------------------------------------------------
            If TypeOf aValue Is [String] OrElse TypeOf aValue Is Char Then

                If bCodeXMLChars Then
                    sRep = Me.CodeXMLChars(CStr(aValue))
                Else
                    sRep = CStr(aValue)
                End If

            Else

                'All other types are handled via ValueToString for consistency reasons
                'Replacements should be delivered normalized, i.e. XML_String
                '-------------------------------------------------------------------------------
                sRep = Me.ValueToString(aValue)
            End If
        End If

        'Insert replacement text
        aStr = aStr.Replace(CRTXmlHelpers.BuildFormVariable(aTag), sRep)

    End Sub


    'Extract a form value with a certain tag, tag format is $(tag), in an attribute part
    'within an xml string, substitute the tag by a serialized (string) value and
    ' reinsert it into the xml string (may remove the value passed in if it is empty).
    '-------------------------------------------------------------------------------
    Public Sub ProcessXMLFormTagAttribute(ByRef aStr As [String], ByVal aTag As [String], ByVal aValue As Object)

        Dim iPos As Integer
        ' The attribute is cut out first and put back only when a value is given. Nothing drops
        ' the attribute from the element, while "" keeps it with an empty value.
        Dim sTaggedAttrib As [String] = Me.ExtractXMLFormTaggedAttribute(aStr, aTag, iPos)

        If Not iPos < 0 AndAlso Not (aValue Is Nothing) Then
            Me.ReplaceXMLFormTag(sTaggedAttrib, aTag, aValue)
            aStr = aStr.Insert(iPos, sTaggedAttrib)

        End If
    End Sub

    'Extract a form value with a certain tag, tag format is $(tag), within an xml string,
    'substitute the tag by a serialized (string) value and reinsert it into the xml string 
    'as long as the supplied array is not Nothing. If it is, the entire label is removed.
    'The method supports reiteration of element lists. Arrays are used for the initial call.
    'All other values supplied[include scalar or object Nothing with respect to structures 
    ' or classes instances are not iterated but replaced (or their label is removed in this
    ' case).
    '-------------------------------------------------------------------------------
    Public Sub ProcessXMLFormTagElementList(ByRef aStr As [String], ByVal aTag As [String], ByVal aValue As Object)

        Dim iPos As Integer
        ' The element is cut out first. An array adds one filled copy per non-Nothing item, in
        ' array order. An empty or all-Nothing array, or a Nothing value, leaves the element
        ' removed.
        Dim sTaggedLabel As [String] = Me.ExtractXMLFormTaggedElement(aStr, aTag, iPos)

        'Replace only if the tag has been found in the string.
        '-------------------------------------------------------
        If iPos >= 0 Then

            'Do we have a iteration list ? (Only for complete iterations performed by a single routine call)
            '--------------------------------------------------------------------------------------
            If TypeOf aValue Is Array Then

                Dim theArray As Array = CType(aValue, Array)

                For i As Integer = theArray.GetLowerBound(0) To theArray.GetUpperBound(0)

                    Dim aElementValue As Object = theArray.GetValue(i)

                    'Include non Nothing values
                    '-------------------------------
                    If Not (aElementValue Is Nothing) Then

                        Dim sRep As [String] = sTaggedLabel

                        Me.ReplaceXMLFormTag(sRep, aTag, aElementValue)
                        aStr = aStr.Insert(iPos, sRep)

                        ' Moving iPos past the inserted copy keeps the copies in array order. Each
                        ' copy carries its own leading whitespace.
                        iPos += sRep.Length

                    End If
                Next
            Else

                If Not (aValue Is Nothing) Then

                    Me.ReplaceXMLFormTag(sTaggedLabel, aTag, aValue)
                    aStr = aStr.Insert(iPos, sTaggedLabel)
                End If
            End If
        End If
    End Sub

    '===============================================================================
    ' XML Form Load and initialization methods
    '===============================================================================

    'Return a instance XML form
    '-------------------------------------------------------
    Public Function GetInstanceXMLForm(ByVal aName As [String], _
                                       Optional ByVal bCache As Boolean = True) As [String]

        'Watch the cache
        '-----------------
        If bCache Then
            ' The cache key is aName exactly as passed, in a case-sensitive Hashtable, so "Form"
            ' and "Form.xml" are cached separately. The cache is never cleared, not even when a
            ' form path changes.
            Dim sCachedForm As Object = m_XMLFormCache.Item(aName)

            If Not (sCachedForm Is Nothing) Then
                GetInstanceXMLForm = CStr(sCachedForm)
                Exit Function

            End If
        End If

        Dim sFileName As [String] = aName

        'Add the default extension if no extension has been provided
        '----------------------------------------------
        If (Not System.IO.Path.HasExtension(sFileName)) Then
            ' "Form" becomes "Form.xml". A name with any extension is kept as is.
            sFileName = System.IO.Path.ChangeExtension(sFileName, ".xml")
        End If

        'Check if the file name provided is a full qualified file name
        '------------------------------------------------------------------
        Dim bIsRootedPath As Boolean = System.IO.Path.IsPathRooted(sFileName)

        Dim sReturn As [String] = Nothing
        Dim sr As StreamReader = Nothing

        If bIsRootedPath = False Then
            Try

                'Check if the configured XML Data directory is available
                ' and try to locate the file in that directory.
                '-------------------------------------------------------
                sr = New StreamReader(System.IO.Path.Combine(m_sXMLFormPath, sFileName))
                ' Any SystemException here (missing file, bad path) only means the form is read
                ' from the shared directory instead.
                sReturn = sr.ReadToEnd()

            Catch se As SystemException
                'Not found there
                sReturn = Nothing
            Finally

                If Not sr Is Nothing Then
                    sr.Close()
                    sr = Nothing
                End If

            End Try
        End If

        If sReturn Is Nothing Then
            Try
                'If not yet loaded, check if the file name is a fully qualified path.
                '---------------------------------------------------------------------------------

                If bIsRootedPath Then

                    ' A rooted name is read directly, and neither form directory is used.
                    sr = New StreamReader(sFileName)
                Else

                    'Default shared data files
                    sr = New StreamReader(System.IO.Path.Combine(m_sSharedXMLFormPath, sFileName))

                End If
                sReturn = sr.ReadToEnd()

            Catch se As SystemException

                ' Only a failure of this second attempt is raised.
                Throw New CRTXmlException("XML file template '" & sFileName & "' not found", se)
            Finally

                If Not sr Is Nothing Then
                    sr.Close()
                    sr = Nothing
                End If

            End Try
        End If

        'Watch the cache
        '-----------------
        If bCache Then
            ' A cache hit returns earlier, so the key is not present yet. Strings are immutable,
            ' so callers filling the returned template never alter the cached text.
            m_XMLFormCache.Add(aName, sReturn)
        End If


        GetInstanceXMLForm = sReturn

    End Function


    '===============================================================================
    ' XML Form Tag translation methods
    '===============================================================================

    'Translate form tags if existing in the form of $(Catogory.Key) or combined with
    ' xml structured values used for format "$(Catogory.Key.MarkupTag)".
    '-------------------------------------------------------------------------------
    'The resulting strings and the string builder Array store unknown Tags as 
    ' "Category.Key" (and MarkupTag if existing).
    '------------------------------------------------------------------------------------
    Public Function TranslateFormTags(ByVal aTranslator As IRTTranslator, ByRef aStr As [String], _
                                      ByVal aCategoryName As [String], ByVal aDefaultKeyAttribute As [String], _
                                      ByRef unknownDictKeys As [String]()) As [Boolean]

        Dim bFormTagsFound As [Boolean] = False
        Dim iVarStartPos, iVarEndPos, iCounter, iLastSepPos, iSearchPos As System.Int32
        Dim sTag As [String] = Nothing

        iCounter = 0
        ' The result array is reset to an empty array on every call, never Nothing, so callers can
        ' read its Length directly.
        unknownDictKeys = New [String](-1) {}

        'Check if the text value to be translated is a pure text element (this implies
        ' that predefined characters need to be converted and not to the contrary.
        '---------------------------------------------------------------------------
        Dim bIsTextElement As [Boolean] = False
        iLastSepPos = 0

        'Skip initial whitespaces
        While (iLastSepPos < aStr.Length) AndAlso (aStr.Chars(iLastSepPos) <= " "c)
            iLastSepPos += 1
        End While


        ' The string counts as markup when, after trimming whitespace, it starts with '<' and ends
        ' with '>'. Only then is translated text escaped, because it is pasted into markup. An
        ' empty or whitespace-only string is never treated as markup.
        If iLastSepPos < aStr.Length AndAlso (aStr.Chars(iLastSepPos) = "<"c) Then

            'Start of an embedded opening label found, skip trailing whitespaces
            iLastSepPos = aStr.Length - 1
            While (iLastSepPos >= 0) AndAlso (aStr.Chars(iLastSepPos) <= " "c)
                iLastSepPos -= 1
            End While

            If (iLastSepPos >= 0) AndAlso (aStr.Chars(iLastSepPos) = ">"c) Then

                bIsTextElement = True
            End If
        End If


        'Set Default Key Attribute to nothing in order to reduce 
        'dictionary search time
        '-------------------------------------------------------
        aDefaultKeyAttribute = CRTConvStr.EmptyStringToNothing(aDefaultKeyAttribute)

        'Traverse the string and search for tags of the form 
        ' $(Category.Key.MarkupKey), $(Category.Key)
        ' and replace them by the resulting translated string.
        '----------------------------------------------------------
        iSearchPos = 0
        sTag = Nothing
        ' Returns True only if at least one variable was replaced. Unknown or skipped tags alone
        ' give False.
        While (CRTXmlHelpers.GetNextFormVariable(aStr, iSearchPos, sTag, iVarStartPos, iVarEndPos))

            'Does we have a full qualified tag name?
            '---------------------------------------
            iLastSepPos = sTag.LastIndexOf("."c)

            Dim sMarkUpKey As [String]
            Dim sDictKey As [String]

            ' The tag is split at its last '.': "Cat.Key.Label" gives dictionary key "Cat.Key" and
            ' markup key "Label", while "Cat.Key" gives key "Cat" and markup key "Key".
            If (iLastSepPos >= 0) Then

                'Yes, retrieve category and key.
                '--------------------------------------
                sDictKey = sTag.Substring(0, iLastSepPos)
                sMarkUpKey = sTag.Substring(iLastSepPos + 1)
            Else
                sDictKey = sTag
                ' A tag without '.' is looked up with aDefaultKeyAttribute as its markup key,
                ' after the empty-to-Nothing conversion above.
                sMarkUpKey = aDefaultKeyAttribute
            End If

            'Successful parse ?
            '-------------------
            If sDictKey.Length > 0 Then

                'Retrieve the text value from the dictionary or dictionaries using
                'the translator object.
                '------------------------------------------------------------------
                If (sMarkUpKey Is Nothing) OrElse (sMarkUpKey.Length > 0) Then

                    'Search value
                    '-------------
                    Dim sTrimmedText As [String] = Nothing

                    'Text and translator ?
                    If Not ((Not (aTranslator Is Nothing)) AndAlso _
                            aTranslator.GetTextEntry(aCategoryName, sDictKey, _
                            sMarkUpKey, sTrimmedText)) Then

                        'Redim the unknown dict key array and add the entry
                        '----------------------------------------------
                        ReDim Preserve unknownDictKeys(iCounter)

                        If (Not (aTranslator Is Nothing)) Then
                            'Provide the full qualified (standard) dictionary entry key
                            'Includes the markup.
                            '------------------------------------------------------------
                            aTranslator.BuildDictionaryKey(aCategoryName, sDictKey, _
                                                           sMarkUpKey, sTag)

                        End If

                        ' Without a translator every tag is unknown and is recorded as written.
                        ' With one, the recorded value is sTag as it stands after the
                        ' BuildDictionaryKey call. The array grows by one per miss, so a repeated
                        ' unknown tag is recorded each time.
                        unknownDictKeys(iCounter) = sTag
                        iCounter += 1
                        sTrimmedText = Nothing
                    End If

                    'Now translate it using the obtained value
                    '---------------------------------------------------------
                    If (Not sTrimmedText Is Nothing) Then

                        'Replace XML Control Characters if the value is not enclosed in an opening and
                        ' corresponding closing XML label

                        If bIsTextElement Then
                            sTrimmedText = Me.CodeXMLChars(sTrimmedText)
                        End If


                        'Cut & replace the translated value
                        '---------------------------------------
                        aStr = aStr.Remove(iVarStartPos, Math.Min(iVarEndPos, aStr.Length - 1) - iVarStartPos + 1).Insert(iVarStartPos, sTrimmedText)

                        'Reposition the search start position
                        iSearchPos = iVarStartPos + sTrimmedText.Length

                        'At least one found and translated
                        '-----------------------------------------
                        bFormTagsFound = True

                        ' The search resumes right after the inserted text, so translated text is
                        ' never scanned for further variables. Unresolved variables stay in place
                        ' and the search resumes after their closing position.
                        Continue While

                    End If
                End If
            End If

            'Just skip the variable if not parsed
            '-------------------------------------
            iSearchPos = Math.Min(iVarEndPos + 1, aStr.Length)
            'Reiterate
        End While

        'Return true if at least one value has been replaced.
        '------------------------------------------------------
        Return bFormTagsFound

    End Function


    '===============================================================================
    ' Overridables (Properties)
    '===============================================================================

    'Application file path
    '-----------------------------------------
    Public Property AppPath() As [String]
        Get
            Return m_sAppPath
        End Get
        Set(ByVal Value As [String])

            'Ensure that the directory name provided really exists.
            If Not Directory.Exists(Value) Then
                Throw New System.IO.DirectoryNotFoundException(Value)
            End If

            ' Only existing directories are accepted, and the stored value always ends with a
            ' separator.
            m_sAppPath = CompleteDirectoryString(Value)
        End Set
    End Property


    'Primary XMLFORM template file path
    '-----------------------------------------
    Public Property XMLFormPath() As [String]

        Get
            Return m_sXMLFormPath
        End Get
        Set(ByVal Value As [String])

            'Ensure that the directory name provided really exists.
            If Not Directory.Exists(Value) Then
                ' Changing this path does not touch the form cache, so forms already cached keep
                ' their old text.
                Throw New System.IO.DirectoryNotFoundException(Value)
            End If

            m_sXMLFormPath = CompleteDirectoryString(Value)
        End Set
    End Property

    'Shared XMLFORM template file path
    '-----------------------------------------
    Public Property SharedXMLFormPath() As [String]

        Get
            Return m_sSharedXMLFormPath
        End Get
        Set(ByVal Value As [String])

            'Ensure that the directory name provided really exists.
            If Not Directory.Exists(Value) Then
                Throw New System.IO.DirectoryNotFoundException(Value)
            End If

            m_sSharedXMLFormPath = CompleteDirectoryString(Value)
        End Set
    End Property


    'Global XML schema definition file path
    '-----------------------------------------
    Public Property SchemaPath() As [String]

        Get
            Return m_sSchemaPath
        End Get
        Set(ByVal Value As [String])

            'Ensure that the directory name provided really exists.
            If Not Directory.Exists(Value) Then
                Throw New System.IO.DirectoryNotFoundException(Value)
            End If

            ' The same-path check runs after the separator is appended and is case-sensitive. Any
            ' other path rebuilds the cache and discards every schema added earlier.
            Value = CompleteDirectoryString(Value)
            'Nothing to do, same path
            If Value = m_sSchemaPath Then Exit Property

            'Ok, change and re-new the schema cache
            m_sSchemaPath = Value

            'Reload the schema cache from the new path
            Call Me.InitSchemaCache()
        End Set
    End Property

End Class 'CRTXmlHelpers
