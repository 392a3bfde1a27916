''' <summary>
''' Walks channels: First gives the start and NextOf the channel after a given one.
''' </summary>
Public Interface IRTChannelList
    Function First() As IRTChannel
    Function NextOf(ByVal aCurrent As IRTChannel) As IRTChannel
End Interface
