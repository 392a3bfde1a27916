''' <summary>
''' A channel with an id and an active flag, whose path and parameters are read and set as XML
''' strings for a parameter path and protocol id.
''' </summary>
Public Interface IRTChannel
    ReadOnly Property ChannelId() As String

    Property Active() As Boolean

    Function Fdt100GetChannelPath() As String
    Function Fdt100GetChannelParameters(ByVal parameterPath As String, ByVal protocolId As String) As String
    Function Fdt100SetChannelParameters(ByVal parameterPath As String, ByVal protocolId As String,
                                        ByVal XmlDocument As String) As Boolean
End Interface
