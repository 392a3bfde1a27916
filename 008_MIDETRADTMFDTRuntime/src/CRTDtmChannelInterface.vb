' Exposes a runtime channel object through the IFdtChannel interface. Each method forwards to the
' wrapped IRTChannel and brackets the call with tracer enter and leave entries. Exceptions go to
' the tracer, and the method returns a default value instead of throwing. Setting parameters also
' holds the runtime context's data-set lock for the length of the call.
Imports System.Reflection
Imports Jigfdt.Fdt100
Imports MIDETRA.DTM.Global.Tracing

<System.Runtime.InteropServices.ComVisible(False)>
Public Class CRTDtmChannelInterface
  Inherits CRTInterfaceWrapper
  Implements IFdtChannel
  ''' <summary>
  ''' May be Nothing; then the getters return an empty string and SetChannelParameters returns False
  ''' without logging.
  ''' </summary>
  Private m_Channel As IRTChannel

  Protected Overridable Function IFdtChannel_GetChannelParameters(parameterPath As String, protocolId As String) As String Implements IFdtChannel.GetChannelParameters
    Tracer.EnterMethod(MethodBase.GetCurrentMethod, parameterPath, protocolId)
    Dim aResult As String = String.Empty
    Try
      If Not m_Channel Is Nothing Then
        aResult = m_Channel.Fdt100GetChannelParameters(parameterPath, protocolId)
      End If
    Catch aError As Exception
      Tracer.ReportException(aError)
    Finally
      ' Calling LeaveMethod in Finally keeps every EnterMethod paired, even when the forwarded
      ' call throws.
      Tracer.LeaveMethod(aResult)
    End Try
    Return aResult
  End Function

  Protected Overridable Function IFdtChannel_GetChannelPath() As String Implements IFdtChannel.GetChannelPath
    Tracer.EnterMethod(MethodBase.GetCurrentMethod)
    Dim aResult As String = String.Empty
    Try
      If Not m_Channel Is Nothing Then
        aResult = m_Channel.Fdt100GetChannelPath()
      End If
    Catch aError As Exception
      Tracer.ReportException(aError)
    Finally
      Tracer.LeaveMethod(aResult)
    End Try
    Return aResult
  End Function

  Protected Overridable Function IFdtChannel_SetChannelParameters(parameterPath As String, protocolId As String, XmlDocument As String) As Boolean Implements IFdtChannel.SetChannelParameters
    Tracer.EnterMethod(MethodBase.GetCurrentMethod, parameterPath, protocolId, XmlDocument)
    Dim aResult As Boolean = False
    Try
      If Not m_Channel Is Nothing Then
        If Me.RTContext.DtmDataState.LockData Then
          Try
            aResult = m_Channel.Fdt100SetChannelParameters(parameterPath, protocolId, XmlDocument)
          Finally
            ' The unlock runs even if the channel throws, so a failing write never leaves the data
            ' set locked.
            Me.RTContext.DtmDataState.UnlockData()
          End Try
        Else
          'cannot lock data
          Me.RTContext.LogErrorMessage(Me.RTContext.GetRuntimeDictionaryMessage(CRTDefaultTranslator.KEY_CANNOT_LOCK_DATA_SET))
        End If
      End If
    Catch aError As Exception
      Tracer.ReportException(aError)
    Finally
      'report parameter set error to project
      If aResult = False AndAlso Not m_Channel Is Nothing Then
        ' Runs for any False result, including a failed lock or a caught exception, so a lock
        ' failure logs two messages. When there is no channel, nothing is logged.
        Me.RTContext.LogErrorMessage(String.Format(Me.RTContext.GetRuntimeDictionaryMessage(CRTDefaultTranslator.KEY_CANNOT_SET_CHANNEL_X_PARAMETERS), m_Channel.ChannelId))
      End If
      Tracer.LeaveMethod(aResult)
    End Try
    Return aResult
  End Function

  Public Sub New(aRTContext As CRTContext, aChannel As IRTChannel, aTracer As CMethodTracer)
    MyBase.New(aRTContext, aTracer)
    m_Channel = aChannel
  End Sub

  Public ReadOnly Property Channel() As IRTChannel
    Get
      Return m_Channel
    End Get
  End Property

End Class
