' A communication command that fills a request CRTCommPacket and evaluates a response packet, each
' for upload or download as the flag says, returning success and exposing an error code.
Namespace Comm
Public Interface IRTCommand
    ReadOnly Property FullName() As String
    Property CommError() As CRTCommPacket.RTCommErrorCode

    Function BuildTransactionRequest(ByVal aRTContext As CRTContext, ByVal aRequestObj As CRTCommPacket,
                                     ByVal aDownload As Boolean) As Boolean

    Function EvaluateTransactionResponse(ByVal aRTContext As CRTContext, ByVal aResponseObj As CRTCommPacket,
                                         ByVal aDownload As Boolean) As Boolean
End Interface
End Namespace
