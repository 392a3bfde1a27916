Imports System.Reflection
Imports MIDETRA.DTM.Global.Tracing

''' =========================================================================================================================
''' Class: CRTFdtContainerInterface
''' -------------------------------------------------------------------------------------------------------------------------
''' <summary>   Helper class that wraps all possible calls from the DTM application to
'''             the container. 
''' 
'''             Each method checks if the container exists and if not it throws
'''             an exception that should be noticed to Jig.
''' 
'''             Each method catches exceptions that might be thrown by the container so
'''             that the DTM application won't face any problems. When this occurs
'''             the traces should help in finding the bug. </summary>
''' =========================================================================================================================
<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Public Class CRTFdtContainerInterface
    Inherits CRTInterfaceWrapper
    Implements Jigfdt.Fdt100.IFdtContainer, Jigfdt.Fdt100.IDtmEvents, Jigfdt.Fdt100.IFdtDialog, Jigfdt.Fdt100.IFdtActiveX

#Region " Constants "

    ''' <summary>
    ''' Every throw of these messages is caught in the same method, so the text reaches only the
    ''' trace and never the caller.
    ''' </summary>
    Private Const FDTCONT_REF_NOT_SET As String = "FDT-Container reference was not set."
    Private Const INVALID_FDT_CALL As String = "FDT call doesn't match FDT state."

#End Region


    'Reference to the FDT functionality in the container part.
    Private m_FdtContainer As Jigfdt.Fdt100.IFdtContainer = Nothing
    ''' <summary>
    ''' Holds only the message text, not its systemTag. OutputBufferedMessages replays every entry
    ''' with RTContext.SystemTag.
    ''' </summary>
    Private m_MessageQueue As New System.Collections.Queue
    Private m_AppClosedTasks As New CRTTaskList
    Private m_LoggingMode As RTLogErrorsMode = RTLogErrorsMode.lemOn
    ''' <summary>
    ''' Counts nested UserDialog calls currently in progress. It is raised and lowered only in
    ''' UserDialog.
    ''' </summary>
    Private m_nUserDialogsInvoked As Integer = 0 'Indicates if the DTM is currently doing a "UserDialog" call-back.

#Region " Enums "

    ''' <summary>
    ''' lemOn forwards to the container or queues when none is set. lemOff only traces. lemQueue
    ''' always queues.
    ''' </summary>
    Public Enum RTLogErrorsMode
        lemOn = 0
        lemOff = 1
        lemQueue = 2
    End Enum

#End Region


    '** IFdtDtm

    ''' -------------------------------------------------------------------------------------------------------------------------
    ''' <summary>   Query the path to the XML-schema. </summary>
    ''' -------------------------------------------------------------------------------------------------------------------------
    Public Overridable Function GetXmlSchemaPath() As String Implements Jigfdt.Fdt100.IFdtContainer.GetXmlSchemaPath
        Tracer.EnterMethod(System.Reflection.MethodInfo.GetCurrentMethod)
        Dim result As String = String.Empty

        Try
            If m_FdtContainer Is Nothing Then Throw New System.InvalidOperationException(FDTCONT_REF_NOT_SET)

            'Note: Since each call may read or set properties the call queue cannot be used for async execution.

            FlushAsyncCalls()

            ' Unlike LockDataSet, this method has no FdtState check, so the FdtContainer setter
            ' can call it in any state. On failure it returns String.Empty, which the setter
            ' stores as the schema path.
            result = m_FdtContainer.GetXmlSchemaPath

        Catch ex As Exception
            ' Exceptions never leave these wrappers. The return value falls back to its initial
            ' default: String.Empty or False.
            Tracer.ReportException(ex)
        Finally
            ' LeaveMethod in Finally traces the value actually returned, including the default
            ' after a failure.
            Tracer.LeaveMethod(result)
        End Try

        Return result
    End Function

    ''' -------------------------------------------------------------------------------------------------------------------------
    ''' <summary>   Locks the data set. </summary>
    ''' -------------------------------------------------------------------------------------------------------------------------
    Public Overridable Function LockDataSet(ByVal systemTag As String) As Boolean Implements Jigfdt.Fdt100.IFdtContainer.LockDataSet
        Tracer.EnterMethod(System.Reflection.MethodInfo.GetCurrentMethod, systemTag)
        Dim result As Boolean = False

        Try
            'Check if the DTM is allowed to start this method.
            If Not (RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsConfigured Or _
               RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsGoingOffline Or _
               RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsOnline Or _
               RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsGoingOnline Or _
               RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsCommunicationSet) _
            Then
                Throw New System.InvalidOperationException(INVALID_FDT_CALL)
            End If

            If m_FdtContainer Is Nothing Then Throw New System.InvalidOperationException(FDTCONT_REF_NOT_SET)

            'Note: Since each call may read or set properties the call queue cannot be used for async execution.

            FlushAsyncCalls()


            result = m_FdtContainer.LockDataSet(systemTag)

        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod(result)
        End Try

        Return result
    End Function

    ''' -------------------------------------------------------------------------------------------------------------------------
    ''' <summary>   stores current DataSet into container system. </summary>
    ''' -------------------------------------------------------------------------------------------------------------------------
    Public Overridable Function SaveRequest(ByVal systemTag As String) As Boolean Implements Jigfdt.Fdt100.IFdtContainer.SaveRequest
        Tracer.EnterMethod(System.Reflection.MethodInfo.GetCurrentMethod, systemTag)
        Dim result As Boolean = False

        Try
            'Check if the DTM is allowed to start this method.
            If Not (RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsConfigured Or _
               RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsGoingOffline Or _
               RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsOnline Or _
               RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsGoingOnline Or _
               RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsCommunicationSet) _
            Then
                Throw New System.InvalidOperationException(INVALID_FDT_CALL)
            End If

            If m_FdtContainer Is Nothing Then Throw New System.InvalidOperationException(FDTCONT_REF_NOT_SET)

            'Note: Since each call may read or set properties the call queue cannot be used for async execution.

            FlushAsyncCalls()

            result = m_FdtContainer.SaveRequest(systemTag)

        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod(result)
        End Try

        Return result
    End Function

    ''' -------------------------------------------------------------------------------------------------------------------------
    ''' <summary>   Unlocks the data set. </summary>
    ''' -------------------------------------------------------------------------------------------------------------------------
    Public Overridable Function UnlockDataSet(ByVal systemTag As String) As Boolean Implements Jigfdt.Fdt100.IFdtContainer.UnlockDataSet
        Tracer.EnterMethod(System.Reflection.MethodInfo.GetCurrentMethod, systemTag)
        Dim result As Boolean = False

        Try
            'Check if the DTM is allowed to start this method.
            If Not (RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsConfigured Or _
               RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsGoingOffline Or _
               RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsOnline Or _
               RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsGoingOnline Or _
               RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsCommunicationSet) _
            Then
                Throw New System.InvalidOperationException(INVALID_FDT_CALL)
            End If

            If m_FdtContainer Is Nothing Then Throw New System.InvalidOperationException(FDTCONT_REF_NOT_SET)

            'Note: Since each call may read or set properties the call queue cannot be used for async execution.

            FlushAsyncCalls()

            result = m_FdtContainer.UnlockDataSet(systemTag)

        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod(result)
        End Try

        Return result
    End Function

    '** IDtmEvents

    ''' -------------------------------------------------------------------------------------------------------------------------
    ''' <summary>   This function will be executed when a JobCondition is fulfilled.
    '''             This is normally used to shutdown the application.
    '''             But it can also be used as a notification to the container to play a sound,
    '''             start a timer, etc... </summary>
    ''' -------------------------------------------------------------------------------------------------------------------------
    Public Overridable Sub OnApplicationClosed(ByVal invokeId As String) Implements Jigfdt.Fdt100.IDtmEvents.OnApplicationClosed
        Tracer.EnterMethod(System.Reflection.MethodInfo.GetCurrentMethod, invokeId)

        Try
            If m_FdtContainer Is Nothing Then Throw New System.InvalidOperationException(FDTCONT_REF_NOT_SET)

            'Note: Since this call can only be triggered by the Container with a new RTContext setting it to readonly can cause unexpected crashes.
            'Note: Since each call may read or set properties the call queue cannot be used for async execution.

            FlushAsyncCalls()

            ' The container object must also implement IDtmEvents. A failing cast or call is
            ' caught below, and TaskHasFinished is then skipped.
            CType(m_FdtContainer, Jigfdt.Fdt100.IDtmEvents).OnApplicationClosed(invokeId)

            'Notify the call queue of this application that it's tasks are done.
            m_AppClosedTasks.TaskHasFinished(invokeId, True)

        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    ''' -------------------------------------------------------------------------------------------------------------------------
    ''' <summary>   When a channel is called and the OPC Server crashes or is shutdown 
    '''             then normally the DTM is removed from RAM but its function stays
    '''             in the memory of the FDT Container. FDT 1.1 now introduces this
    '''             function which reports these cases so that the FDT Container can
    '''             then free the memory. </summary>
    ''' -------------------------------------------------------------------------------------------------------------------------
    Public Overridable Sub OnChannelFunctionChanged(ByVal systemTag As String, ByVal channelPath As String) Implements Jigfdt.Fdt100.IDtmEvents.OnChannelFunctionChanged
        Tracer.EnterMethod(System.Reflection.MethodInfo.GetCurrentMethod, systemTag, channelPath)

        Try
            If m_FdtContainer Is Nothing Then Throw New System.InvalidOperationException(FDTCONT_REF_NOT_SET)

            'Note: Since each call may read or set properties the call queue cannot be used for async execution.

            FlushAsyncCalls()


            CType(m_FdtContainer, Jigfdt.Fdt100.IDtmEvents).OnChannelFunctionChanged(systemTag, channelPath)

        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    Public Overridable Sub OnDownloadFinished(ByVal invokeId As String, ByVal success As Boolean) Implements Jigfdt.Fdt100.IDtmEvents.OnDownloadFinished
        Tracer.EnterMethod(System.Reflection.MethodInfo.GetCurrentMethod, invokeId, success)

        Try
            If m_FdtContainer Is Nothing Then Throw New System.InvalidOperationException(FDTCONT_REF_NOT_SET)

            'Note: Since each call may read or set properties the call queue cannot be used for async execution.

            FlushAsyncCalls()


            CType(m_FdtContainer, Jigfdt.Fdt100.IDtmEvents).OnDownloadFinished(invokeId, success)

        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    Public Overridable Sub OnErrorMessage(ByVal systemTag As String, ByVal errorMessage As String) Implements Jigfdt.Fdt100.IDtmEvents.OnErrorMessage
        ' A Static local in an instance method keeps one value per instance across calls.
        Static s_inprocess As Integer = 0
        Dim aMethod As MethodBase = MethodInfo.GetCurrentMethod

        'Prevent recursive call.
        If s_inprocess > 0 Then
            ' Skipping two frames leaves out this call and its immediate caller, so only an outer
            ' OnErrorMessage further down the stack counts as re-entry. A re-entrant call returns
            ' before touching s_inprocess or tracing, and the message is dropped.
            Dim trace As New StackTrace(2)
            Dim thisMethod As MethodBase = MethodBase.GetMethodFromHandle(aMethod.MethodHandle)
            Dim i As Int32
            For i = 0 To trace.FrameCount - 1
                Dim stackFrame As StackFrame = trace.GetFrame(i)
                If thisMethod.Equals(stackFrame.GetMethod) Then
                    Return
                End If
            Next
        End If

        ' The counter is raised only after the guard, and the Finally block lowers it. The early
        ' Returns for queued and lemOff messages therefore still leave it balanced.
        System.Threading.Interlocked.Increment(s_inprocess)
        Tracer.EnterMethod(aMethod, systemTag, errorMessage)

        Try
            ' Written to an attached debugger for every non-re-entrant message, whatever the
            ' logging mode or container state.
            Debugger.Log(2, systemTag, errorMessage & System.Environment.NewLine)

            'Note: Since each call may read or set properties the call queue cannot be used for async execution.

            'Note: Since this call may be triggered by other threads running in one of the AppDomains 
            '      the RTContext must not be set to read only.

            'Only write into queue when specified or when no container exists.
            If (m_LoggingMode = RTLogErrorsMode.lemOn AndAlso m_FdtContainer Is Nothing) OrElse m_LoggingMode = RTLogErrorsMode.lemQueue Then
                ' Queued messages stay until LogErrorsMode is switched to lemOn or a container is
                ' assigned while the mode is lemOn. The lemQueue mode itself never drains the
                ' queue.
                SyncLock m_MessageQueue.SyncRoot
                    m_MessageQueue.Enqueue(errorMessage)
                End SyncLock
                Tracer.ReportMessage(aMethod, errorMessage, "queues message", ITracer.RTSeverity.inform)
                Return
            Else
                Tracer.ReportMessage(errorMessage, ITracer.RTSeverity.inform)
            End If

            'When the on-off button above the tracer window is set to off then do not forward to the FDT-Container.
            If m_LoggingMode = RTLogErrorsMode.lemOff Then Return

            Dim oCallQueue As CRTCallQueue = RTContext.DtmInterface.CallQueue
            'Reduce the amount of thread calls in Basic 2 mode.
            'In Basic 0 mode this will cause no overhead.
            If oCallQueue.MarshalRequired Then
                ' The target is looked up by name with NonPublic Or Instance. Renaming
                ' InternalOnErrorMessage, or making it Public or Shared, makes GetMethod return
                ' Nothing here. No FlushAsyncCalls is done on this path.
                oCallQueue.AsyncInvoke( _
                 Me, Me.GetType.GetMethod("InternalOnErrorMessage", BindingFlags.NonPublic Or BindingFlags.Instance), _
                   systemTag, _
                   errorMessage _
                )
            Else
                ' Without marshalling, pending queued calls are flushed first and the message is
                ' delivered on the current thread.
                FlushAsyncCalls()
                InternalOnErrorMessage(systemTag, errorMessage)
            End If
            oCallQueue = Nothing

        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod()
            System.Threading.Interlocked.Decrement(s_inprocess)
        End Try
    End Sub

    ''' <summary>
    ''' When no container is set, the message is dropped without queueing. The async path can reach
    ''' this after the container has been cleared.
    ''' </summary>
    Protected Sub InternalOnErrorMessage(ByVal systemTag As String, ByVal errorMessage As String)
        If Not (m_FdtContainer Is Nothing) Then
            CType(m_FdtContainer, Jigfdt.Fdt100.IDtmEvents).OnErrorMessage(systemTag, errorMessage)
        End If
    End Sub

    ''' -------------------------------------------------------------------------------------------------------------------------
    ''' <summary>   Needed to flush messages. </summary>
    ''' -------------------------------------------------------------------------------------------------------------------------
    Protected Sub OutputBufferedMessages()
        'Note: This method must be called from an asyncronous thread. Otherwise the setter will not work correctly.

        If Not (m_FdtContainer Is Nothing) Then
            Dim errorMessage As String
            ' Messages leave in arrival order. If the container throws, the loop stops: the
            ' message just dequeued is gone and the rest stay queued.
            Do
                SyncLock m_MessageQueue.SyncRoot
                    If m_MessageQueue.Count = 0 Then Exit Do
                    errorMessage = CStr(m_MessageQueue.Dequeue())
                End SyncLock
                ' RTContext.SystemTag is read on every iteration, so messages are replayed under
                ' the tag current at flush time, not the one they were raised with.
                CType(m_FdtContainer, Jigfdt.Fdt100.IDtmEvents).OnErrorMessage(RTContext.SystemTag, errorMessage)
            Loop
        End If
    End Sub


    ''' -------------------------------------------------------------------------------------------------------------------------
    ''' <summary>   flushes all async calls. </summary>
    ''' -------------------------------------------------------------------------------------------------------------------------
    Protected Sub FlushAsyncCalls()
        ' Runs before each direct container call so that calls queued earlier are processed before
        ' this synchronous one.
        RTContext.DtmInterface.CallQueue.AsyncFlush()
    End Sub

    ''' -------------------------------------------------------------------------------------------------------------------------
    ''' <summary>   Notifies the DTM host application of a function change event
    '''             so that the DTM can update its context, if needed. </summary>
    ''' -------------------------------------------------------------------------------------------------------------------------
    Public Overridable Sub OnFunctionChanged(ByVal systemTag As String) Implements Jigfdt.Fdt100.IDtmEvents.OnFunctionChanged
        Tracer.EnterMethod(System.Reflection.MethodInfo.GetCurrentMethod, systemTag)

        Try
            If m_FdtContainer Is Nothing Then Throw New System.InvalidOperationException(FDTCONT_REF_NOT_SET)

            'Note: Since each call may read or set properties the call queue cannot be used for async execution.

            FlushAsyncCalls()


            CType(m_FdtContainer, Jigfdt.Fdt100.IDtmEvents).OnFunctionChanged(systemTag)

        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub


    Public Overridable Sub OnInvokedFunctionFinished(ByVal invokeId As String, ByVal success As Boolean) Implements Jigfdt.Fdt100.IDtmEvents.OnInvokedFunctionFinished
        Tracer.EnterMethod(System.Reflection.MethodInfo.GetCurrentMethod, invokeId, success)

        Try
            If m_FdtContainer Is Nothing Then Throw New System.InvalidOperationException(FDTCONT_REF_NOT_SET)

            'Note: Since each call may read or set properties the call queue cannot be used for async execution.

            FlushAsyncCalls()

            CType(m_FdtContainer, Jigfdt.Fdt100.IDtmEvents).OnInvokedFunctionFinished(invokeId, success)

        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    Public Overridable Sub OnNavigation(ByVal systemTag As String) Implements Jigfdt.Fdt100.IDtmEvents.OnNavigation
        Tracer.EnterMethod(System.Reflection.MethodInfo.GetCurrentMethod, systemTag)

        Try
            If m_FdtContainer Is Nothing Then Throw New System.InvalidOperationException(FDTCONT_REF_NOT_SET)

            'Note: Since each call may read or set properties the call queue cannot be used for async execution.

            FlushAsyncCalls()


            CType(m_FdtContainer, Jigfdt.Fdt100.IDtmEvents).OnNavigation(systemTag)

        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    Public Overridable Sub OnOnlineStateChanged(ByVal systemTag As String, ByVal onlineState As Boolean) Implements Jigfdt.Fdt100.IDtmEvents.OnOnlineStateChanged
        Tracer.EnterMethod(System.Reflection.MethodInfo.GetCurrentMethod, systemTag, onlineState)

        Try
            If m_FdtContainer Is Nothing Then Throw New System.InvalidOperationException(FDTCONT_REF_NOT_SET)

            'Note: Since each call may read or set properties the call queue cannot be used for async execution.

            FlushAsyncCalls()


            CType(m_FdtContainer, Jigfdt.Fdt100.IDtmEvents).OnOnlineStateChanged(systemTag, onlineState)

        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    Public Overridable Sub OnParameterChanged(ByVal systemTag As String, ByVal parameter As String) Implements Jigfdt.Fdt100.IDtmEvents.OnParameterChanged
        Tracer.EnterMethod(System.Reflection.MethodInfo.GetCurrentMethod, systemTag, parameter)

        Try
            If m_FdtContainer Is Nothing Then Throw New System.InvalidOperationException(FDTCONT_REF_NOT_SET)

            'Note: Since each call may read or set properties the call queue cannot be used for async execution.

            FlushAsyncCalls()


            CType(m_FdtContainer, Jigfdt.Fdt100.IDtmEvents).OnParameterChanged(systemTag, parameter)

        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    Public Overridable Sub OnPreparedToRelease(ByVal systemTag As String) Implements Jigfdt.Fdt100.IDtmEvents.OnPreparedToRelease
        Tracer.EnterMethod(System.Reflection.MethodInfo.GetCurrentMethod, systemTag)

        Try
            If m_FdtContainer Is Nothing Then Throw New System.InvalidOperationException(FDTCONT_REF_NOT_SET)

            'Note: Since each call may read or set properties the call queue cannot be used for async execution.

            FlushAsyncCalls()


            CType(m_FdtContainer, Jigfdt.Fdt100.IDtmEvents).OnPreparedToRelease(systemTag)

        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    Public Overridable Sub OnPreparedToReleaseCommunication(ByVal systemTag As String) Implements Jigfdt.Fdt100.IDtmEvents.OnPreparedToReleaseCommunication
        Tracer.EnterMethod(System.Reflection.MethodInfo.GetCurrentMethod, systemTag)

        Try
            If m_FdtContainer Is Nothing Then Throw New System.InvalidOperationException(FDTCONT_REF_NOT_SET)

            'Note: Since each call may read or set properties the call queue cannot be used for async execution.

            FlushAsyncCalls()


            CType(m_FdtContainer, Jigfdt.Fdt100.IDtmEvents).OnPreparedToReleaseCommunication(systemTag)

        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    Public Overridable Sub OnPrint(ByVal systemTag As String, ByVal functionCall As String) Implements Jigfdt.Fdt100.IDtmEvents.OnPrint
        Tracer.EnterMethod(System.Reflection.MethodInfo.GetCurrentMethod, systemTag, functionCall)

        Try
            If m_FdtContainer Is Nothing Then Throw New System.InvalidOperationException(FDTCONT_REF_NOT_SET)

            'Note: Since each call may read or set properties the call queue cannot be used for async execution.

            FlushAsyncCalls()


            CType(m_FdtContainer, Jigfdt.Fdt100.IDtmEvents).OnPrint(systemTag, functionCall)

        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    Public Overridable Sub OnProgress(ByVal systemTag As String, ByVal title As String, ByVal percent As Short, ByVal show As Boolean) Implements Jigfdt.Fdt100.IDtmEvents.OnProgress
        Tracer.EnterMethod(System.Reflection.MethodInfo.GetCurrentMethod, systemTag, title, percent, show)

        Try
            If m_FdtContainer Is Nothing Then Throw New System.InvalidOperationException(FDTCONT_REF_NOT_SET)

            'Note: Since each call may read or set properties the call queue cannot be used for async execution.

            FlushAsyncCalls()


            CType(m_FdtContainer, Jigfdt.Fdt100.IDtmEvents).OnProgress(systemTag, title, percent, show)

        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    Public Overridable Sub OnScanResponse(ByVal invokeId As String, ByVal response As String) Implements Jigfdt.Fdt100.IDtmEvents.OnScanResponse
        Tracer.EnterMethod(System.Reflection.MethodInfo.GetCurrentMethod, invokeId, response)

        Try
            If m_FdtContainer Is Nothing Then Throw New System.InvalidOperationException(FDTCONT_REF_NOT_SET)

            'Note: Since each call may read or set properties the call queue cannot be used for async execution.

            FlushAsyncCalls()


            CType(m_FdtContainer, Jigfdt.Fdt100.IDtmEvents).OnScanResponse(invokeId, response)

        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    Public Overridable Sub OnUploadFinished(ByVal invokeId As String, ByVal success As Boolean) Implements Jigfdt.Fdt100.IDtmEvents.OnUploadFinished
        Tracer.EnterMethod(System.Reflection.MethodInfo.GetCurrentMethod, invokeId, success)

        Try
            If m_FdtContainer Is Nothing Then Throw New System.InvalidOperationException(FDTCONT_REF_NOT_SET)

            'Note: Since each call may read or set properties the call queue cannot be used for async execution.

            FlushAsyncCalls()


            CType(m_FdtContainer, Jigfdt.Fdt100.IDtmEvents).OnUploadFinished(invokeId, success)

        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    '** IFdtDialog

    ''' -------------------------------------------------------------------------------------------------------------------------
    ''' <summary>   Simple interface to open a dialog as a part of the DTM. </summary>
    ''' -------------------------------------------------------------------------------------------------------------------------
    Public Overridable Function UserDialog(ByVal systemTag As String, ByVal userMessage As String) As String Implements Jigfdt.Fdt100.IFdtDialog.UserDialog
        Tracer.EnterMethod(System.Reflection.MethodInfo.GetCurrentMethod, systemTag, userMessage)
        Dim result As String = String.Empty

        ' Finally always decrements, so the increment must happen exactly once and never be
        ' skipped by an exception. A counter rather than a flag keeps IsUserDialogInvoked True
        ' while nested dialogs are open.
        m_nUserDialogsInvoked += 1 'Must be before try statement.

        Try
            If m_FdtContainer Is Nothing Then Throw New System.InvalidOperationException(FDTCONT_REF_NOT_SET)

            'Note: Since each call may read or set properties the call queue cannot be used for async execution.

            FlushAsyncCalls()


            result = CType(m_FdtContainer, Jigfdt.Fdt100.IFdtDialog).UserDialog(systemTag, userMessage)

        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            m_nUserDialogsInvoked -= 1
            Tracer.LeaveMethod(result)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Stays True until the outermost UserDialog call returns. For example, two nested calls give
    ''' 2, then 1, then 0.
    ''' </summary>
    Public ReadOnly Property IsUserDialogInvoked() As Boolean
        Get
            Return m_nUserDialogsInvoked > 0
        End Get
    End Property

    '** IFdtActiveX

    ''' -------------------------------------------------------------------------------------------------------------------------
    ''' <summary>   Sends a message to the parent application to close the control. </summary>
    ''' -------------------------------------------------------------------------------------------------------------------------
    Public Overridable Function CloseActiveXControlRequest(ByVal invokeId As String) As Boolean Implements Jigfdt.Fdt100.IFdtActiveX.CloseActiveXControlRequest
        Tracer.EnterMethod(System.Reflection.MethodInfo.GetCurrentMethod, invokeId)
        Dim result As Boolean = False

        Try
            If m_FdtContainer Is Nothing Then Throw New System.InvalidOperationException(FDTCONT_REF_NOT_SET)

            'Note: Since each call was  triggered by CRTDtmInterface.OnClosingOpenForm & CRTFdtUserInterfaceWrapper.ActiveXControlClosed the call queue cannot be used for async execution.
            FlushAsyncCalls()

            result = CType(m_FdtContainer, Jigfdt.Fdt100.IFdtActiveX).CloseActiveXControlRequest(invokeId)
            ' A True result leaves the task open; OnApplicationClosed with the same invokeId later
            ' marks it finished with True. An exception marks nothing.
            If result = False Then
                'Notify the call queue that this task won't run at all.
                m_AppClosedTasks.TaskHasFinished(invokeId, False)
            End If
        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod(result)
        End Try

        Return result
    End Function

    ''' -------------------------------------------------------------------------------------------------------------------------
    ''' <summary>   displays the activeX content. </summary>
    ''' -------------------------------------------------------------------------------------------------------------------------
    Public Overridable Function OpenActiveXControlRequest(ByVal systemTag As String, ByVal functionCall As String) As Boolean Implements Jigfdt.Fdt100.IFdtActiveX.OpenActiveXControlRequest
        Tracer.EnterMethod(System.Reflection.MethodInfo.GetCurrentMethod, systemTag, functionCall)
        Dim result As Boolean = False

        Try
            If m_FdtContainer Is Nothing Then Throw New System.InvalidOperationException(FDTCONT_REF_NOT_SET)

            'Note: Since each call may read or set properties the call queue cannot be used for async execution.
            FlushAsyncCalls()

            result = CType(m_FdtContainer, Jigfdt.Fdt100.IFdtActiveX).OpenActiveXControlRequest(systemTag, functionCall)

        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod(result)
        End Try

        Return result
    End Function


    Public Sub New(ByVal aRTContext As CRTContext)
        MyBase.New(aRTContext)
    End Sub

    Public Property FdtContainer() As Jigfdt.Fdt100.IFdtContainer
        Get
            Return m_FdtContainer
        End Get
        Set(ByVal Value As Jigfdt.Fdt100.IFdtContainer)

            ' Only a change from a set container to Nothing clears the call queue and releases the
            ' COM object. Replacing one container directly with another skips both steps.
            If Value Is Nothing AndAlso Not (m_FdtContainer Is Nothing) Then
                'IMPORTANT: Must clear the call queue so that no async calls are processed between releasing the interface and the next container's access.
                RTContext.DtmInterface.CallQueue.AsyncClear()
                ' ReleaseComObject applies only to runtime callable wrappers. A managed container
                ' implementation is just dropped.
                If System.Runtime.InteropServices.Marshal.IsComObject(m_FdtContainer) Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_FdtContainer)
                End If
            End If

            ' The field must be assigned before OutputBufferedMessages and GetXmlSchemaPath run,
            ' because both read m_FdtContainer.
            m_FdtContainer = Value

            'New in FDT1.2 is the schema resolving.
            If Not (m_FdtContainer Is Nothing) Then

                'Send all buffered out messages to the Tracer.
                If m_LoggingMode = RTLogErrorsMode.lemOn Then OutputBufferedMessages()

                'Buffer schema path in case the .Net AppDomains are used in the container.
                RTContext.XmlHelpers.SchemaPath = GetXmlSchemaPath()
            End If

        End Set
    End Property

    ''' -------------------------------------------------------------------------------------------------------------------------
    ''' <summary>   keeps track of tasks to release. </summary>
    ''' -------------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property AppClosedTasks() As CRTTaskList
        Get
            Return m_AppClosedTasks
        End Get
    End Property

    ''' -------------------------------------------------------------------------------------------------------------------------
    ''' <summary>   Determines whether or not to buffer errors. </summary>
    ''' -------------------------------------------------------------------------------------------------------------------------
    Public Property LogErrorsMode() As RTLogErrorsMode
        Get
            Return m_LoggingMode
        End Get

        Set(ByVal Value As RTLogErrorsMode)
            'If m_LoggingMode = Value, there is no need to change the instance variable marked with setter and getter.
            If Value <> m_LoggingMode Then
                m_LoggingMode = Value
                ' If no container is set yet, OutputBufferedMessages does nothing and the messages
                ' remain queued. Switching away from lemOn never discards them.
                If m_LoggingMode = RTLogErrorsMode.lemOn Then OutputBufferedMessages()

            End If
        End Set
    End Property

    ''' <summary>Copies all variables to the new instance.</summary>
    Public Overridable Sub CopyTo(ByVal aNewInstance As CRTFdtContainerInterface)
        ' These are reference assignments, so both instances share one queue, one task list and
        ' one COM reference. Setting FdtContainer to Nothing on either instance calls
        ' ReleaseComObject on the shared object. m_nUserDialogsInvoked is not copied.
        aNewInstance.m_FdtContainer = m_FdtContainer
        aNewInstance.m_MessageQueue = m_MessageQueue
        aNewInstance.m_AppClosedTasks = m_AppClosedTasks
        aNewInstance.m_LoggingMode = m_LoggingMode
    End Sub
End Class
'End namespace MIDETRA.DTM.FDT.Runtime
