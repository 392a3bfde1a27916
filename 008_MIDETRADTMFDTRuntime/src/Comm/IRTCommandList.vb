' Iterates commands, returning each command and its download flag through ByRef parameters.
Namespace Comm
Public Interface IRTCommandList
    Sub First(ByRef aCommand As IRTCommand, ByRef aDownLoad As Boolean)
    Sub NextElement(ByRef aCommand As IRTCommand, ByRef aDownLoad As Boolean)
End Interface
End Namespace
