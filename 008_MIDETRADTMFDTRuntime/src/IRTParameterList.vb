''' <summary>
''' Navigates parameters: the first one, the first child, the one after a given one, or lookup by
''' full name.
''' </summary>
Public Interface IRTParameterList
    Function First() As IRTParameter
    Function FirstChildOf(ByVal aCurrent As IRTParameter) As IRTParameter
    Function NextOf(ByVal aCurrent As IRTParameter) As IRTParameter
    Function Lookup(ByVal aFullName As String) As IRTParameter
End Interface
