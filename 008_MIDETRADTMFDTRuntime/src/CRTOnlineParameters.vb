' Runs one device parameter upload or download, optionally as a validation, as a transaction
' group. RequestUpDownload loads the command list and starts execution. OnProcessProgress relays
' percentages to the FDT container and raises a started event once per invoke id.
' OnProcessFinished takes the data lock and either ends the process at once or leaves ending to
' the originator. EndProcess or CancelUpDownload then resets state, reports to the container and
' raises the ended event. All public entry points and callbacks hold m_CommLock, which is
' reentrant, so nested calls such as OnProcessFinished into EndProcess do not deadlock.
Imports System.Threading
''' <summary>
''' Handles a communication batch for download/upload of device
''' parameter settings.
''' When ended, the communication result is send to the FDTInterface 
''' instance.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTOnlineParameters
    Inherits CRTTransactionGroup
    ''' <summary>
    ''' RequestUpDownload picks the state from its two flags: validation plus download gives
    ''' otsDownloadValidating, download alone gives otsDownloading, and likewise for upload; otsNone
    ''' means no process is open.
    ''' </summary>
    Public Enum RTOnlineTransactionState
        otsNone
        otsUploading
        otsDownloading
        otsUploadValidating
        otsDownloadValidating
    End Enum
    ''' <summary>
    ''' EndProcess does nothing but release the lock while this is otsNone; a failed start, a cancel
    ''' or an end resets it to otsNone.
    ''' </summary>
    Private m_OnlineTransactionState As RTOnlineTransactionState = RTOnlineTransactionState.otsNone
    ''' <summary>
    ''' Non-empty only when progress display was requested, and it doubles as the flag for whether
    ''' progress is forwarded to the container.
    ''' </summary>
    Private m_ProgressTitle As String = ""
    ''' <summary>
    ''' Empty means no FDT request is pending; EndProcess and CancelUpDownload report to the
    ''' container only when this is set.
    ''' </summary>
    Private m_FDTInvokeId As String = ""
    ''' <summary>
    ''' Remembers the id that already raised a started event, so further 0% progress for the same id
    ''' stays silent; end and cancel clear it so a reused id starts fresh.
    ''' </summary>
    Private m_LastStartedFDTInvokeId As String = ""
    ''' <summary>
    ''' On a process finished this flag ensures that the dataset is not changed
    ''' before the validation result (on download) is not evaluated.
    ''' If this flag is true then the end process lock is locked and 
    ''' must be unlocked after the result evaluation.
    ''' If End process is invoked, the process still can be cancelled with 
    ''' CancelUpDownload, but with EndProcess(), the complete process ended.
    ''' </summary>
    Private m_bEndProcessLock As Boolean = False
    ''' <summary>
    ''' This shall be used to prevent the other thread to end the process while
    ''' this thread processes a communication request.
    ''' </summary>
    Private m_CommLock As New Object

    Public Sub New(ByVal aRTContext As CRTContext)
        MyBase.New(aRTContext)
    End Sub
    ''' <summary>
    ''' Takes the data lock at most once, only while the group is still executing, only when
    ''' HaveLocked is true, and only if LockData succeeds.
    ''' </summary>
    Private Sub SetEndProcessLock()
        If Not m_bEndProcessLock Then
            If IsExecuting Then
                With RTContext.DtmDataState
                    If .HaveLocked Then
                        If .LockData() Then
                            m_bEndProcessLock = True
                        End If
                    End If
                End With
            End If
        End If
    End Sub
    ''' <summary>
    ''' Unlocks only what SetEndProcessLock took; the flag is cleared first, so repeated calls from
    ''' EndProcess and CancelUpDownload unlock at most once.
    ''' </summary>
    Private Sub ReleaseEndProcessLock()
        If m_bEndProcessLock Then
            m_bEndProcessLock = False
            RTContext.DtmDataState.UnlockData()
        End If
    End Sub

    ''' <summary>
    ''' Returns tgsRepeatedExecErr without touching any state while the group is executing;
    ''' otherwise it returns the status of AddRequests or, if that succeeded, of ExecuteRequests.
    ''' </summary>
    Public Function RequestUpDownload(ByVal aFDTInvokeId As String, ByVal aCommandList As Comm.IRTCommandList, _
                                     ByVal aDownload As Boolean, _
                                     ByVal aValidation As Boolean, _
                                      ByVal aDisplayProgress As Boolean, _
                                      ByVal aOriginator As IRTProgress, _
                                      ByVal aExtraData As Object) As RTTransactionGroupStatus
        SyncLock m_CommLock
            If Not IsExecuting Then

                If Not aFDTInvokeId = m_FDTInvokeId Then
                    ' Ends a finished but not yet ended process of another request. Passing
                    ' Nothing means a pending validation is reported as failed, because
                    ' FinishFDTOnlineProcess treats a missing validation result as an error.
                    EndProcess(Nothing)
                End If

                ' The id in force after that EndProcess, which a failed start restores instead of
                ' keeping the new id.
                Dim FDTInvokeId As String = m_FDTInvokeId
                Dim bRepeat As Boolean
                Dim iRepetition As Integer = 0
                ' The loop runs at most twice. On the first failure with a connected, valid
                ' communicator, iRepetition is 1, so communication is aborted and the start is
                ' repeated; on the second pass iRepetition is 2 and the failure stands.
                Do
                    bRepeat = False
                    iRepetition += 1
                    If aDisplayProgress Then
                        ' Validation takes precedence over direction for the title, so a download
                        ' validation shows "validating_params".
                        If aValidation Then
                            m_ProgressTitle = RTContext.GetRuntimeDictionaryMessage("validating_params")
                        ElseIf aDownload Then
                            m_ProgressTitle = RTContext.GetRuntimeDictionaryMessage("downloading_params")
                        Else
                            m_ProgressTitle = RTContext.GetRuntimeDictionaryMessage("uploading_params")
                        End If
                    Else
                        m_ProgressTitle = ""
                    End If

                    If aValidation Then
                        If aDownload Then
                            m_OnlineTransactionState = RTOnlineTransactionState.otsDownloadValidating
                        Else
                            m_OnlineTransactionState = RTOnlineTransactionState.otsUploadValidating
                        End If
                    Else
                        If aDownload Then
                            m_OnlineTransactionState = RTOnlineTransactionState.otsDownloading
                        Else
                            m_OnlineTransactionState = RTOnlineTransactionState.otsUploading
                        End If
                    End If

                    ' Old requests are removed before the new id and command list are installed.
                    RemoveRequests()
                    m_FDTInvokeId = aFDTInvokeId
                    RequestUpDownload = AddRequests(aCommandList)
                    If RequestUpDownload = RTTransactionGroupStatus.tgsOK Then
                        RequestUpDownload = ExecuteRequests(aOriginator, aExtraData, True, True, True, True)
                    End If
                    If RequestUpDownload <> RTTransactionGroupStatus.tgsOK Then
                        ' A failed attempt rolls back everything it set: the group is cleared, the
                        ' state becomes otsNone, the title is emptied and the previous invoke id
                        ' is restored.
                        Clear()
                        m_OnlineTransactionState = RTOnlineTransactionState.otsNone
                        m_ProgressTitle = ""
                        m_FDTInvokeId = FDTInvokeId
                        With RTContext.Communicator
                            ' Uses And, not AndAlso, so ConnectionIsValid is evaluated even when
                            ' IsConnected is False.
                            If .IsConnected And .ConnectionIsValid Then
                                ' Avoid the dynamic locking blocking the connection
                                If iRepetition < 2 Then
                                    .AbortCommunication()
                                    bRepeat = True
                                End If
                            End If
                        End With
                    End If
                Loop While bRepeat
            Else
                Return RTTransactionGroupStatus.tgsRepeatedExecErr
            End If
        End SyncLock
    End Function
    ''' <summary>
    ''' Stops running communication threads, discards pending requests,
    ''' resets the progress bar.
    ''' Ends processing of the FDT command if FDTInvokeId matches the processing
    ''' invokeId and then calls OnCancelled()
    ''' Marks the transaction state to tsOK
    ''' </summary>
    ''' <returns>Is only false if m_FDTInvokeId is a valid invoke identifier but not equal to passed FDTInvokeId</returns>
    Public Function CancelUpDownload(ByVal aFDTInvokeId As String) As Boolean
        Dim bOK As Boolean = False
        SyncLock m_CommLock
            ' Returns False only when a request is pending under a different id; with no pending
            ' id any argument is accepted. Because Or does not short-circuit, GuidStringsMatch is
            ' called in both cases.
            If m_FDTInvokeId = "" Or CRTContext.GuidStringsMatch(m_FDTInvokeId, aFDTInvokeId) Then
                With RTContext
                    ' The state is captured before the reset because the log message and the ended
                    ' event below depend on it.
                    Dim OperationState As RTOnlineTransactionState = m_OnlineTransactionState
                    m_OnlineTransactionState = RTOnlineTransactionState.otsNone
                    If m_ProgressTitle <> "" Then
                        ' Progress is reset to 0 on cancel, whereas EndProcess reports 100.
                        .FDTContainer.OnProgress(.SystemTag, m_ProgressTitle, 0, False)
                        m_ProgressTitle = ""
                    End If
                    ' Calls the base handler directly, bypassing this class's override, so no
                    ' end-process lock is taken and no automatic EndProcess runs.
                    MyBase.OnProcessFinished(GroupId, .Communicator.GetGroupExtraData(GroupId))
                    Clear()
                    ' With no pending FDT request, only the local state is reset, and nothing is
                    ' logged or raised.
                    If m_FDTInvokeId <> String.Empty Then
                        'If UnDownload, inform about the aborted process
                        m_FDTInvokeId = ""
                        Dim sStrIdx As String
                        ' Only the two download states count as download; any other state,
                        ' including otsNone, is reported as an upload cancel.
                        If OperationState = RTOnlineTransactionState.otsDownloading Or _
                                 OperationState = RTOnlineTransactionState.otsDownloadValidating Then
                            sStrIdx = "param_download_canceled"
                        Else
                            sStrIdx = "param_upload_canceled"
                        End If
                        .LogErrorMessage(.GetRuntimeDictionaryMessage(sStrIdx))
                        m_LastStartedFDTInvokeId = ""
                        If OperationState = RTOnlineTransactionState.otsDownloading Or _
                           OperationState = RTOnlineTransactionState.otsDownloadValidating Then
                            ' A cancel raises the ended event with False but does not call
                            ' OnDownloadFinished or OnUploadFinished on the container.
                            .DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.FdtDownloadEnded, False)
                        Else
                            .DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.FdtUploadEnded, False)
                        End If
                    End If
                    ' The data lock is released whether or not a request was pending.
                    ReleaseEndProcessLock()
                    bOK = True
                End With
            End If
        End SyncLock
        Return bOK
    End Function

    ''' <summary>
    ''' abSuccess is both input and output: a successful validation run can turn it False, and
    ''' EndProcess uses the changed value for its ended event. The method does nothing for otsNone
    ''' or an empty id.
    ''' </summary>
    Public Sub FinishFDTOnlineProcess(ByVal aFDTInvokeId As String, ByVal aTransactionState As RTOnlineTransactionState, _
                             ByVal abValidationError As Object, ByRef abSuccess As Boolean)
        SyncLock m_CommLock
            If aTransactionState <> RTOnlineTransactionState.otsNone Then
                If aFDTInvokeId <> "" Then
                    With RTContext
                        Dim bValidation As Boolean = aTransactionState = RTOnlineTransactionState.otsUploadValidating Or _
                                                    aTransactionState = RTOnlineTransactionState.otsDownloadValidating
                        Dim sMsg As String = Nothing
                        ' For a communication failure, the message key is chosen in the order
                        ' validation, then download, then upload.
                        If Not abSuccess Then
                            Dim sStrIdx As String
                            If bValidation Then
                                sStrIdx = "comm_err_at_device_validation"
                            ElseIf aTransactionState = RTOnlineTransactionState.otsDownloading Then
                                sStrIdx = "comm_err_at_param_download"
                            Else
                                sStrIdx = "comm_err_at_param_upload"
                            End If
                            sMsg = .GetRuntimeDictionaryMessage(sStrIdx)
                        ElseIf bValidation Then
                            ' A successful validation run still fails when no validation result
                            ' was given (Nothing) or the result converts to True. For example,
                            ' EndProcess(Nothing) after a clean validation logs
                            ' "validation_failed" and reports False.
                            If abValidationError Is Nothing OrElse CBool(abValidationError) Then
                                'validation error occured or validator is not present
                                abSuccess = False
                                sMsg = .GetRuntimeDictionaryMessage("validation_failed")
                            End If
                        End If
                        If sMsg IsNot Nothing Then
                            .LogErrorMessage( _
                                sMsg & Environment.NewLine & Environment.NewLine & _
                                .GetRuntimeDictionaryMessage("comm_recover_hint"))
                        End If
                        ' Only a successful plain upload or download marks the data set as fully
                        ' loaded; validation runs never change it.
                        If abSuccess And Not bValidation Then
                            .DtmDataState.DataSetState = CRTDtmDataState.RTDtmDataSetState.dssAllDataLoaded
                        End If
                        ' Download states go to OnDownloadFinished and all other states to
                        ' OnUploadFinished, each with the possibly changed success flag.
                        If aTransactionState = RTOnlineTransactionState.otsDownloading Or _
                  aTransactionState = RTOnlineTransactionState.otsDownloadValidating Then
                            .FDTContainer.OnDownloadFinished(aFDTInvokeId, abSuccess)
                        Else
                            .FDTContainer.OnUploadFinished(aFDTInvokeId, abSuccess)
                        End If

                    End With
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' only ends a valid process, if a process is valid.
    ''' Ends processing of the FDT command by calling OnCompleted()
    ''' Marks the transaction state to tsOK
    ''' </summary>
    Public Sub EndProcess(ByVal abValidationError As Object)
        SyncLock m_CommLock
            If m_OnlineTransactionState <> RTOnlineTransactionState.otsNone Then 'Valid processing
                ' While the group is still executing nothing is ended, but the lock release below
                ' still runs.
                If Not IsExecuting Then
                    With RTContext
                        Dim OperationState As RTOnlineTransactionState = m_OnlineTransactionState
                        ' The result and state are captured before Clear() and the reset, so the
                        ' report uses the values of the run being ended.
                        Dim Result As RTTransactionGroupStatus = LastResultStatus
                        m_OnlineTransactionState = RTOnlineTransactionState.otsNone
                        If m_ProgressTitle <> "" Then
                            .FDTContainer.OnProgress(.SystemTag, m_ProgressTitle, 100, False)
                            m_ProgressTitle = ""
                        End If
                        Clear()
                        If m_FDTInvokeId <> String.Empty Then
                            Dim sFDTInvokeId As String = m_FDTInvokeId
                            ' Good/bad result can only be evaluated here in the main (UI) thread;
                            ' this is necessary for validation purposes
                            Dim bOK As Boolean = (Result = RTTransactionGroupStatus.tgsOK)
                            ' The id is cleared before reporting, so a later EndProcess or
                            ' CancelUpDownload finds no pending request.
                            m_FDTInvokeId = ""
                            FinishFDTOnlineProcess(sFDTInvokeId, OperationState, abValidationError, bOK)
                            m_LastStartedFDTInvokeId = ""
                            If OperationState = RTOnlineTransactionState.otsDownloading Or _
                          OperationState = RTOnlineTransactionState.otsDownloadValidating Then
                                .DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.FdtDownloadEnded, bOK)
                            Else
                                .DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.FdtUploadEnded, bOK)
                            End If

                        End If
                    End With
                End If
            End If
            ' Runs on every call, even when no process was ended, so any data lock held since
            ' OnProcessFinished is released here.
            ReleaseEndProcessLock()
        End SyncLock
    End Sub

    Public Function DownloadRequest(ByVal aFDTInvokeId As String, ByVal aCommandList As Comm.IRTCommandList, _
                                    ByVal aValidation As Boolean, _
                                    Optional ByVal aDisplayProgress As Boolean = True, _
                                    Optional ByVal aOriginator As IRTProgress = Nothing, _
                                    Optional ByVal aExtraData As Object = Nothing) As Boolean
        With RTContext
            Dim DataSetState As CRTDtmDataState.RTDtmDataSetState = .DtmDataState.DataSetState
            ' A download is refused outright when the data set is dssInvalidModified or dssZombie.
            If DataSetState <> CRTDtmDataState.RTDtmDataSetState.dssInvalidModified AndAlso DataSetState <> CRTDtmDataState.RTDtmDataSetState.dssZombie Then
                Dim result As RTTransactionGroupStatus = RequestUpDownload(aFDTInvokeId, aCommandList, True, aValidation, aDisplayProgress, aOriginator, aExtraData)
                DownloadRequest = (result = RTTransactionGroupStatus.tgsOK)
                ' Failures are explained only for non-validation runs: no commands in the list, a
                ' locked data set (tgsLockErr), or a generic start failure.
                If Not DownloadRequest AndAlso Not aValidation Then
                    Dim cmd As Comm.IRTCommand = Nothing
                    ' First is used only to learn whether the list holds any command.
                    aCommandList.First(cmd, True)
                    If cmd Is Nothing Then
                        .LogErrorMessage(.GetRuntimeDictionaryMessage("no_commands_for_param_download"))
                    Else
                        If result = RTTransactionGroupStatus.tgsLockErr Then
                            .LogErrorMessage(.GetRuntimeDictionaryMessage("cannot_start_comm_locked_dataset"))
                        Else
                            .LogErrorMessage(.GetRuntimeDictionaryMessage("cannot_start_param_download"))
                        End If
                    End If
                End If
            Else
                DownloadRequest = False
                .LogErrorMessage(.GetRuntimeDictionaryMessage("cannot_start_incon_param_download"))
            End If
        End With
    End Function

    Public Function UploadRequest(ByVal aFDTInvokeId As String, ByVal aCommandList As Comm.IRTCommandList, _
                                    ByVal aValidation As Boolean, _
                                  Optional ByVal aDisplayProgress As Boolean = True, _
                                  Optional ByVal aOriginator As IRTProgress = Nothing, _
                                  Optional ByVal aExtraData As Object = Nothing) As Boolean
        ' Unlike DownloadRequest, no data-set state check is made before starting.
        Dim result As RTTransactionGroupStatus = RequestUpDownload(aFDTInvokeId, aCommandList, False, aValidation, aDisplayProgress, aOriginator, aExtraData)
        UploadRequest = (result = RTTransactionGroupStatus.tgsOK)
        If Not UploadRequest AndAlso Not aValidation Then
            With RTContext
                Dim cmd As Comm.IRTCommand = Nothing
                aCommandList.First(cmd, False)
                If cmd Is Nothing Then
                    .LogErrorMessage(.GetRuntimeDictionaryMessage("no_commands_for_param_upload"))
                Else
                    If result = RTTransactionGroupStatus.tgsLockErr Then
                        .LogErrorMessage(.GetRuntimeDictionaryMessage("cannot_start_comm_locked_dataset"))
                    Else
                        .LogErrorMessage(.GetRuntimeDictionaryMessage("cannot_start_param_upload"))
                    End If
                End If
            End With
        End If
    End Function
    ''' <summary>
    ''' Ignores completions of other groups. With no originator, the process is ended at once;
    ''' otherwise the data lock stays held until the originator calls EndProcess or
    ''' CancelUpDownload.
    ''' </summary>
    Protected Overrides Sub OnProcessFinished(ByVal aInvokeId As String, ByVal aExtraData As Object)
        SyncLock m_CommLock
            If IsMyGroupId(aInvokeId) Then
                With RTContext
                    ' The originator is read before the base handler runs, so the decision uses
                    ' the originator of this run.
                    Dim Originator As IRTProgress = Me.Originator
                    ' Called before the base handler because SetEndProcessLock locks only while
                    ' IsExecuting is still true.
                    SetEndProcessLock()
                    MyBase.OnProcessFinished(aInvokeId, aExtraData)
                    If Originator Is Nothing Then
                        ' Ending with Nothing makes a validation run report failure, because
                        ' FinishFDTOnlineProcess needs an explicit False result.
                        EndProcess(Nothing)
                    End If
                End With
            End If
        End SyncLock
    End Sub
    Protected Overrides Sub OnProcessProgress(ByVal aInvokeId As String, ByVal aPercent As Short, ByVal aExtraData As Object)
        SyncLock m_CommLock
            If IsMyGroupId(aInvokeId) Then
                With RTContext
                    ' The started event fires on the first 0% report of each new invoke id; upload
                    ' states raise FdtUploadStarted, and every other state raises
                    ' FdtDownloadStarted.
                    If aPercent = 0 AndAlso m_FDTInvokeId <> "" AndAlso m_FDTInvokeId <> m_LastStartedFDTInvokeId Then
                        m_LastStartedFDTInvokeId = m_FDTInvokeId
                        If OnlineTransactionState = RTOnlineTransactionState.otsUploading Or _
              OnlineTransactionState = RTOnlineTransactionState.otsUploadValidating Then
                            .DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.FdtUploadStarted, Nothing)
                        Else
                            .DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.FdtDownloadStarted, Nothing)
                        End If
                    End If
                    MyBase.OnProcessProgress(aInvokeId, aPercent, aExtraData)
                    ' Progress goes to the container only when a title was set, with True here,
                    ' compared with False for the final 0 or 100 sent on cancel or end.
                    If m_ProgressTitle <> "" Then
                        .FDTContainer.OnProgress(.SystemTag, m_ProgressTitle, aPercent, True)
                    End If

                End With
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Read by OnProcessProgress to choose the started event; otherwise it reflects the state set
    ''' by RequestUpDownload until an end or cancel resets it.
    ''' </summary>
    Public ReadOnly Property OnlineTransactionState() As RTOnlineTransactionState
        Get
            Return m_OnlineTransactionState
        End Get
    End Property
End Class
