<System.Runtime.InteropServices.ComVisible(False)>
Public Class CRTDictResolver

  ''' <summary>
  ''' Logs one error for each key left in aKeyArray and then returns False. If the array stays
  ''' empty, GetUpperBound is -1, the loop is skipped and True is returned.
  ''' </summary>
  Public Shared Function ResolveDictionaryReferences(RTContext As CRTContext, ByRef aStr As String, aCategory As String) As Boolean
    Dim aKeyArray() As String = {}
    Dim bResult As Boolean = True
    'search for forms to translate
    RTContext.XmlHelpers.TranslateFormTags(RTContext.Translator, aStr, aCategory, "", aKeyArray)
    'log each key not found
    Dim i, iMax As Integer
    iMax = aKeyArray.GetUpperBound(0)
    For i = 0 To iMax Step 1
      'logging
      Dim aStringToLog As String
      aStringToLog = RTContext.GetRuntimeDictionaryMessage(CRTDefaultTranslator.KEY_X_NOT_FOUND_IN_DICT)
      RTContext.LogErrorMessage(GetType(CRTDictResolver).Name & ": " & String.Format(aStringToLog, aKeyArray(i)))
      bResult = False
    Next
    'return false if any key not found
    Return bResult
  End Function

End Class
