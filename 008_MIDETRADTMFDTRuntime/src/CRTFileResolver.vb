''' <summary>
''' Utility class to convert file references embedded in instances forms into contents
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTFileResolver
    Implements IRTTranslator

#Region "group misc"

    'reference to the runtime context
    Private m_RTContext As CRTContext
    'counter for detected error
    Private m_nErrors As Integer
    ''' <summary>
    ''' constructor
    ''' </summary>
    Public Sub New(ByVal RTContext As CRTContext)
        MyBase.New()
        Me.m_RTContext = RTContext
        Me.m_nErrors = 0
    End Sub

#End Region

#Region "implementation of IRTtranslator interface"
    
    ''' <summary>
    ''' callback called by translation routines (TranslateTags methods) to get the
    '''         requested text
    ''' </summary>
    ''' <returns>True if text could be resolved, else False</returns>
    Private Function GetTextEntry(ByVal aCategory As String, ByVal aKey As String, _
                                  ByVal aKeyAttribute As String, ByRef aValue As String) As Boolean Implements IRTTranslator.GetTextEntry
        ' A Static local in an instance method is initialised once per instance.
        Static sModuleName As String = Me.GetType.Name

        Dim sDictKey As String
        sDictKey = String.Empty
        'we accept only specific keys : "ref=xxx"
        If BuildDictionaryKey(aCategory, aKey, aKeyAttribute, sDictKey) Then
            'go for it
            Try
                'reload the file
                aValue = m_RTContext.XmlHelpers.GetInstanceXMLForm(sDictKey, True)
                'if no error we're done
                Return True
            Catch
                'file not found, or error in datas
                m_nErrors = m_nErrors + 1
                'if file is deleted at runtime e.g. with mapping package, you should remove
                'the reference from all instances
                'the faulty attribute will have no value, so let it be.
                Dim sMsg As String = String.Format(m_RTContext.GetRuntimeDictionaryMessage("file_x_not_found"), sDictKey)
                ' The exception is logged and counted, not rethrown, so failure reaches the
                ' caller only through the count.
                m_RTContext.LogErrorMessage(sModuleName & ": " & sMsg)
            End Try
        End If
        ' Keys this resolver does not accept also return False, but only failed file loads add
        ' to the error count.
        Return False
    End Function

#End Region

    ''' <summary>
    ''' test if the string has the syntax of a file reference and if yes build the reference
    '''     for the file dictionary
    ''' </summary>
    Public Function BuildDictionaryKey(ByVal aCategory As String, ByVal aKey As String, _
                                       ByVal aKeyAttribute As String, ByRef aDictKey As String) As Boolean Implements IRTTranslator.BuildDictionaryKey
        Static sModuleName As String = Me.GetType.Name

        ' Only tags whose category equals this class's type name are handled;
        ' ResolveFileReferences passes that same name, so tags of other categories are left to
        ' other schemes.
        If aCategory <> sModuleName Then Return False

        'we accept only specific keys : "ref=xxx"
        If Not aKey.StartsWith("ref=") Then Return False
        Dim sDictKey As String
        ' Drops the four characters of "ref=". For example, key "ref=dev1" with attribute
        ' "cfg" gives "dev1.cfg", and without an attribute gives "dev1".
        sDictKey = aKey.Substring(4)
        If aKeyAttribute IsNot Nothing AndAlso aKeyAttribute.Length > 0 Then
            sDictKey = sDictKey & "." & aKeyAttribute
        End If
        aDictKey = sDictKey
        Return True
    End Function

    ''' <summary>
    ''' shared method to convert references in form datas to contents
    ''' This method must run before other tag resolution schemes
    ''' </summary>
    ''' <param name="RTContext">the context in which datas are processed</param>
    ''' <param name="aStr">the instance form to process</param>
    ''' <returns>False if errors occur</returns>
    Public Shared Function ResolveFileReferences(ByVal RTContext As CRTContext, ByRef aStr As String) As Boolean
        Dim oFileResolver As New CRTFileResolver(RTContext)
        Dim sArray() As String = New String() {}
        RTContext.XmlHelpers.TranslateFormTags(oFileResolver, aStr, oFileResolver.GetType.Name, "", sArray)
        ' True only if no GetTextEntry call failed. A new resolver is built per call, so the
        ' count covers this form alone.
        Return (oFileResolver.m_nErrors = 0)
    End Function

End Class
