''' <summary>
''' Callbacks that report percent progress and the end of a process identified by its invoke id.
''' </summary>
Public Interface IRTProgress
    Sub OnProcessFinished(ByVal aInvokeId As String, ByVal aExtraData As Object)
    Sub OnProcessProgress(ByVal aInvokeId As String, ByVal aPercent As Short, ByVal aExtraData As Object)
End Interface
