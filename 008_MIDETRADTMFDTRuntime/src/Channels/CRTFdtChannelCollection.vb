Imports Jigfdt.Fdt100

Namespace Global.MIDETRA.DTM.FDT.Channels

    ''' <summary>
    ''' The channels a driver hands to the frame (IDtmChannel.GetChannels), keyed by channel id.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class CRTFdtChannelCollection
        Implements IFdtChannelCollection

        Private m_Channels As New System.Collections.Specialized.OrderedDictionary

        Public Sub AddChannel(ByVal aChannel As IFdtChannel, ByVal aChannelId As String)
            m_Channels.Add(aChannelId, aChannel)
        End Sub

    End Class

End Namespace
