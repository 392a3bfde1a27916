''' <summary>
''' Looks up a text entry or builds a dictionary key from category, key and key attribute, returning
''' the result ByRef and success as Boolean.
''' </summary>
Public Interface IRTTranslator
    Function GetTextEntry(ByVal aCategory As String, ByVal aKey As String, ByVal aKeyAttribute As String,
                          ByRef aValue As String) As Boolean

    Function BuildDictionaryKey(ByVal aCategory As String, ByVal aKey As String, ByVal aKeyAttribute As String,
                                ByRef aDictKey As String) As Boolean
End Interface
