' Drives one device's communication from a DTM through an external communication sink. It
' connects, runs an init/validation exchange, sends read and write transactions grouped under
' string ids, and disconnects once nothing is left to do. Callers queue commands with
' AddDataExchangeRequest and start a group with ExecuteDataExchangeRequests. Responses come back
' through OnConnectResponse, OnTransactionResponse and OnDisconnectResponse, and each of these
' re-enters ProcessWaitingRequests to send the next transaction. All shared state is guarded by
' m_CommLock, which is released around every outgoing call and callback, so state may have changed
' after any such call. A watchdog task per running group reports stalls and queues
' AbortCommunication on timeout.
Option Strict Off
Option Explicit On 

Imports System.Windows.Forms
Imports MIDETRA.DTM.FDT.Runtime.Comm

''' <summary>
''' Private helpers that call Monitor.Exit(m_CommLock) expect the caller to hold the lock exactly
''' once. If it were held more than once, Exit would only lower the count and the lock would stay
''' held while external code runs.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class CRTCommunicator
    Private m_RTContext As CRTContext
    Private m_FdtStateChange As DFdtStateChange = Nothing
    Private m_CommProtocolObject As CRTCommProtocol = Nothing
    Private m_CommunicationSink As CRTFdtCommunicationInterface = Nothing
    ''' <summary>
    ''' By default, a failed transaction aborts the rest of its group (see OnTransactionResponse).
    ''' </summary>
    Private m_ErrorBehavior As RTCommunicationErrorBehavior = RTCommunicationErrorBehavior.cebAbortTransactions
    ''' <summary>
    ''' By default, groups are served newest first, and a group that just sent is moved to the front
    ''' of m_GrpColl.
    ''' </summary>
    Private m_GroupConcurrency As RTCommunicationGroupConcurrency = RTCommunicationGroupConcurrency.cgcRoundRobbin
    ''' <summary>
    ''' Number of re-sends allowed for a transaction that fails with a communication error; 0 means
    ''' no retry.
    ''' </summary>
    Private m_nCommErrorRetries As Integer = 0
    ''' <summary>
    ''' Bookkeeping for one group of transactions. nCount counts its transactions, nDone those
    ''' finished with any result, and nPending those sent and not yet answered. Progress is a
    ''' percentage derived from nDone and nCount.
    ''' </summary>
    Private Class CRTRequestGroup
        Public Enum RTGroupTransactionStatus
            gtsAborted = -1
            gtsNotRequested = 0
            gtsRequested = 1
            gtsCompleted = 2
        End Enum
        Public GroupId As String
        Public nCount As Integer
        Public nDone As Integer
        Public nPending As Integer
        ''' <summary>
        ''' Both start at -1 so that the first computed progress, even 0, counts as a change and is
        ''' reported.
        ''' </summary>
        Public fProgress As Single
        Public nLastProgress As Short
        Public Status As RTGroupTransactionStatus
        Public Originator As IRTProgress
        Public ExtraData As Object
    End Class

    ''' <summary>
    ''' The group and transaction whose response is being handled. They are set only inside
    ''' OnTransactionResponse and restored afterwards, so the Current* public methods work only when
    ''' called from within that handling.
    ''' </summary>
    Private m_CurrentGroup As CRTRequestGroup = Nothing
    Private m_CurrentTransaction As CRTTransaction = Nothing
    ''' <summary>
    ''' Keyed by GroupId. Its order decides which group ProcessWaitingRequests serves first.
    ''' </summary>
    Private m_GrpColl As New Collection
    ''' <summary>
    ''' Keyed by TransactionId. Its order is the send order within a group.
    ''' </summary>
    Private m_TaColl As New Collection
    ''' <summary>
    ''' Ids of requests sent and still awaiting a response: transaction ids and comm-init ids. While
    ''' it is non-empty, no new transaction is sent and no disconnect starts.
    ''' </summary>
    Private m_ReqTransactionsColl As New Collection
    ''' <summary>
    ''' Invoke id of the connect or disconnect request in flight. Responses with any other id are
    ''' ignored.
    ''' </summary>
    Private m_InvokeId As String = ""
    ''' <summary>
    ''' Count of OpenConnection holds. While it is above zero, the idle auto-disconnect in
    ''' CheckProgress is suppressed unless a shutdown is pending.
    ''' </summary>
    Private m_nExternConnections As Integer = 0
    ''' <summary>
    ''' Above zero while OnTransactionResponse is processing. This blocks nested sends and
    ''' auto-disconnect.
    ''' </summary>
    Private m_nTransactionResponseDepth As Integer = 0
    ''' <summary>
    ''' Re-entry guard for clear-all. Callbacks fired during a clear-all cannot start another clear.
    ''' </summary>
    Private m_nClearAllDepth As Integer = 0

    Public Enum RTCommunicatorCommState
        ccsOffline = 0
        ccsConnecting = 1
        ccsValidating = 2
        ccsValidConnected = 3
        ccsInvalidConnected = 4
        ccsDisconnecting = 5
    End Enum
    Private m_CommState As RTCommunicatorCommState = RTCommunicatorCommState.ccsOffline
    ''' <summary>
    ''' State to restore if a connect or disconnect request is refused or its response is rejected.
    ''' </summary>
    Private m_OldCommState As RTCommunicatorCommState = RTCommunicatorCommState.ccsOffline

    ''' <summary>
    ''' A non-empty value means a shutdown was requested. It is reported back to
    ''' m_ShutDownOriginator with this id when communication ends.
    ''' </summary>
    Private m_ShutDownInvokeId As String = ""
    Private m_ShutDownOriginator As IRTProgress = Nothing

    ''' <summary>
    ''' Set by RepeatCurrentTransaction. While it is non-zero, OnTransactionResponse does not send
    ''' the next request, and DelayTimeout does so after sleeping.
    ''' </summary>
    Private m_nMillisecondsDelay As Integer
    Private m_CommLock As New Object

    Public Sub New(ByVal aRTContext As CRTContext)
        m_RTContext = aRTContext
        ' Goes through the property setter so the watchdog cycle time is also set, to 60000 \ 20 =
        ' 3000 ms.
        WatchDogTimeout = 60000
    End Sub

    Public Delegate Sub DFdtStateChange(ByVal aNewState As CRTDtmInterface.RTDtmFdtState)

    ''' <summary>
    ''' The state always changes. The DtmEvent notification, which carries the old state, is raised
    ''' only at the outermost level, so a handler that changes the state again does not trigger a
    ''' nested notification.
    ''' </summary>
    Private Sub ChangeCommState(ByVal aNewCommState As RTCommunicatorCommState)
        Static RecursionCounter As Integer = 0
        If aNewCommState <> m_CommState Then
            Dim aOldCommState As RTCommunicatorCommState = m_CommState
            m_CommState = aNewCommState
            RecursionCounter += 1
            Try
                If RecursionCounter = 1 Then RTContext.DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.CommStateChanged, aOldCommState)
            Finally
                RecursionCounter -= 1
            End Try
        End If
    End Sub

    Private Sub PublishFdtStateChange(ByVal aNewFdtState As CRTDtmInterface.RTDtmFdtState)
        ' The delegate is copied to a local so a concurrent reset of the property between the test
        ' and the call cannot leave a null to invoke.
        Dim aStateChange As DFdtStateChange = m_FdtStateChange
        If Not aStateChange Is Nothing Then
            aStateChange(aNewFdtState)
        End If
    End Sub

    ''' <summary>
    ''' Counts unfinished transactions in running groups only. For example, groups with 5/2 and 3/3
    ''' (count/done) in requested state give 3.
    ''' </summary>
    Private Function GetBusyTransactionsCount() As Integer
        GetBusyTransactionsCount = 0
        Dim aItem As CRTRequestGroup
        For Each aItem In m_GrpColl
            If aItem.Status = CRTRequestGroup.RTGroupTransactionStatus.gtsRequested Then GetBusyTransactionsCount += aItem.nCount - aItem.nDone
        Next aItem
    End Function

    ''' <summary>
    ''' Recomputes a group's percentage and restarts its watchdog task when it moves. The originator
    ''' is told only when the whole-number value changes; for example 3 of 8 done gives 37.5, stored
    ''' as 38. When nDone reaches nCount the group is completed and the originator is notified. Both
    ''' callbacks run with the lock released. Whether or not a group is passed, the outermost call
    ''' then checks whether communication is idle and, if so, starts a disconnect.
    ''' </summary>
    Private Sub CheckProgress(ByVal aGroup As CRTRequestGroup)
        Static RecursionCounter As Integer = 0
        If Not aGroup Is Nothing Then
            RecursionCounter += 1
            Try
                If aGroup.nCount > 0 Then
                    Dim aNewProgress As Single = (100 * aGroup.nDone) / aGroup.nCount
                    If aNewProgress <> aGroup.fProgress Then
                        aGroup.fProgress = aNewProgress
                        m_WatchDog.RestartTask(aGroup.GroupId)
                        Dim anOldProgress As Short = aGroup.nLastProgress
                        aGroup.nLastProgress = aNewProgress
                        If aGroup.nLastProgress <> anOldProgress Then
                            ' The lock is released so the originator may call back into this class
                            ' without deadlocking. Group state may differ when the call returns.
                            System.Threading.Monitor.Exit(m_CommLock)
                            Try
                                aGroup.Originator.OnProcessProgress(aGroup.GroupId, aGroup.nLastProgress, aGroup.ExtraData)
                            Finally
                                System.Threading.Monitor.Enter(m_CommLock)
                            End Try
                        End If
                    End If
                End If
                ' Also true for a group whose count dropped to 0, so an empty group completes at
                ' once.
                If aGroup.nDone = aGroup.nCount Then
                    aGroup.Status = CRTRequestGroup.RTGroupTransactionStatus.gtsCompleted
                    System.Threading.Monitor.Exit(m_CommLock)
                    Try
                        aGroup.Originator.OnProcessFinished(aGroup.GroupId, aGroup.ExtraData)
                    Finally
                        System.Threading.Monitor.Enter(m_CommLock)
                    End Try
                End If
            Finally
                RecursionCounter -= 1
            End Try
        End If

        ' Auto-disconnect happens only with no nested CheckProgress, no response being processed,
        ' no outstanding request, no busy group, and either no external holds or a pending
        ' shutdown. DoDisconnectRequest itself does nothing unless connected.
        If RecursionCounter = 0 AndAlso m_nTransactionResponseDepth = 0 AndAlso m_ReqTransactionsColl.Count = 0 AndAlso _
        (m_nExternConnections = 0 Or m_ShutDownInvokeId.Length > 0) AndAlso GetBusyTransactionsCount() = 0 Then
            DoDisconnectRequest()
        End If
    End Sub

    ''' <summary>
    ''' One step of the validation loop run in Validating state. The protocol object supplies the
    ''' next init request. A non-empty request is sent and tracked in m_ReqTransactionsColl, and its
    ''' response re-enters here from OnTransactionResponse. An empty request ends the loop: the
    ''' state becomes InvalidConnected if the protocol reports validation unfinished, otherwise
    ''' ValidConnected. Returns True only when a request was actually sent.
    ''' </summary>
    Private Function DoCommInitRequest() As Boolean
        If Not m_CommProtocolObject Is Nothing And m_CommState = RTCommunicatorCommState.ccsValidating Then
            Dim aRequest As String = m_CommProtocolObject.CreateRequestXML(RTContext, CRTCommPacket.RTCommSchemaType.cstCommInitRequest, Nothing)
            If aRequest <> "" Then
                ' A pending shutdown stops validation, leaving the connection invalid so the
                ' disconnect can proceed.
                If m_ShutDownInvokeId.Length > 0 Then
                    ChangeCommState(RTCommunicatorCommState.ccsInvalidConnected)
                Else
                    Dim anInvokeId As String = CRTContext.CreateInvokeId
                    ' Registered before sending so a response arriving on another thread during
                    ' the call is recognized.
                    m_ReqTransactionsColl.Add(anInvokeId, anInvokeId)
                    Dim aNewState As Boolean
                    System.Threading.Monitor.Exit(m_CommLock)
                    Try
                        aNewState = CBool(Not m_CommunicationSink Is Nothing AndAlso m_CommunicationSink.TransactionRequest(anInvokeId, aRequest))
                    Finally
                        System.Threading.Monitor.Enter(m_CommLock)
                    End Try
                    If Not aNewState Then
                        ChangeCommState(RTCommunicatorCommState.ccsInvalidConnected)
                        m_ReqTransactionsColl.Remove(anInvokeId)
                        With RTContext
                            .LogErrorMessage(.GetRuntimeDictionaryMessage("cannot_validate_dev_con"))
                        End With
                    Else
                        Dim aGroup As CRTRequestGroup
                        ' The validation round trip counts as progress for waiting groups, so
                        ' their watchdog timers restart instead of timing out during validation.
                        For Each aGroup In m_GrpColl
                            If aGroup.Status = CRTRequestGroup.RTGroupTransactionStatus.gtsRequested Then _
                                m_WatchDog.RestartTask(aGroup.GroupId)
                        Next aGroup

                        Return True
                    End If
                End If
            ElseIf m_CommProtocolObject.ValidationNotFinished Then
                ChangeCommState(RTCommunicatorCommState.ccsInvalidConnected)
            Else
                ChangeCommState(RTCommunicatorCommState.ccsValidConnected)
            End If
        End If
    End Function

    ''' <summary>
    ''' Starts a connect only from Offline with both a sink and a protocol object present. On
    ''' refusal by the sink, the state, invoke id and FDT state are rolled back and an error is
    ''' logged. On acceptance, the result is True unless the state fell back to Offline while the
    ''' lock was released, which can happen if a failing response arrived during the call.
    ''' </summary>
    Private Function DoConnectRequest() As Boolean
        If Not m_CommunicationSink Is Nothing And Not m_CommProtocolObject Is Nothing And _
        m_CommState = RTCommunicatorCommState.ccsOffline Then
            m_InvokeId = CRTContext.CreateInvokeId()
            Dim anXMLString As String = m_CommProtocolObject.CreateRequestXML(RTContext, CRTCommPacket.RTCommSchemaType.cstConnectRequest, Nothing)
            m_OldCommState = m_CommState
            ChangeCommState(RTCommunicatorCommState.ccsConnecting)
            PublishFdtStateChange(CRTDtmInterface.RTDtmFdtState.dfsGoingOnline)
            Dim aNewState As Boolean
            System.Threading.Monitor.Exit(m_CommLock)
            Try
                aNewState = m_CommunicationSink.ConnectRequest(RTContext.DtmInterface, m_InvokeId, m_CommProtocolObject.ProtocolGUID, anXMLString)
            Finally
                System.Threading.Monitor.Enter(m_CommLock)
            End Try
            If aNewState Then
                DoConnectRequest = m_CommState <> RTCommunicatorCommState.ccsOffline
            Else
                ChangeCommState(m_OldCommState)
                m_InvokeId = ""
                PublishFdtStateChange(CRTDtmInterface.RTDtmFdtState.dfsCommunicationSet)
                RTContext.LogErrorMessage(RTContext.GetRuntimeDictionaryMessage("con_rq_to_dev_failed"))
            End If
        End If
    End Function

    ''' <summary>
    ''' Mirror of DoConnectRequest for disconnecting. It runs only in Validating, ValidConnected or
    ''' InvalidConnected. If the sink refuses, the previous state and the online FDT state are
    ''' restored. The result is True only if the state already left the connected states, for
    ''' example because the response arrived during the call.
    ''' </summary>
    Private Function DoDisconnectRequest() As Boolean
        If Not m_CommunicationSink Is Nothing And Not m_CommProtocolObject Is Nothing And IsConnected Then
            m_InvokeId = CRTContext.CreateInvokeId
            Dim anXMLString As String = m_CommProtocolObject.CreateRequestXML(RTContext, CRTCommPacket.RTCommSchemaType.cstDisconnectRequest, Nothing)
            m_OldCommState = m_CommState
            ChangeCommState(RTCommunicatorCommState.ccsDisconnecting)
            PublishFdtStateChange(CRTDtmInterface.RTDtmFdtState.dfsGoingOffline)
            Dim aNewState As Boolean
            System.Threading.Monitor.Exit(m_CommLock)
            Try
                aNewState = m_CommunicationSink.DisconnectRequest(m_InvokeId, anXMLString)
            Finally
                System.Threading.Monitor.Enter(m_CommLock)
            End Try
            If aNewState Then
                DoDisconnectRequest = Not IsConnected
            Else
                ChangeCommState(m_OldCommState)
                m_InvokeId = ""
                PublishFdtStateChange(CRTDtmInterface.RTDtmFdtState.dfsOnline)
                RTContext.LogErrorMessage(RTContext.GetRuntimeDictionaryMessage("discon_rq_to_dev_failed"))
            End If
        End If
    End Function

    ''' <summary>
    ''' Fields are cleared before the callback so a re-entrant call during it cannot report the same
    ''' shutdown twice. Without an originator the request is just dropped.
    ''' </summary>
    Private Sub HandleShutdownState()
        If m_ShutDownInvokeId.Length > 0 And Not m_ShutDownOriginator Is Nothing Then
            Dim anInvokeId As String = m_ShutDownInvokeId
            Dim anOriginator As IRTProgress = m_ShutDownOriginator
            m_ShutDownInvokeId = ""
            m_ShutDownOriginator = Nothing
            System.Threading.Monitor.Exit(m_CommLock)
            Try
                anOriginator.OnProcessFinished(anInvokeId, Nothing)
            Finally
                System.Threading.Monitor.Enter(m_CommLock)
            End Try
        Else
            m_ShutDownInvokeId = ""
            m_ShutDownOriginator = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns to Offline. With abKeepRequests set, the watchdog tasks, outstanding ids and queued
    ''' transactions survive so a reconnect can continue them. Otherwise everything is cleared and
    ''' running groups are aborted through InternalClearDataExchangeRequests.
    ''' </summary>
    Private Sub ResetComm(Optional ByVal abKeepRequests As Boolean = False)
        If Not m_CommProtocolObject Is Nothing Then m_CommProtocolObject.ClearComm()
        ChangeCommState(RTCommunicatorCommState.ccsOffline)
        m_OldCommState = RTCommunicatorCommState.ccsOffline
        m_InvokeId = ""
        If Not abKeepRequests Then
            m_WatchDog.Clear()
            ' A fresh collection is assigned rather than emptied, so enumerators elsewhere over
            ' the old one are unaffected.
            If m_ReqTransactionsColl.Count > 0 Then m_ReqTransactionsColl = New Collection
            InternalClearDataExchangeRequests("")
        End If
    End Sub

    ''' <summary>
    ''' Sends at most one transaction per call. It returns True early when the state is transitional
    ''' or a request or response is already in progress; in those cases the next response will call
    ''' here again. A pending shutdown starts the disconnect and returns False. Otherwise groups are
    ''' scanned in the configured order. In the first requested group with work, initialized
    ''' transactions are sent in collection order until one send succeeds. When not ValidConnected,
    ''' every initialized transaction is failed with a connect error instead, so waiting groups
    ''' complete with errors rather than hang.
    ''' </summary>
    Private Function ProcessWaitingRequests() As Boolean
        ProcessWaitingRequests = True
        If m_CommState = RTCommunicatorCommState.ccsValidConnected Then
            If m_nTransactionResponseDepth > 0 OrElse m_ReqTransactionsColl.Count > 0 Then Return True
        ElseIf m_CommState = RTCommunicatorCommState.ccsValidating OrElse _
        (m_CommState = RTCommunicatorCommState.ccsConnecting Or m_CommState = RTCommunicatorCommState.ccsDisconnecting) Then
            Return True
        End If

        If m_ShutDownInvokeId.Length > 0 Then
            DoDisconnectRequest()
            Return False
        End If

        Dim nGroupStep As Integer
        Dim nStart As Integer
        Dim nGroupsProcessed As Integer = 0
        Dim aGroupConcurrency As RTCommunicationGroupConcurrency = m_GroupConcurrency
        Select Case aGroupConcurrency
            Case RTCommunicationGroupConcurrency.cgcFirstGroupFirst
                nStart = 1
                nGroupStep = 1
            ' Both last-group-first and round robin scan from the end of the collection.
            Case Else
                nStart = m_GrpColl.Count
                nGroupStep = -1
        End Select
        Dim nGroupIndex As Integer = nStart
        Do While nGroupIndex >= 1 And nGroupIndex <= m_GrpColl.Count
            Dim aGroup As CRTRequestGroup = m_GrpColl.Item(nGroupIndex)
            If aGroup.Status = CRTRequestGroup.RTGroupTransactionStatus.gtsRequested And aGroup.nDone < aGroup.nCount Then
                Dim aTransaction As CRTTransaction
                For Each aTransaction In m_TaColl
                    If aTransaction.StatusCode = CRTTransaction.RTTransactionStatusCode.tscInitialized Then
                        If aTransaction.GroupId = aGroup.GroupId Then
                            Dim aRequest As String
                            Dim bNewState As Boolean

                            If m_CommState = RTCommunicatorCommState.ccsValidConnected Then
                                If Not m_CommProtocolObject Is Nothing Then
                                    If aTransaction.DownLoad Then
                                        aRequest = m_CommProtocolObject.CreateRequestXML(RTContext, CRTCommPacket.RTCommSchemaType.cstWriteRequest, aTransaction.Command)
                                    Else
                                        aRequest = m_CommProtocolObject.CreateRequestXML(RTContext, CRTCommPacket.RTCommSchemaType.cstReadRequest, aTransaction.Command)
                                    End If
                                Else
                                    aRequest = ""
                                End If

                                ' An empty request means the protocol object could not build one.
                                ' That is an internal error, and the transaction counts as done
                                ' without being sent.
                                If aRequest <> "" Then
                                    aTransaction.StatusCode = CRTTransaction.RTTransactionStatusCode.tscRequested
                                    ' Recorded before sending so a fast response on another thread
                                    ' finds the id.
                                    m_ReqTransactionsColl.Add(aTransaction.TransactionId, aTransaction.TransactionId)
                                    aGroup.nPending += 1

                                    System.Threading.Monitor.Exit(m_CommLock)
                                    Try
                                        bNewState = CBool(Not m_CommunicationSink Is Nothing AndAlso m_CommunicationSink.TransactionRequest(aTransaction.TransactionId, aRequest))
                                    Finally
                                        System.Threading.Monitor.Enter(m_CommLock)
                                    End Try
                                    If bNewState Then
                                        nGroupsProcessed += 1
                                        Exit For
                                    Else
                                        m_ReqTransactionsColl.Remove(aTransaction.TransactionId)
                                        aTransaction.StatusCode = CRTTransaction.RTTransactionStatusCode.tscRequestErr
                                        aGroup.nDone += 1
                                        aGroup.nPending -= 1
                                    End If
                                Else
                                    aTransaction.StatusCode = CRTTransaction.RTTransactionStatusCode.tscInternalErr
                                    aGroup.nDone += 1
                                End If
                            Else
                                aTransaction.StatusCode = CRTTransaction.RTTransactionStatusCode.tscConnectErr
                                aGroup.nDone += 1
                            End If
                        End If
                    End If
                Next aTransaction
                ' During response handling, the group being handled is checked by
                ' OnTransactionResponse itself afterwards, so it is skipped here.
                If aGroup IsNot m_CurrentGroup Then CheckProgress(aGroup)

                If nGroupsProcessed > 0 Then
                    ' Round robin: the group that sent is moved to index 1. The next scan starts
                    ' from the end and reaches the other groups first. With groups A, B, C and C
                    ' sending, the order becomes C, A, B and the next scan begins at B.
                    If aGroupConcurrency = RTCommunicationGroupConcurrency.cgcRoundRobbin Then
                        ' Index 1 is already the front. The identity check guards against the
                        ' collection having changed while the lock was released.
                        If nGroupIndex > 1 And nGroupIndex <= m_GrpColl.Count Then
                            If m_GrpColl.Item(nGroupIndex) Is aGroup Then
                                m_GrpColl.Remove(nGroupIndex)
                                m_GrpColl.Add(aGroup, aGroup.GroupId, 1)
                            End If
                        End If
                    End If
                    Exit Do
                End If
            End If
            nGroupIndex += nGroupStep
        Loop

        ' When nothing was sent, this may trigger the idle auto-disconnect.
        If nGroupsProcessed = 0 Then CheckProgress(Nothing)
        Return nGroupsProcessed > 0
    End Function

    ''' <summary>
    ''' Prepares a group for another run. Completed transactions flagged Once are removed and the
    ''' count lowered; all others are re-initialized. The reverse index loop keeps removal by index
    ''' valid.
    ''' </summary>
    Private Sub ReInitGroupRequests(ByVal aGroup As CRTRequestGroup)
        If Not aGroup Is Nothing Then
            Dim anIndex As Integer
            For anIndex = m_TaColl.Count To 1 Step -1
                Dim aTransaction As CRTTransaction = m_TaColl.Item(anIndex)
                If aTransaction.GroupId = aGroup.GroupId Then
                    If aTransaction.IsCompleted And aTransaction.Once Then
                        m_TaColl.Remove(anIndex)
                        aGroup.nCount -= 1
                    Else
                        aTransaction.ReInit()
                    End If
                End If
            Next
            aGroup.nDone = 0
            If aGroup IsNot m_CurrentGroup Then CheckProgress(aGroup)
        End If
    End Sub

    ''' <summary>
    ''' Queues a command for a group, creating the group on first use. Returns False for an empty
    ''' group id, a duplicate transaction id, or a group already requested or completed. In the last
    ''' case the just-added transaction is taken off the end of m_TaColl again. Commands can
    ''' therefore only be added to a group that has not run, or has been aborted, since its
    ''' creation.
    ''' </summary>
    Public Function AddDataExchangeRequest(ByVal aCommand As IRTCommand, ByVal aDownload As Boolean, _
                                           ByVal aGroupId As String) As Boolean
        If aGroupId <> "" Then
            Dim aTransaction As New CRTTransaction
            Dim aGroup As CRTRequestGroup
            aTransaction.Init(aCommand, aDownload, aGroupId)
            SyncLock m_CommLock
                Try
                    m_TaColl.Add(aTransaction, aTransaction.TransactionId)
                Catch ex As Exception
                    Exit Function
                End Try

                Try
                    aGroup = m_GrpColl.Item(aGroupId)
                Catch ex As Exception
                    aGroup = Nothing
                End Try

                If aGroup Is Nothing Then
                    aGroup = New CRTRequestGroup
                    aGroup.GroupId = aGroupId
                    aGroup.nCount = 1
                    aGroup.nDone = 0
                    aGroup.nPending = 0
                    aGroup.Status = CRTRequestGroup.RTGroupTransactionStatus.gtsNotRequested
                    aGroup.fProgress = -1
                    aGroup.nLastProgress = -1
                    m_GrpColl.Add(aGroup, aGroupId)
                ElseIf aGroup.Status >= CRTRequestGroup.RTGroupTransactionStatus.gtsRequested Then
                    m_TaColl.Remove(m_TaColl.Count)
                    Exit Function
                Else
                    aGroup.nCount += 1
                End If
            End SyncLock
            Return True
        End If
    End Function

    ''' <summary>
    ''' Ignored during a clear-all, including calls made from OnProcessFinished callbacks fired by
    ''' that clear-all.
    ''' </summary>
    Public Sub ClearDataExchangeRequests(ByVal aGroupId As String)
        If m_nClearAllDepth <= 0 Then
            SyncLock m_CommLock
                InternalClearDataExchangeRequests(aGroupId)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' An empty id clears every group. Running groups are first marked aborted and their
    ''' originators notified with the lock released, then all transactions and groups are dropped. A
    ''' non-empty id silently removes that group's transactions and the group, without notifying its
    ''' originator. If anything was removed, CheckProgress may then auto-disconnect.
    ''' </summary>
    Private Sub InternalClearDataExchangeRequests(ByVal aGroupId As String)
        If m_nClearAllDepth <= 0 Then
            Dim aCount As Integer = m_TaColl.Count
            If aGroupId.Length = 0 Then
                m_nClearAllDepth += 1
                Try
                    Dim anIndex As Integer
                    For anIndex = m_GrpColl.Count To 1 Step -1
                        Dim aGroup As CRTRequestGroup = m_GrpColl.Item(anIndex)
                        If aGroup.Status = CRTRequestGroup.RTGroupTransactionStatus.gtsRequested Then
                            aGroup.Status = CRTRequestGroup.RTGroupTransactionStatus.gtsAborted
                            System.Threading.Monitor.Exit(m_CommLock)
                            Try
                                aGroup.Originator.OnProcessFinished(aGroup.GroupId, aGroup.ExtraData)
                            Finally
                                System.Threading.Monitor.Enter(m_CommLock)
                            End Try
                        End If
                    Next

                    ' aCount was taken before the callbacks, which could have added transactions;
                    ' either way the collection is replaced.
                    If aCount > 0 Then m_TaColl = New Collection
                    If m_GrpColl.Count > 0 Then m_GrpColl = New Collection

                    m_CurrentTransaction = Nothing
                    m_CurrentGroup = Nothing
                Finally
                    m_nClearAllDepth -= 1
                End Try
            Else
                Dim anIndex As Integer
                For anIndex = aCount To 1 Step -1
                    Dim aTransaction As CRTTransaction = m_TaColl.Item(anIndex)
                    If aGroupId = aTransaction.GroupId Then
                        m_TaColl.Remove(anIndex)
                        If aTransaction Is m_CurrentTransaction Then m_CurrentTransaction = Nothing
                    End If
                Next
                Try
                    m_GrpColl.Remove(aGroupId)
                Catch ex As Exception
                End Try
                If Not m_CurrentGroup Is Nothing Then
                    If m_CurrentGroup.GroupId = aGroupId Then m_CurrentGroup = Nothing
                End If
            End If
            If m_TaColl.Count < aCount Then CheckProgress(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Marks every busy transaction of a running group as aborted and counts it done. The group
    ''' then completes through CheckProgress. nPending is zeroed because responses to aborted
    ''' requests will no longer count.
    ''' </summary>
    Private Sub AbortGroupRequests(ByVal aGroup As CRTRequestGroup)
        If Not aGroup Is Nothing Then
            If aGroup.Status = CRTRequestGroup.RTGroupTransactionStatus.gtsRequested Then
                If aGroup.nDone < aGroup.nCount Then
                    Dim aTransaction As CRTTransaction
                    For Each aTransaction In m_TaColl
                        If aTransaction.GroupId = aGroup.GroupId AndAlso aTransaction.IsBusy Then
                            aTransaction.StatusCode = CRTTransaction.RTTransactionStatusCode.tscAborted
                            aGroup.nDone += 1
                        End If
                    Next
                    aGroup.nPending = 0
                    If aGroup IsNot m_CurrentGroup Then CheckProgress(aGroup)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on its own thread started by RepeatCurrentTransaction. After the sleep it clears the
    ''' delay and sends the next waiting request itself, since OnTransactionResponse skipped doing
    ''' so while the delay was set.
    ''' </summary>
    Private Sub DelayTimeout()
        System.Threading.Thread.Sleep(m_nMillisecondsDelay)
        SyncLock m_CommLock
            m_nMillisecondsDelay = 0
            ProcessWaitingRequests()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Meant to be called while a response is being handled. The transaction was already marked
    ''' completed and counted done, so re-initializing it makes it busy again and nDone is lowered
    ''' to match. It is re-sent by the next ProcessWaitingRequests pass. A non-zero delay defers
    ''' that pass to a background thread.
    ''' </summary>
    Public Sub RepeatCurrentTransaction(Optional ByVal millisecondsDelay As Integer = 0)
        SyncLock m_CommLock
            If Not m_CurrentTransaction Is Nothing And Not m_CurrentGroup Is Nothing Then
                If Not m_CurrentTransaction.IsBusy Then
                    m_CurrentTransaction.ReInit()
                    If m_CurrentTransaction.IsBusy Then m_CurrentGroup.nDone -= 1
                End If
                If millisecondsDelay <> 0 Then
                    m_nMillisecondsDelay = millisecondsDelay
                    Dim DelayThread As New System.Threading.Thread(AddressOf DelayTimeout)
                    DelayThread.Start()
                End If
            End If
        End SyncLock
    End Sub

    Public Sub AbortCurrentGroupTransactions()
        SyncLock m_CommLock
            If Not m_CurrentGroup Is Nothing Then AbortGroupRequests(m_CurrentGroup)
        End SyncLock
    End Sub

    Public Sub RestartCurrentGroupTransactions()
        SyncLock m_CommLock
            If Not m_CurrentGroup Is Nothing Then ReInitGroupRequests(m_CurrentGroup)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Adds a command to the group whose response is being handled. It goes at the end of m_TaColl,
    ''' or directly after the current transaction so it is sent next. Once marks it for removal when
    ''' the group is re-run. Returns False outside response handling or on a duplicate id.
    ''' </summary>
    Public Function InsertTransactionInCurrentGroup(ByVal aCommand As IRTCommand, ByVal aDownload As Boolean, _
    ByVal aOnce As Boolean, ByVal aAppend As Boolean) As Boolean
        SyncLock m_CommLock
            If Not m_CurrentGroup Is Nothing And Not m_CurrentTransaction Is Nothing Then
                Dim aTransaction As New CRTTransaction
                aTransaction.Init(aCommand, aDownload, m_CurrentGroup.GroupId)
                aTransaction.Once = aOnce
                Try
                    If aAppend Then
                        m_TaColl.Add(aTransaction, aTransaction.TransactionId)
                    Else
                        m_TaColl.Add(aTransaction, aTransaction.TransactionId, , m_CurrentTransaction.TransactionId)
                    End If
                Catch ex As Exception
                    Exit Function
                End Try
                m_CurrentGroup.nCount += 1
                Return True
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Removes the first still-busy transaction of the current group that holds exactly this
    ''' command object, by reference. Returns False if none matches or when not handling a response.
    ''' </summary>
    Public Function RemoveTransactionFromCurrentGroup(ByVal aCommand As IRTCommand) As Boolean
        SyncLock m_CommLock
            If Not m_CurrentGroup Is Nothing And Not m_CurrentTransaction Is Nothing Then
                Dim anIndex As Integer
                For anIndex = 1 To m_TaColl.Count
                    Dim aTransaction As CRTTransaction = m_TaColl.Item(anIndex)
                    If aTransaction.GroupId = m_CurrentGroup.GroupId AndAlso aTransaction.IsBusy AndAlso aTransaction.Command Is aCommand Then
                        m_TaColl.Remove(anIndex)
                        m_CurrentGroup.nCount -= 1
                        Return True
                    End If
                Next
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' The abort request is sent only when active and both sink and protocol object exist.
    ''' Exceptions from the sink are swallowed so the local reset always happens. All queued work is
    ''' then dropped, running groups are reported aborted, and any pending shutdown is reported
    ''' finished. The watchdog queues this method by name, so its name must stay as it is.
    ''' </summary>
    Public Sub AbortCommunication()

        SyncLock m_CommLock
            If CommunicationIsActive Then
                If Not CommunicationSink Is Nothing And Not m_CommProtocolObject Is Nothing Then
                    Dim aString As String = m_CommProtocolObject.CreateRequestXML(RTContext, CRTCommPacket.RTCommSchemaType.cstAbort, Nothing)
                    System.Threading.Monitor.Exit(m_CommLock)
                    Try
                        CommunicationSink.Abort(aString)
                    Catch ex As Exception

                    Finally
                        System.Threading.Monitor.Enter(m_CommLock)
                    End Try
                End If
                ResetComm()
                With RTContext
                    .FDTContainer.OnOnlineStateChanged(.SystemTag, False)
                    PublishFdtStateChange(CRTDtmInterface.RTDtmFdtState.dfsCommunicationSet)
                    .LogErrorMessage(.GetRuntimeDictionaryMessage("comm_con_aborted"))
                End With
                HandleShutdownState()
            Else
                ResetComm()
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Returns a snapshot list. Changing the list does not change the queue, though the transaction
    ''' objects themselves are shared.
    ''' </summary>
    Public Function GetDataExchangeRequests(ByVal aGroupId As String) As ArrayList
        Dim aResult As New ArrayList
        SyncLock m_CommLock
            Dim aTransaction As CRTTransaction
            For Each aTransaction In m_TaColl
                If aGroupId = aTransaction.GroupId Then aResult.Add(aTransaction)
            Next
        End SyncLock
        Return aResult
    End Function

    ''' <summary>
    ''' Maps the group state onto the transaction status enum; an unknown group gives
    ''' tscInternalErr. The status is read after the lock is released, so it may change immediately.
    ''' </summary>
    Public Function GetGroupTransactionStatus(ByVal aGroupId As String) As CRTTransaction.RTTransactionStatusCode
        Dim aGroup As CRTRequestGroup
        SyncLock m_CommLock
            Try
                aGroup = m_GrpColl.Item(aGroupId)
            Catch ex As Exception
                aGroup = Nothing
            End Try
        End SyncLock
        If aGroup Is Nothing Then
            Return CRTTransaction.RTTransactionStatusCode.tscInternalErr
        Else
            Select Case aGroup.Status
                Case CRTRequestGroup.RTGroupTransactionStatus.gtsAborted
                    Return CRTTransaction.RTTransactionStatusCode.tscAborted
                Case CRTRequestGroup.RTGroupTransactionStatus.gtsCompleted
                    Return CRTTransaction.RTTransactionStatusCode.tscCompleted
                Case CRTRequestGroup.RTGroupTransactionStatus.gtsNotRequested
                    Return CRTTransaction.RTTransactionStatusCode.tscInitialized
                Case CRTRequestGroup.RTGroupTransactionStatus.gtsRequested
                    Return CRTTransaction.RTTransactionStatusCode.tscRequested
                Case Else
                    Return CRTTransaction.RTTransactionStatusCode.tscInternalErr
            End Select
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown group.
    ''' </summary>
    Public Function GetGroupExtraData(ByVal aGroupId As String) As Object
        Dim aGroup As CRTRequestGroup
        SyncLock m_CommLock
            Try
                aGroup = m_GrpColl.Item(aGroupId)
            Catch ex As Exception
                aGroup = Nothing
            End Try
        End SyncLock
        If Not aGroup Is Nothing Then Return aGroup.ExtraData
    End Function

    ''' <summary>
    ''' Counts an external hold on the connection, connecting first if offline. Returns False if the
    ''' connect request is refused, and the hold is then not counted. While holds remain, idle
    ''' auto-disconnect is suppressed; ReleaseConnection removes a hold.
    ''' </summary>
    Public Function OpenConnection() As Boolean

        SyncLock m_CommLock
            If m_nExternConnections = 0 And Not CommunicationIsActive Then
                ' This branch counts the hold itself and returns, so it never reaches the
                ' increment at the end.
                If Not DoConnectRequest() Then Exit Function
                m_nExternConnections += 1
                Return True
            ElseIf Not CommunicationIsActive Then
                OpenConnection = DoConnectRequest()
            Else
                OpenConnection = True
            End If
            If OpenConnection Then m_nExternConnections += 1
        End SyncLock
    End Function

    ''' <summary>
    ''' Releasing the last hold lets CheckProgress disconnect if nothing else is busy.
    ''' </summary>
    Public Sub ReleaseConnection()
        SyncLock m_CommLock
            If m_nExternConnections > 0 Then
                m_nExternConnections -= 1
                If m_nExternConnections = 0 Then
                    CheckProgress(Nothing)
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Registers one shutdown at a time; further calls return False while one is pending. Offline
    ''' also returns False. In transitional states the shutdown is stored and acted on by the
    ''' following response handling. When connected with no outstanding request, it disconnects at
    ''' once and undoes the registration if that fails. Otherwise ProcessWaitingRequests disconnects
    ''' after the last response. Completion is reported through Originator.OnProcessFinished with
    ''' this InvokeId.
    ''' </summary>
    Public Function ShutdownCommunication(ByVal InvokeId As String, ByVal Originator As IRTProgress) As Boolean
        SyncLock m_CommLock
            If m_ShutDownInvokeId.Length = 0 Then
                Select Case m_CommState
                    Case RTCommunicatorCommState.ccsOffline
                        ShutdownCommunication = False
                    Case RTCommunicatorCommState.ccsConnecting, RTCommunicatorCommState.ccsValidating, RTCommunicatorCommState.ccsDisconnecting
                        m_ShutDownInvokeId = InvokeId
                        m_ShutDownOriginator = Originator
                        ShutdownCommunication = True
                    Case RTCommunicatorCommState.ccsValidConnected, RTCommunicatorCommState.ccsInvalidConnected
                        m_ShutDownInvokeId = InvokeId
                        m_ShutDownOriginator = Originator
                        ShutdownCommunication = True
                        If m_ReqTransactionsColl.Count = 0 Then
                            If Not DoDisconnectRequest() Then
                                m_ShutDownInvokeId = ""
                                m_ShutDownOriginator = Nothing
                                ShutdownCommunication = False
                            End If
                        End If
                End Select
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Starts a group that exists and is not already running; a completed group is re-initialized
    ''' first. Offline triggers a connect, and the group waits until validation ends. An invalid
    ''' connection refuses the run. A watchdog task then covers the group. Returns False when
    ''' Originator is Nothing. Any OnProcessFinished callback for the group may arrive before this
    ''' call returns.
    ''' </summary>
    Public Function ExecuteDataExchangeRequests(ByVal GroupId As String, ByVal Originator As IRTProgress, _
    Optional ByVal ExtraData As Object = Nothing) As Boolean
        If Not Originator Is Nothing Then
            Dim aGroup As CRTRequestGroup
            SyncLock m_CommLock
                Try
                    aGroup = m_GrpColl.Item(GroupId)
                Catch ex As Exception
                    aGroup = Nothing
                End Try
                If aGroup Is Nothing OrElse aGroup.Status = CRTRequestGroup.RTGroupTransactionStatus.gtsRequested Then
                    Exit Function
                ElseIf aGroup.Status = CRTRequestGroup.RTGroupTransactionStatus.gtsCompleted Then
                    ReInitGroupRequests(aGroup)
                End If
                aGroup.nDone = 0
                aGroup.nPending = 0
                aGroup.Status = CRTRequestGroup.RTGroupTransactionStatus.gtsRequested
                aGroup.Originator = Originator
                aGroup.ExtraData = ExtraData
                aGroup.fProgress = -1
                aGroup.nLastProgress = -1
                Select Case m_CommState
                    Case RTCommunicatorCommState.ccsOffline
                        ' try to connect
                        If Not DoConnectRequest() Then
                            aGroup.Status = CRTRequestGroup.RTGroupTransactionStatus.gtsNotRequested
                            Exit Function
                        End If
                    Case RTCommunicatorCommState.ccsConnecting, RTCommunicatorCommState.ccsValidating, RTCommunicatorCommState.ccsDisconnecting
                        ' do nothing
                    Case RTCommunicatorCommState.ccsValidConnected
                        ' A False result here leaves the group in requested state without a
                        ' watchdog task.
                        If Not ProcessWaitingRequests() Then Exit Function
                    Case RTCommunicatorCommState.ccsInvalidConnected
                        aGroup.Status = CRTRequestGroup.RTGroupTransactionStatus.gtsNotRequested
                        Exit Function
                End Select

                m_WatchDog.AddTask(aGroup.GroupId, -1, New CRTWatchDog.DTaskAlive(AddressOf WatchDogCommAlive), Nothing)
            End SyncLock ' m_CommLock

            ' fProgress is still -1 only if no progress was reported during the locked section, so
            ' 0 % is announced exactly once. This call runs outside the lock.
            If aGroup.fProgress = -1 Then
                aGroup.fProgress = 0
                aGroup.nLastProgress = 0
                aGroup.Originator.OnProcessProgress(aGroup.GroupId, aGroup.nLastProgress, aGroup.ExtraData)
            End If

            Return True
        End If
    End Function

    Public Sub AbortDataExchangeRequests(ByVal aGroupId As String)
        Dim aGroup As CRTRequestGroup
        SyncLock m_CommLock
            Try
                aGroup = m_GrpColl.Item(aGroupId)
            Catch ex As Exception
                aGroup = Nothing
            End Try
            If Not aGroup Is Nothing Then
                AbortGroupRequests(aGroup)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Watchdog callback for one group, keyed by GroupId. Returning False ends the task. A group
    ''' with nothing pending while other groups have requests in flight is only waiting its turn, so
    ''' its elapsed time is reset. Otherwise, on reaching WatchDogTimeout, AbortCommunication is
    ''' queued through the DTM call queue rather than called here. Before that, a pending-time
    ''' message is logged.
    ''' </summary>
    Private Function WatchDogCommAlive(ByVal aTaskId As Object, ByRef aEllapsedTime As Integer) As Boolean
        SyncLock m_CommLock
            Dim aGroup As CRTRequestGroup
            Try
                aGroup = m_GrpColl.Item(aTaskId)
            Catch ex As Exception
                aGroup = Nothing
            End Try
            If aGroup Is Nothing OrElse aGroup.Status <> CRTRequestGroup.RTGroupTransactionStatus.gtsRequested Then
                ' no need for watchdog timer
                Return False
            End If

            If m_CommState = RTCommunicatorCommState.ccsValidConnected Then
                ' count the number of active groups with pending requests
                Dim nActiveGroups As Integer = 0
                Dim aItem As CRTRequestGroup
                For Each aItem In m_GrpColl
                    If aItem.Status = CRTRequestGroup.RTGroupTransactionStatus.gtsRequested Then
                        If aItem.nPending > 0 Then nActiveGroups += 1
                    End If
                Next aItem

                ' if there are active groups and nothing is pending in aGroup we can restart the task
                If nActiveGroups > 0 AndAlso aGroup.nPending = 0 Then
                    ' ok, restart the task
                    aEllapsedTime = 0
                    Return True
                End If
            End If
        End SyncLock

        Dim aMaxTimeout As Integer = m_WatchDogTimeout
        If aEllapsedTime >= aMaxTimeout Then
            RTContext.DtmInterface.CallQueue.QueueCall(Me, "AbortCommunication")
            Return False
        End If

        ' With the default 60000 ms timeout and 3000 ms cycle, this is 15000. The message is
        ' logged in the cycle that crosses 15, 30 and 45 seconds, and the abort comes at 60
        ' seconds.
        Dim aHalfTimeout As Integer = m_WatchDogTimeout \ 4
        If aEllapsedTime >= aHalfTimeout AndAlso aEllapsedTime Mod aHalfTimeout < m_WatchDog.CycleTime Then
            With RTContext
                .LogErrorMessage(String.Format(.GetRuntimeDictionaryMessage("comm_pending_x_seconds"), aEllapsedTime \ 1000))
            End With
        End If

        Return True
    End Function

    ''' <summary>
    ''' Handles an abort coming from the communication side. It acts only when the reference matches
    ''' the protocol object's current communication reference; otherwise the call is ignored.
    ''' </summary>
    Public Sub OnAbort(ByVal aCommunicationReference As String)
        Dim aRef As String
        SyncLock m_CommLock
            If Not m_CommProtocolObject Is Nothing Then
                aRef = m_CommProtocolObject.CommunicationReference
            Else
                aRef = ""
            End If
            If CRTContext.GuidStringsMatch(aCommunicationReference, aRef) Then
                ResetComm()
                With RTContext
                    .FDTContainer.OnOnlineStateChanged(.SystemTag, False)
                    PublishFdtStateChange(CRTDtmInterface.RTDtmFdtState.dfsCommunicationSet)
                    .LogErrorMessage(.GetRuntimeDictionaryMessage("comm_con_aborted"))
                End With
                HandleShutdownState()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Acts only on the response to the connect in flight. On acceptance the FDT side goes online
    ''' and validation begins. On rejection the previous state, normally Offline, is restored and
    ''' any shutdown is reported finished. The final ProcessWaitingRequests then fails waiting
    ''' transactions with connect errors.
    ''' </summary>
    Public Sub OnConnectResponse(ByVal InvokeId As String, ByVal Response As String)
        SyncLock m_CommLock
            If CRTContext.GuidStringsMatch(InvokeId, m_InvokeId) And m_CommState = RTCommunicatorCommState.ccsConnecting Then
                m_InvokeId = ""
                If Not m_CommProtocolObject Is Nothing AndAlso m_CommProtocolObject.ReadResponseXML(RTContext, CRTCommPacket.RTCommSchemaType.cstConnectResponse, Response, Nothing) Then
                    ChangeCommState(RTCommunicatorCommState.ccsValidating)
                    With RTContext
                        .FDTContainer.OnOnlineStateChanged(.SystemTag, True)
                        PublishFdtStateChange(CRTDtmInterface.RTDtmFdtState.dfsOnline)
                    End With
                    DoCommInitRequest()
                Else
                    ChangeCommState(m_OldCommState)
                    PublishFdtStateChange(CRTDtmInterface.RTDtmFdtState.dfsCommunicationSet)
                    With RTContext
                        .LogErrorMessage(.GetRuntimeDictionaryMessage("cannot_con_to_dev"))
                    End With
                    HandleShutdownState()
                End If
                ProcessWaitingRequests()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Acts only on the response to the disconnect in flight. When requests are still busy and no
    ''' shutdown is pending, the queue is kept and a reconnect starts at once; if that reconnect is
    ''' refused, everything is cleared. A rejected response restores the previous connected state
    ''' and resumes sending. A pending shutdown is reported finished either way.
    ''' </summary>
    Public Sub OnDisconnectResponse(ByVal InvokeId As String, ByVal Response As String)
        SyncLock m_CommLock
            If CRTContext.GuidStringsMatch(InvokeId, m_InvokeId) And m_CommState = RTCommunicatorCommState.ccsDisconnecting Then
                m_InvokeId = ""
                If Not m_CommProtocolObject Is Nothing AndAlso m_CommProtocolObject.ReadResponseXML(RTContext, CRTCommPacket.RTCommSchemaType.cstDisconnectResponse, Response, Nothing) Then
                    Dim bThisCommErrorsRetry As Boolean = (GetBusyTransactionsCount() > 0 AndAlso m_ShutDownInvokeId.Length = 0)
                    ResetComm(bThisCommErrorsRetry)
                    With RTContext
                        .FDTContainer.OnOnlineStateChanged(.SystemTag, False)
                        PublishFdtStateChange(CRTDtmInterface.RTDtmFdtState.dfsCommunicationSet)
                    End With
                    If bThisCommErrorsRetry Then
                        If Not DoConnectRequest() Then
                            ResetComm()
                        End If
                    End If
                Else
                    ChangeCommState(m_OldCommState)
                    PublishFdtStateChange(CRTDtmInterface.RTDtmFdtState.dfsOnline)
                    With RTContext
                        .LogErrorMessage(.GetRuntimeDictionaryMessage("cannot_discon_dev"))
                    End With
                    ProcessWaitingRequests()
                End If
                HandleShutdownState()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Ids not in the outstanding list, such as stale or aborted ones, skip processing but still
    ''' trigger the next send. In Validating state the response belongs to the init loop. Otherwise
    ''' the transaction is completed and counted, and its response is parsed with the current group
    ''' and transaction set so command code can call the Current* methods. A failure is retried
    ''' while CommunicationErrorRetries exceeds the transaction's Counter: with 2 retries, Counters
    ''' 0 and 1 re-send and Counter 2 fails. Under the abort behavior, the rest of the group is then
    ''' aborted.
    ''' </summary>
    Public Sub OnTransactionResponse(ByVal InvokeId As String, ByVal Response As String)
        SyncLock m_CommLock
            ' Cleared first so only a RepeatCurrentTransaction call made during this response can
            ' defer the next send.
            m_nMillisecondsDelay = 0
            Try
                m_ReqTransactionsColl.Remove(InvokeId)
            Catch ex As Exception
                InvokeId = Nothing
            End Try
            If Not InvokeId Is Nothing Then
                m_nTransactionResponseDepth += 1
                Try
                    If m_CommState = RTCommunicatorCommState.ccsValidating Then
                        If Not m_CommProtocolObject Is Nothing AndAlso m_CommProtocolObject.ReadResponseXML(RTContext, CRTCommPacket.RTCommSchemaType.cstCommInitResponse, Response, Nothing) Then
                            DoCommInitRequest()
                        Else
                            ChangeCommState(RTCommunicatorCommState.ccsInvalidConnected)
                            With RTContext
                                .LogErrorMessage(.GetRuntimeDictionaryMessage("cannot_validate_dev_con"))
                            End With
                        End If
                    Else
                        Dim aTransaction As CRTTransaction
                        Try
                            aTransaction = m_TaColl.Item(InvokeId)
                        Catch ex As Exception
                            aTransaction = Nothing
                        End Try
                        Dim aGroup As CRTRequestGroup = Nothing
                        If Not aTransaction Is Nothing Then
                            ' Aborted transactions are no longer busy, so their late responses
                            ' change nothing.
                            If aTransaction.IsBusy Then
                                aTransaction.StatusCode = CRTTransaction.RTTransactionStatusCode.tscCompleted
                                If Not aTransaction.Command Is Nothing Then
                                    ' Cleared before parsing so a command reused from an earlier
                                    ' failure does not keep its old error.
                                    aTransaction.Command.CommError = CRTCommPacket.RTCommErrorCode.cecNone
                                End If

                                Try
                                    aGroup = m_GrpColl.Item(aTransaction.GroupId)
                                Catch ex As Exception
                                    aGroup = Nothing
                                End Try
                                If Not aGroup Is Nothing Then
                                    aGroup.nDone += 1
                                    aGroup.nPending -= 1
                                End If

                                ' set current group & current transaction
                                Dim aOldGroupTransaction As CRTTransaction = m_CurrentTransaction
                                Dim aOldGroup As CRTRequestGroup = m_CurrentGroup
                                m_CurrentTransaction = aTransaction
                                m_CurrentGroup = aGroup

                                Dim anError As CRTCommPacket.RTCommErrorCode = CRTCommPacket.RTCommErrorCode.cecNone
                                If Not m_CommProtocolObject Is Nothing Then
                                    Dim aSchemaType As CRTCommPacket.RTCommSchemaType
                                    If aTransaction.DownLoad Then
                                        aSchemaType = CRTCommPacket.RTCommSchemaType.cstWriteResponse
                                    Else
                                        aSchemaType = CRTCommPacket.RTCommSchemaType.cstReadResponse
                                    End If
                                    If Not m_CommProtocolObject.ReadResponseXML(RTContext, aSchemaType, Response, aTransaction.Command) Then
                                        If m_CommProtocolObject.CommError <> CRTCommPacket.RTCommErrorCode.cecNone Then
                                            aTransaction.StatusCode = CRTTransaction.RTTransactionStatusCode.tscCommErr
                                            anError = m_CommProtocolObject.CommError
                                        Else
                                            aTransaction.StatusCode = CRTTransaction.RTTransactionStatusCode.tscInternalErr
                                            anError = CRTCommPacket.RTCommErrorCode.cecInternal
                                        End If
                                    End If
                                Else
                                    aTransaction.StatusCode = CRTTransaction.RTTransactionStatusCode.tscInternalErr
                                    anError = CRTCommPacket.RTCommErrorCode.cecInternal
                                End If

                                If aTransaction.IsFailed Then
                                    ' The retry re-initializes the transaction and undoes its done
                                    ' count so it is sent again. The error is not reported to the
                                    ' command.
                                    If aTransaction.StatusCode = CRTTransaction.RTTransactionStatusCode.tscCommErr And m_nCommErrorRetries > aTransaction.Counter Then
                                        ' retry
                                        Dim nOldCounter As Integer = aTransaction.Counter
                                        aTransaction.ReInit()
                                        aTransaction.Counter = nOldCounter + 1
                                        If Not aGroup Is Nothing Then aGroup.nDone -= 1
                                    Else
                                        If Not aTransaction.Command Is Nothing Then aTransaction.Command.CommError = anError
                                        If m_ErrorBehavior = RTCommunicationErrorBehavior.cebAbortTransactions Then AbortGroupRequests(aGroup)
                                    End If
                                End If
                                ' restore current group & current transaction
                                m_CurrentGroup = aOldGroup
                                m_CurrentTransaction = aOldGroupTransaction
                            End If
                        End If
                        ' Runs even when aGroup is Nothing, so the idle auto-disconnect check
                        ' still happens.
                        CheckProgress(aGroup)
                    End If
                Finally
                    m_nTransactionResponseDepth -= 1
                End Try
            End If ' If Not InvokeId Is Nothing
            ' Skipped when RepeatCurrentTransaction scheduled a delayed send; DelayTimeout makes
            ' this call instead.
            If m_nMillisecondsDelay = 0 Then ProcessWaitingRequests()
        End SyncLock
    End Sub

    Public ReadOnly Property RTContext() As CRTContext
        Get
            Return m_RTContext
        End Get
    End Property

    Public Property FdtStateChangeDelegate() As DFdtStateChange
        Get
            Return m_FdtStateChange
        End Get
        Set(ByVal Value As DFdtStateChange)
            m_FdtStateChange = Value
        End Set
    End Property

    Public Enum RTCommunicationGroupConcurrency
        cgcFirstGroupFirst = 0
        cgcLastGroupFirst = 1
        cgcRoundRobbin = 2
    End Enum

    Public Enum RTCommunicationErrorBehavior
        cebProceedTransactions = 0
        cebAbortTransactions = 1
    End Enum

    ''' <summary>
    ''' Replacing the protocol object neither takes the lock nor aborts communication.
    ''' </summary>
    Public Property CommProtocolObject() As CRTCommProtocol
        Get
            Return m_CommProtocolObject
        End Get
        Set(ByVal Value As CRTCommProtocol)
            If Not Value Is m_CommProtocolObject Then
                m_CommProtocolObject = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' From outside, the state may only be toggled between ValidConnected and InvalidConnected; any
    ''' other change throws. Setting the current value does nothing.
    ''' </summary>
    Public Property CommState() As RTCommunicatorCommState
        Get
            Return m_CommState
        End Get
        Set(ByVal Value As RTCommunicatorCommState)
            SyncLock m_CommLock
                If Value <> m_CommState Then
                    If m_CommState = RTCommunicatorCommState.ccsInvalidConnected And Value = RTCommunicatorCommState.ccsValidConnected _
                     Or m_CommState = RTCommunicatorCommState.ccsValidConnected And Value = RTCommunicatorCommState.ccsInvalidConnected Then
                        ChangeCommState(Value)
                    Else
                        Throw New InvalidOperationException("Invalid change of CommState property.")
                    End If
                End If
            End SyncLock
        End Set
    End Property

    Public Property CommunicationErrorRetries() As Integer
        Get
            Return m_nCommErrorRetries
        End Get
        Set(ByVal Value As Integer)
            m_nCommErrorRetries = Value
        End Set
    End Property

    Public ReadOnly Property CommunicationIsActive() As Boolean
        Get
            Return m_CommState <> RTCommunicatorCommState.ccsOffline
        End Get
    End Property

    Public ReadOnly Property ConnectionIsValid() As Boolean
        Get
            Return m_CommState = RTCommunicatorCommState.ccsValidConnected
        End Get
    End Property

    ''' <summary>
    ''' Replacing an existing sink first aborts communication on the old one, dropping all queued
    ''' work.
    ''' </summary>
    Public Property CommunicationSink() As CRTFdtCommunicationInterface
        Get
            Return m_CommunicationSink
        End Get
        Set(ByVal Value As CRTFdtCommunicationInterface)
            If Value IsNot m_CommunicationSink Then
                If Not (m_CommunicationSink Is Nothing) Then AbortCommunication()
                m_CommunicationSink = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing when no sink is set. Setting a different value aborts communication first;
    ''' with no sink set, the value is ignored.
    ''' </summary>
    Public Property FdtCommunication() As Jigfdt.Fdt100.IFdtCommunication
        Get
            If Not m_CommunicationSink Is Nothing Then Return m_CommunicationSink.FdtCommunication
        End Get
        Set(ByVal Value As Jigfdt.Fdt100.IFdtCommunication)
            If (Not m_CommunicationSink Is Nothing) AndAlso Value IsNot m_CommunicationSink.FdtCommunication Then
                AbortCommunication()
                m_CommunicationSink.FdtCommunication = Value
            End If
        End Set
    End Property

    Public Property ErrorBehavior() As RTCommunicationErrorBehavior
        Get
            Return m_ErrorBehavior
        End Get
        Set(ByVal Value As RTCommunicationErrorBehavior)
            m_ErrorBehavior = Value
        End Set
    End Property

    Public Property GroupConcurrency() As RTCommunicationGroupConcurrency
        Get
            Return m_GroupConcurrency
        End Get
        Set(ByVal Value As RTCommunicationGroupConcurrency)
            m_GroupConcurrency = Value
        End Set
    End Property

    Public ReadOnly Property InTransactionResponse() As Boolean
        Get
            Return m_nTransactionResponseDepth <> 0
        End Get
    End Property

    ''' <summary>
    ''' Validating counts as connected because a session exists, even though data transactions are
    ''' not yet sent.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            Dim aState As RTCommunicatorCommState = m_CommState
            Return aState = RTCommunicatorCommState.ccsValidConnected Or aState = RTCommunicatorCommState.ccsInvalidConnected Or aState = RTCommunicatorCommState.ccsValidating
        End Get
    End Property

    ''' <summary>
    ''' Busy means a session exists and either validation is running or a requested group still has
    ''' unfinished transactions.
    ''' </summary>
    Public ReadOnly Property CommunicationIsBusy() As Boolean
        Get
            SyncLock m_CommLock
                Return m_CommState <> RTCommunicatorCommState.ccsOffline AndAlso _
                     (m_CommState = RTCommunicatorCommState.ccsValidating OrElse GetBusyTransactionsCount() > 0)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Tracks one task per running group, keyed by GroupId. Tasks are restarted on progress and
    ''' cleared by ResetComm.
    ''' </summary>
    Private m_WatchDog As New CRTWatchDog
    Private m_WatchDogTimeout As Integer

    ''' <summary>
    ''' The cycle time is one twentieth of the timeout; for example 60000 gives 3000 ms. The
    ''' pending-time log in WatchDogCommAlive relies on this ratio to fire once per interval.
    ''' </summary>
    Public Property WatchDogTimeout() As Integer
        Set(ByVal Value As Integer)
            m_WatchDogTimeout = Value
            m_WatchDog.CycleTime = m_WatchDogTimeout \ 20
        End Set
        Get
            Return m_WatchDogTimeout
        End Get
    End Property

End Class
