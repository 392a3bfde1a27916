' Implements the COM-facing side of an FDT DTM as an abstract base class. Every interface method
' first checks the FDT state held in m_FdtState and refuses calls that don't fit. It then forwards
' the work to RTContext and its data state, data model, function manager, communicator and
' container wrapper. All state changes go through ChangeFdtState, which raises DtmEvent so an
' override can react. The expected order is InitNew or Load, then IDtm Environment, IDtm InitNew
' for a new data set, Config, optionally SetCommunication and ReleaseCommunication, and finally
' PrepareToDelete or PrepareToRelease, whose last steps can wait for GUI clients or a save to
' report back; parameter and online calls hold m_CallQueue's lock while they work, and
' communication callbacks are queued through it.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports MIDETRA.DTM.FDT.Channels
Imports MIDETRA.DTM.Global.Tracing
Imports Jigfdt.COMInterop
Imports Jigfdt.Fdt100

''' <summary>
''' ComVisible(False) keeps this MustInherit class itself out of COM type information; being
''' abstract, it is only ever instantiated as a derived class.
''' </summary>
<ComVisible(False)>
Public MustInherit Class CRTDtmInterface
    Inherits CRTInterfaceWrapper
    Implements IRTProgress
    Implements UCOMIPersistStreamInit
    Implements IDtmChannel

    Implements IDtm
    Implements IFdtEvents
    Implements IDtmInformation
    Implements IDtmOnlineParameter
    Implements IDtmParameter
    Implements IFdtCommunicationEvents
    Implements IDtmActiveXInformation
    Implements IDtmDocumentation
#Region " NestedTypes: RTDtmFdtState, RTDtmEventType, RTKeyOperation "

    ''' <summary>
    ''' Lifecycle states as this class moves through them: dfsUp at construction; InitNew gives
    ''' dfsNewCreated and Load gives dfsExistingCreated; Environment gives dfsNewEnabled for a new
    ''' data set or dfsRunning for a loaded one; IDtm InitNew gives dfsRunning; Config gives
    ''' dfsConfigured; SetCommunication gives dfsCommunicationSet and ReleaseCommunication returns
    ''' to dfsConfigured; PrepareToDelete ends in dfsDestroyed and release ends in dfsZombie, from
    ''' which InitNew or Load may start again. No code in this class enters dfsGoingOnline,
    ''' dfsOnline or dfsGoingOffline; SetCommunication hands ChangeFdtState to the communicator as a
    ''' delegate.
    ''' </summary>
    Public Enum RTDtmFdtState
        dfsUndefined
        dfsUp
        dfsNewCreated
        dfsExistingCreated
        dfsNewEnabled
        dfsRunning
        dfsConfigured
        dfsDestroyed
        dfsZombie
        dfsCommunicationSet
        dfsGoingOnline
        dfsOnline
        dfsGoingOffline
    End Enum

    ''' <summary>
    ''' Event codes passed to DtmEvent. Only three members carry explicit values, so the rest count
    ''' on from them: FdtLock is 2, FdtUnlock 3, CommStateChanged 4, and GuiEnable 20 up to
    ''' FdtDownloadEnded at 31. Inserting a member shifts the implicit values after it until the
    ''' next explicit one.
    ''' </summary>
    Public Enum RTDtmEventType
        FdtStateChanged = 1
        FdtLock
        FdtUnlock
        CommStateChanged
        GuiLanguageChanged = 11
        GuiDisable = 19
        GuiEnable
        GuiLock
        GuiUnlock
        ParamLockDistribution
        ParamUnlockDistribution
        GuiUpdateAll
        GuiCloseAll
        GuiValidateData
        FdtUploadStarted
        FdtUploadEnded
        FdtDownloadStarted
        FdtDownloadEnded
    End Enum

    ''' <summary>
    ''' Operations a derived class can veto through ProhibitKeyOperation. Each call site decides
    ''' what a veto means, from refusing the call to clearing saved data or redirecting a parameter
    ''' path.
    ''' </summary>
    Public Enum RTKeyOperation
        None
        LoadData
        SaveData
        TransitionToConfigured
        GetDocumentation
        DownloadRequest
        UploadRequest
        SetParameters
        GetParameters
    End Enum

#End Region
#Region " Private Variables "

    ''' <summary>
    ''' Byte size of the last property bag written or read, used by GetSizeMax as the base of its
    ''' estimate. A value of 0 means not known yet, so the next GetSizeMax serializes the data once
    ''' to learn it; Load and Save refresh it and InitNew resets it.
    ''' </summary>
    Private m_nLastPersistentSize As Long = 0

#End Region
#Region " Protected Variables "

    ''' <summary>
    ''' Invoke id of an asynchronous communication shutdown begun by PrepareToReleaseCommunication,
    ''' empty while none is pending. OnProcessFinished finishes the release only for a matching id,
    ''' and SetCommunication and ReleaseCommunication clear it.
    ''' </summary>
    Protected m_ShutDownId As String = String.Empty
    ''' <summary>
    ''' Holds the save request issued during release when the container saves asynchronously.
    ''' DoPrepareToRelease adds the system tag and registers DoPrepareToReleasePart2 as the done
    ''' delegate, and IPersistStreamInit_Save marks the tag finished.
    ''' </summary>
    Private m_SaveTask As New CRTTaskList
    ''' <summary>
    ''' Starts at dfsUp and is assigned only in ChangeFdtState, so every transition is traced and
    ''' announced through DtmEvent.
    ''' </summary>
    Private m_FdtState As RTDtmFdtState = RTDtmFdtState.dfsUp
    ''' <summary>
    ''' Parameter and online calls lock and unlock this queue around their work, and communication
    ''' callbacks reach the communicator through it. It is cleared on delete and release and
    ''' disposed in DoPrepareToReleasePart2, which is why leaving dfsZombie recreates its
    ''' synchronization control.
    ''' </summary>
    Protected m_CallQueue As New CRTCallQueue(True)
    ''' <summary>
    ''' Data read by Load, kept until IDtm_Environment applies it to the data model and data state
    ''' and then set to Nothing. Environment refuses an existing data set while this is Nothing.
    ''' </summary>
    Private m_PropertyBag As CRTPropertyBag = Nothing

#End Region
#Region " Textkeys for tracing and exceptions "

    ''' <summary>
    ''' Fixed texts for traces and exceptions, passed to the tracer or to InvalidOperationException
    ''' as they stand rather than looked up in the runtime dictionary.
    ''' </summary>
    Private Const INVALID_FDT_TRANSITION As String = "Invalid FDT transition."
    Private Const INVALID_FDT_CALL As String = "FDT call doesn't match FDT state."
    Private Const INVALID_ARGUMENTS_IN_FDT_CALL As String = "Invalid arguments in FDT call."
    Private Const NOTSUPPORTED_TRANSITION_FROM_ZOMBIE As String = "Transition from zombie state not supported."
    Private Const RELEASE_BLOCKED_BY_USERDIALOG As String = "Cannot release when a FDT user dialog is open."
    Private Const NO_PROPERTYBAG_LOADED As String = "Property pag was not loaded successfully."

#End Region
#Region " Properties: FdtState, CallQueue "

    Public ReadOnly Property FdtState() As RTDtmFdtState
        Get
            Return m_FdtState
        End Get
    End Property

    Public ReadOnly Property CallQueue() As CRTCallQueue
        Get
            Return m_CallQueue
        End Get
    End Property

#End Region
#Region " Methods: ChangeFdtState, PendingResponsesOnGuiCloseAll, UpdateDeviceInformation, DoPrepareToDelete, ProhibitKeyOperation, DtmEvent, DoPrepareToRelease, DoPrepareToReleasePart2 "

    ''' <summary>
    ''' Used to ascertain that state changes are communicated to the GUI.
    ''' </summary>
    Protected Sub ChangeFdtState(ByVal aNewState As RTDtmFdtState)
        ' Setting the current state again does nothing: there is no trace and no FdtStateChanged
        ' event, even when the communicator reports the same state again through the delegate.
        If aNewState = m_FdtState Then
            Exit Sub
        End If
        ' The old state is kept so FdtStateChanged can carry it as the event parameter. Handlers
        ' read the new state from FdtState, which is already updated when DtmEvent runs.
        Dim oOldState As RTDtmFdtState = m_FdtState
        m_FdtState = aNewState
        Tracer.ReportMessage(Tracer.CurrentMethod, m_FdtState, "changed FDT state to", ITracer.RTSeverity.info)
        DtmEvent(RTDtmEventType.FdtStateChanged, oOldState)
    End Sub

    ''' <summary>
    ''' Asks every GUI client to close before delete or release. The container's AppClosedTasks list
    ''' is emptied first, so only tasks registered by handlers of this GuiCloseAll event count. With
    ''' nothing pending it returns False and the caller finishes at once; otherwise the delegate is
    ''' stored on the list and True tells the caller the rest is left to that delegate.
    ''' </summary>
    Protected Function PendingResponsesOnGuiCloseAll(ByVal aDoneDelegate As CRTTaskList.DTasksDone) As Boolean
        Dim oTaskList As CRTTaskList = RTContext.FDTContainer.AppClosedTasks
        oTaskList.Clear()
        DtmEvent(RTDtmEventType.GuiCloseAll)
        If Not oTaskList.IsPending Then
            Return False
        End If
        oTaskList.TasksDoneDelegate = aDoneDelegate
        Return True
    End Function

    ''' <summary>
    ''' Completes aDeviceInfo from the matching device type information, copying type information,
    ''' language ids, bus categories and icon path. It returns True only when both ids are present
    ''' and a match exists; a missing match is logged, missing ids are not.
    ''' </summary>
    Protected Overridable Function UpdateDeviceInformation(ByVal aDeviceInfo As CRTDtmInit) As Boolean
        With aDeviceInfo
            ' Comparing a String to Nothing with = is also True for an empty string, so an empty
            ' manufacturer or device type id counts as missing.
            If Not (.ManufacturerId = Nothing Or .DeviceTypeId = Nothing) Then
                Dim oInfo As CRTDtmInit = .GetMatchingDeviceInformation(RTContext)
                If oInfo Is Nothing Then
                    ' The dictionary text is filled with three values in this order: manufacturer
                    ' id, device type id and subdevice type.
                    RTContext.LogErrorMessage(String.Format(
                                                  RTContext.GetRuntimeDictionaryMessage(
                                                      "devtype_x_y_z_not_supported"), .ManufacturerId,
                                                  .DeviceTypeId,
                                                  .SubDeviceType))
                Else
                    .DeviceTypeInformation = oInfo.DeviceTypeInformation
                    .LanguageIds = oInfo.LanguageIds
                    .BusCategories = oInfo.BusCategories
                    .DeviceIconPath = oInfo.DeviceIconPath
                    Return True
                End If
            End If
        End With
        Return False
    End Function

    ''' <summary>
    ''' Matches the task-list done delegate, so PendingResponsesOnGuiCloseAll can run it after the
    ''' GUI clients close; bSuccess is not read. Queued calls are dropped, the data set is marked
    ''' zombie and the state becomes dfsDestroyed, from which PrepareToRelease is still accepted.
    ''' </summary>
    Protected Overridable Sub DoPrepareToDelete(ByVal bSuccess As Boolean)
        m_CallQueue.Clear()
        RTContext.DtmDataState.DataSetState = CRTDtmDataState.RTDtmDataSetState.dssZombie
        ChangeFdtState(RTDtmFdtState.dfsDestroyed)
    End Sub

    ''' <summary>
    ''' Veto hook for derived classes. Returning True for an operation makes the matching interface
    ''' method refuse or empty its work, as each call site shows.
    ''' </summary>
    Public Overridable Function ProhibitKeyOperation(ByVal aOperationKey As RTKeyOperation) As Boolean
        '-- Default is no keyoperation is prohibited
        Return False
    End Function

    ''' <summary>
    ''' Central notification point for state, lock, language and GUI events. The base traces the
    ''' event and, for a few types, tells the container through OnFunctionChanged with the system
    ''' tag. Every other type, such as GuiValidateData or GuiCloseAll, has an effect only in an
    ''' override.
    ''' </summary>
    Public Overridable Sub DtmEvent(ByVal aEvent As RTDtmEventType, Optional ByVal aEventParameter As Object = Nothing)
        Tracer.ReportMessage(Tracer.CurrentMethod, aEvent, "raised DTM event", ITracer.RTSeverity.info)
        Select Case aEvent
            Case RTDtmEventType.FdtStateChanged
                Select Case FdtState
                    ' Only arriving in dfsCommunicationSet, dfsOnline or dfsConfigured triggers
                    ' the notification. For example, dfsRunning to dfsConfigured does, while
                    ' dfsCommunicationSet to dfsGoingOnline does not.
                    Case RTDtmFdtState.dfsCommunicationSet, RTDtmFdtState.dfsOnline, RTDtmFdtState.dfsConfigured
                        RTContext.FDTContainer.OnFunctionChanged(RTContext.SystemTag)
                End Select
            Case RTDtmEventType.FdtLock
                '-- Forcing controls to recheck state.
                RTContext.FDTContainer.OnFunctionChanged(RTContext.SystemTag)
                ' Lock and unlock are passed on recursively as GuiLock and GuiUnlock, so an
                ' override sees both the FDT event and the GUI event.
                DtmEvent(RTDtmEventType.GuiLock)
            Case RTDtmEventType.FdtUnlock
                '-- Forcing controls to recheck state.
                RTContext.FDTContainer.OnFunctionChanged(RTContext.SystemTag)
                DtmEvent(RTDtmEventType.GuiUnlock)
            Case RTDtmEventType.GuiLanguageChanged
                '-- Forcing controls to recheck state and text.
                RTContext.FDTContainer.OnFunctionChanged(RTContext.SystemTag)
        End Select
    End Sub

    ''' <summary>
    ''' First half of release: drops queued calls, then asks the container to save unsaved data
    ''' before DoPrepareToReleasePart2 tears the instance down. With asynchronous saving the second
    ''' half may run later from m_SaveTask's done delegate; otherwise it runs before this method
    ''' returns.
    ''' </summary>
    Protected Overridable Sub DoPrepareToRelease(ByVal bSuccess As Boolean)
        m_CallQueue.Clear()

        '-- Do the data set persistence as part of release.
        If RTContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.dpsTransient And
           RTContext.DtmDataState.DataSetState <> CRTDtmDataState.RTDtmDataSetState.dssZombie And
           RTContext.UserInformation.UserLevel > 0 And
           (RTContext.DtmInterface.FdtState = RTDtmFdtState.dfsConfigured Or
            RTContext.DtmInterface.FdtState = RTDtmFdtState.dfsGoingOffline Or
            RTContext.DtmInterface.FdtState = RTDtmFdtState.dfsOnline Or
            RTContext.DtmInterface.FdtState = RTDtmFdtState.dfsGoingOnline Or
            RTContext.DtmInterface.FdtState = RTDtmFdtState.dfsCommunicationSet) Then
            ' The task is registered before SaveRequest so that a Save, and with it
            ' TaskHasFinished, running inside SaveRequest already finds it.
            If RTContext.AsyncSaveBehavior Then
                m_SaveTask.Clear()
                m_SaveTask.AddTask(RTContext.SystemTag)
                If RTContext.FDTContainer.SaveRequest(RTContext.SystemTag) Then
                    ' If the save already finished inside SaveRequest, nothing is pending and
                    ' release continues directly; only a save still pending defers the second
                    ' half.
                    If m_SaveTask.IsPending Then
                        m_SaveTask.TasksDoneDelegate = AddressOf DoPrepareToReleasePart2
                        Exit Sub
                    End If
                Else
                    ' A refused request leaves nothing to wait for, so the task is removed and
                    ' release goes on without saving.
                    m_SaveTask.RemoveTask(RTContext.SystemTag)
                End If
            Else
                ' Without asynchronous saving the result is ignored and release continues
                ' regardless.
                RTContext.FDTContainer.SaveRequest(RTContext.SystemTag)
            End If
        End If

        Me.DoPrepareToReleasePart2(bSuccess)
    End Sub

    ''' <summary>
    ''' Final teardown: data set and FDT state go to zombie, and the container is told using the
    ''' still-valid system tag. Then the tag and container reference are dropped and the call queue
    ''' is disposed; bSuccess is not read.
    ''' </summary>
    Protected Overridable Sub DoPrepareToReleasePart2(ByVal bSuccess As Boolean)
        RTContext.DtmDataState.DataSetState = CRTDtmDataState.RTDtmDataSetState.dssZombie
        ChangeFdtState(RTDtmFdtState.dfsZombie)
        RTContext.FDTContainer.OnPreparedToRelease(RTContext.SystemTag)
        ' The tag is cleared only after OnPreparedToRelease, which receives it to identify this
        ' DTM.
        RTContext.SystemTag = ""
        RTContext.FDTContainer.FdtContainer = Nothing
        m_CallQueue.Dispose()
        '-- Don't want to bother about memory trashing when releasing the DTM.
        GC.Collect()
        ' Waiting for pending finalizers lets the objects dropped above finish finalization before
        ' this method returns.
        GC.WaitForPendingFinalizers()
    End Sub

#End Region
#Region " IPersistStreamInit implementation "

    ''' <summary>
    ''' Returns 1 while the data set is transient, and 0 when it is persistent or on any exception,
    ''' which is traced and not rethrown. GuiValidateData is raised first, as in Save, so listeners
    ''' can update the data state before it is read.
    ''' </summary>
    Protected Overridable Function IPersistStreamInit_IsDirty() As Integer _
        Implements UCOMIPersistStreamInit.IsDirty

        Tracer.EnterMethod(MethodBase.GetCurrentMethod())
        Dim nResult As Integer = 0
        Try
            DtmEvent(RTDtmEventType.GuiValidateData)
            If RTContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.dpsTransient Then
                nResult = 1
            End If
        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod(nResult)
        End Try
        Return nResult
    End Function

    ''' <summary>
    ''' Not bound to the interface here. Me.GetType gives the runtime type, so a derived driver
    ''' class returns its own GUID, not this base class's.
    ''' </summary>
    Protected Overridable Sub IPersistStreamInit_GetClassID(ByRef pClassID As System.Guid)
        '-- Nothing to do. Driver class has implemented it.
        pClassID = Me.GetType.GUID
    End Sub

    ''' <summary>
    ''' Estimates the stream size a Save would need as the last known bag size plus half of it plus
    ''' 40000 bytes. For a cached size of 10000 the result is 10000 * 3 \ 2 + 40000 = 55000; on an
    ''' exception the estimate is 0.
    ''' </summary>
    Private Sub IPersistStreamInit_GetSizeMax(ByRef pcbSize As Long) _
            Implements UCOMIPersistStreamInit.GetSizeMax

        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), pcbSize)
        Try
            ' Without a cached size, the current data is serialized once into a throwaway bag just
            ' to measure it. A bag whose size is 0 is measured again on every call.
            If m_nLastPersistentSize = 0 Then
                DtmEvent(RTDtmEventType.GuiValidateData)
                Dim oBag As New CRTPropertyBag
                RTContext.DtmDataState.WriteToPropBag(oBag)
                m_nLastPersistentSize = oBag.GetSize
            End If
            '-- Add some extra for changes in configuration.
            pcbSize = m_nLastPersistentSize * 3 \ 2 + 40000
        Catch oEx As Exception
            Tracer.ReportException(oEx)
            pcbSize = 0
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    ''' <summary>
    ''' Starts a new, empty data set, allowed only from dfsUp or from dfsZombie after a release. Any
    ''' other state throws, and the exception is traced and rethrown to the COM caller.
    ''' </summary>
    Protected Overridable Sub IPersistStreamInit_InitNew() Implements UCOMIPersistStreamInit.InitNew
        Tracer.EnterMethod(MethodBase.GetCurrentMethod())
        Try
            If Not (FdtState = RTDtmFdtState.dfsUp Or FdtState = RTDtmFdtState.dfsZombie) Then
                Throw New InvalidOperationException(INVALID_FDT_TRANSITION)
            End If
            ' Restarting from dfsZombie works only because the disposed call queue gets a new
            ' synchronization control here; the warning records the transition.
            If FdtState = RTDtmFdtState.dfsZombie Then
                '-- Must recreate the synchronization control
                m_CallQueue.CreateSyncControl()
                Tracer.ReportMessage(NOTSUPPORTED_TRANSITION_FROM_ZOMBIE, ITracer.RTSeverity.warning)
            End If
            ' Nothing for a Long is 0, so the next GetSizeMax measures the new data afresh.
            m_nLastPersistentSize = Nothing
            ChangeFdtState(RTDtmFdtState.dfsNewCreated)
        Catch oEx As Exception
            Tracer.ReportException(oEx)
            Throw
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    ''' <summary>
    ''' Reads a saved data set from the stream into m_PropertyBag without applying it;
    ''' IDtm_Environment applies it later. The state rule and zombie handling are the same as in
    ''' InitNew, and failures are rethrown.
    ''' </summary>
    Protected Overridable Sub IPersistStreamInit_Load(ByVal pStm As UCOMIStream) Implements UCOMIPersistStreamInit.Load
        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), pStm)
        Try
            If Not (FdtState = RTDtmFdtState.dfsUp Or FdtState = RTDtmFdtState.dfsZombie) Then
                Throw New InvalidOperationException(INVALID_FDT_TRANSITION)
            End If
            If FdtState = RTDtmFdtState.dfsZombie Then
                '-- Must recreate the synchronization control
                m_CallQueue.CreateSyncControl()
                Tracer.ReportMessage(NOTSUPPORTED_TRANSITION_FROM_ZOMBIE, ITracer.RTSeverity.warning)
            End If
            m_PropertyBag = New CRTPropertyBag
            m_PropertyBag.LoadFromCOMStream(pStm, False)
            ' The loaded size seeds GetSizeMax, so it needn't serialize until a Save refreshes the
            ' value.
            m_nLastPersistentSize = m_PropertyBag.GetSize
            ChangeFdtState(RTDtmFdtState.dfsExistingCreated)
        Catch oEx As Exception
            Tracer.ReportException(oEx)
            Throw
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the data set to the COM stream, accepted only from dfsConfigured and the
    ''' communication states. A failed save throws to the caller after the data lock is released and
    ''' the exception traced.
    ''' </summary>
    Protected Overridable Sub IPersistStreamInit_Save(ByVal pStm As UCOMIStream, ByVal fClearDirty As Boolean) _
        Implements UCOMIPersistStreamInit.Save

        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), pStm, fClearDirty)

        Try
            Dim bLockedData As Boolean = False
            Try
                If Not (FdtState = RTDtmFdtState.dfsConfigured Or
                        FdtState = RTDtmFdtState.dfsGoingOffline Or
                        FdtState = RTDtmFdtState.dfsOnline Or
                        FdtState = RTDtmFdtState.dfsGoingOnline Or
                        FdtState = RTDtmFdtState.dfsCommunicationSet) Then
                    Throw New InvalidOperationException(INVALID_FDT_TRANSITION)
                End If

                '-- Set the dirty flag so any observing controls update
                DtmEvent(RTDtmEventType.GuiValidateData)

                ' Only transient, that is unsaved, data is locked while it is written. bLockedData
                ' therefore records both that UnlockData is owed and that this save found the data
                ' transient.
                If RTContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.dpsTransient Then
                    bLockedData = RTContext.DtmDataState.LockData()
                End If

                '-- We'll store in a property bag first so that errors don't cause empty _
                '    files. Thus we may lose an incomplete but possibly useful save, but _
                '    the file stays big enough that we can restore session from it.
                Dim oBag As New CRTPropertyBag
                RTContext.DtmDataState.WriteToPropBag(oBag)
                ' A vetoed save still writes to the stream, but an empty bag, so none of the data
                ' set's content is stored.
                If ProhibitKeyOperation(RTKeyOperation.SaveData) Then
                    oBag.Clear()
                End If
                oBag.SaveToCOMStream(pStm, fClearDirty)

                m_nLastPersistentSize = oBag.GetSize
                ' Only a save that clears the dirty flag marks the data persistent. A copy-save
                ' leaves it transient, so IsDirty keeps returning 1.
                If fClearDirty Then
                    RTContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.dpsPersistent
                    ' When this save turned transient data into persistent data, the container
                    ' receives private persistence XML built from the same bag through
                    ' OnParameterChanged. Environment accepted the container only if it implements
                    ' IDtmEvents.
                    If bLockedData Then
                        Dim oParamPersist As New CRTDtmParamPersist
                        Dim xmlData As String =
                                oParamPersist.CreatePrivatePersistenceXML(
                                    RTContext, RTContext.DtmDataState.GetType.Name, oBag)
                        CType(RTContext.FDTContainer, IDtmEvents).OnParameterChanged(
                                RTContext.SystemTag, xmlData)
                    End If
                End If
                DtmEvent(RTDtmEventType.GuiUpdateAll)
                ' Reports the save finished to m_SaveTask, which lets a release waiting in
                ' DoPrepareToRelease go on.
                m_SaveTask.TaskHasFinished(RTContext.SystemTag, True)
            Finally
                ' The lock is released in the inner Finally, so it is freed even when writing
                ' throws, before the outer handler traces and rethrows.
                If bLockedData Then
                    RTContext.DtmDataState.UnlockData()
                End If
            End Try
        Catch oEx As Exception
            Tracer.ReportException(oEx)
            Throw
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

#End Region
#Region " IDtm implementation "

    ''' <summary>
    ''' Moves a running DTM to dfsConfigured after reading the user information XML, whose user
    ''' level release and SetParameters check later. Failures return False; exceptions are traced,
    ''' not rethrown.
    ''' </summary>
    Protected Overridable Function IDtm_Config(ByVal userInfo As String) As Boolean _
        Implements IDtm.Config

        Dim bResult As Boolean = False
        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), userInfo)
        Try
            If FdtState <> RTDtmFdtState.dfsRunning Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                ' Exit Function inside Try still runs the Finally trace. It returns the function's
                ' implicit value, which is False like bResult here, so setting bResult before such
                ' an exit would not change the result.
                Exit Function
            End If
            If Not RTContext.UserInformation.ReadXML(userInfo, RTContext) Then
                Exit Function
            End If

            ' A veto keeps the DTM in dfsRunning, although the user information has already been
            ' read.
            If ProhibitKeyOperation(RTKeyOperation.TransitionToConfigured) Then
                Exit Function
            End If

            ChangeFdtState(RTDtmFdtState.dfsConfigured)
            bResult = True

        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod(bResult)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Binds the DTM to its system tag and container. For a loaded data set it also builds the data
    ''' model and data state from the property bag and goes to dfsRunning. For a new one it only
    ''' goes to dfsNewEnabled and waits for IDtm InitNew with the device type.
    ''' </summary>
    Protected Overridable Function IDtm_Environment(
        ByVal SystemTag As String,
        ByVal container As IFdtContainer) As Boolean _
        Implements IDtm.Environment

        Dim bResult As Boolean = False
        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), SystemTag, container)
        Try
            If Not (FdtState = RTDtmFdtState.dfsNewCreated Or FdtState = RTDtmFdtState.dfsExistingCreated) Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Try
            End If

            ' SystemTag = "" is also True for Nothing. The container must implement IDtmEvents
            ' because Save later casts it to that interface.
            If SystemTag = "" OrElse
               container Is Nothing OrElse Not TypeOf container Is IDtmEvents Then
                Tracer.ReportMessage(INVALID_ARGUMENTS_IN_FDT_CALL, ITracer.RTSeverity.error)
                Exit Try
            End If

            ' Tag and container are set before the data is read; the Finally removes them again if
            ' anything below fails.
            RTContext.SystemTag = SystemTag
            RTContext.FDTContainer.FdtContainer = container

            '-- CRTDTMInit here because these are object references of the children.
            Dim aInit As CRTDtmInit

            If FdtState = RTDtmFdtState.dfsExistingCreated Then
                ' The bag from Load is consumed below, so a second Environment call after a later
                ' failure finds it Nothing and stops here.
                If m_PropertyBag Is Nothing Then
                    Tracer.ReportMessage(NO_PROPERTYBAG_LOADED, ITracer.RTSeverity.error)
                    Exit Try
                End If
                aInit = New CRTDtmInit
                ' The data model is created from the bag's init part before the data state reads
                ' the rest of the same bag.
                aInit.ReadFromPropBag(m_PropertyBag)
                RTContext.DataModel.CreateDataModel(aInit)
                ' A vetoed load empties the bag and writes back only the init information, so the
                ' data state reads no saved values.
                If ProhibitKeyOperation(RTKeyOperation.LoadData) Then
                    m_PropertyBag.Clear()
                    aInit.WriteToPropBag(m_PropertyBag)
                End If
                RTContext.DtmDataState.ReadFromPropBag(m_PropertyBag)
                ' Data just loaded matches the stored copy, so it starts persistent; IDtm_InitNew,
                ' by contrast, starts transient.
                RTContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.dpsPersistent
                m_PropertyBag = Nothing     '-- Release memory

                ' Device information is completed from the loaded ids. If that fails, the state
                ' stays dfsExistingCreated and the bag is already gone.
                If Not UpdateDeviceInformation(RTContext.DtmDeviceInfo) Then
                    Exit Try
                End If

                ChangeFdtState(RTDtmFdtState.dfsRunning)
            Else
                ChangeFdtState(RTDtmFdtState.dfsNewEnabled)
            End If

            bResult = True

        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            ' Any failure, including an exception, undoes the binding, so no failed call leaves a
            ' tag and container behind.
            If Not bResult Then
                '-- Clean up after failed environment.
                RTContext.SystemTag = ""
                RTContext.FDTContainer.FdtContainer = Nothing
            End If
            Tracer.LeaveMethod(bResult)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Returns the XML list of functions for the operation phase in OperationState, or an empty
    ''' string when the state, the XML or the build fails. Without a function manager,
    ''' CRTDtmFunctions builds a default list with the root name DTMFunctions.
    ''' </summary>
    Protected Overridable Function IDtm_GetFunctions(ByVal OperationState As String) As String _
        Implements IDtm.GetFunctions

        Dim sResult As String = String.Empty
        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), OperationState)
        Try
            If Not (FdtState = RTDtmFdtState.dfsRunning Or
                    FdtState = RTDtmFdtState.dfsConfigured Or
                    FdtState = RTDtmFdtState.dfsGoingOffline Or
                    FdtState = RTDtmFdtState.dfsOnline Or
                    FdtState = RTDtmFdtState.dfsGoingOnline Or
                    FdtState = RTDtmFdtState.dfsCommunicationSet) Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Try
            End If

            '-- Unpack the operation phase.
            Dim aPhase As New CRTOperationPhase
            If Not aPhase.ReadXML(OperationState, RTContext) Then
                Exit Try
            End If

            If RTContext.FunctionMan Is Nothing Then
                '-- A driverclass must implement a custom function manager and access the
                '   customcontrols through them. A way to locate the required customcontrol
                '   not using a function manager is not known. Only visual studiohelp stuff.
                '   A more user friendly approach is to make an automatic designtime html
                '   help for each customcontrol and insert the code line in execute button
                '   click when a customcontrol is inserted into the designtime frame.
                Dim aDesc As New CRTDtmFunctions
                sResult = aDesc.CreateXML(RTContext, "DTMFunctions", aPhase.OperationPhase)
            Else
                sResult = RTContext.FunctionMan.GetFunctionsXML(aPhase.OperationPhase)
            End If

        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod(sResult)
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Creates a new data set for the device type described in the XML, allowed only from
    ''' dfsNewEnabled, that is after Environment on a new instance. The device information must
    ''' resolve before the data model and data state are built. The data starts transient, so
    ''' IsDirty reports 1 and a later release can ask for a save.
    ''' </summary>
    Protected Overridable Function IDtm_InitNew(ByVal deviceType As String) As Boolean _
         Implements IDtm.InitNew

        Dim bResult As Boolean = False
        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), deviceType)
        Try
            If Not FdtState = RTDtmFdtState.dfsNewEnabled Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Function
            End If

            Dim aInit As New CRTDtmInit
            If Not aInit.ReadXML(deviceType, RTContext) Then
                Exit Function
            End If

            If Not UpdateDeviceInformation(aInit) Then
                Exit Function
            End If

            RTContext.DataModel.CreateDataModel(aInit)
            RTContext.DtmDataState.InitNew(aInit)
            RTContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.dpsTransient
            ChangeFdtState(RTDtmFdtState.dfsRunning)

            bResult = True

        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod(bResult)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Passes a parsed function call to the function manager, which alone decides the result;
    ''' unreadable XML or a missing function manager gives False. The call is accepted from
    ''' dfsConfigured and the communication states.
    ''' </summary>
    Protected Overridable Function IDtm_InvokeFunctionRequest(
         ByVal InvokeId As String,
         ByVal FunctionCall As String) As Boolean _
        Implements IDtm.InvokeFunctionRequest

        Dim bResult As Boolean = False
        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), InvokeId, FunctionCall)
        Try
            If Not (FdtState = RTDtmFdtState.dfsConfigured Or
                    FdtState = RTDtmFdtState.dfsGoingOffline Or
                    FdtState = RTDtmFdtState.dfsOnline Or
                    FdtState = RTDtmFdtState.dfsGoingOnline Or
                    FdtState = RTDtmFdtState.dfsCommunicationSet) Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Function
            End If

            '-- Unpack the functioncall.
            Dim aCall As New CRTFunctionCall
            If Not aCall.ReadXML(FunctionCall, RTContext) Then
                Exit Function
            End If

            If RTContext.FunctionMan Is Nothing Then
                Exit Function
            End If
            bResult = RTContext.FunctionMan.InvokeFunctionRequest(InvokeId, aCall)
        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod(bResult)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Accepted only in dfsConfigured. GUI clients are asked to close first. When some still have
    ''' to respond, True is returned now and DoPrepareToDelete runs later as the done delegate;
    ''' otherwise it runs before returning.
    ''' </summary>
    Protected Overridable Function IDtm_PrepareToDelete() As Boolean _
        Implements IDtm.PrepareToDelete

        Dim bResult As Boolean = False
        Tracer.EnterMethod(MethodBase.GetCurrentMethod())
        Try
            If FdtState <> RTDtmFdtState.dfsConfigured Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Try
            End If

            If PendingResponsesOnGuiCloseAll(AddressOf DoPrepareToDelete) Then
                bResult = True
                Exit Try
            End If

            DoPrepareToDelete(True)
            bResult = True

        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod(bResult)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Accepted from dfsNewEnabled, dfsConfigured or dfsDestroyed, but refused with False while a
    ''' user dialog of the container is open. Only from dfsConfigured are GUI clients closed first.
    ''' The release may be deferred twice, by the GUI close tasks and by an asynchronous save, while
    ''' True is returned at once.
    ''' </summary>
    Protected Overridable Function IDtm_PrepareToRelease() As Boolean _
         Implements IDtm.PrepareToRelease

        Dim bResult As Boolean = False
        Tracer.EnterMethod(MethodBase.GetCurrentMethod())
        Try
            If Not (FdtState = RTDtmFdtState.dfsNewEnabled Or
                 FdtState = RTDtmFdtState.dfsConfigured Or
                 FdtState = RTDtmFdtState.dfsDestroyed) Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Try
            End If

            If RTContext.FDTContainer.IsUserDialogInvoked Then
                Tracer.ReportMessage(RELEASE_BLOCKED_BY_USERDIALOG, ITracer.RTSeverity.warning)
                Exit Function
            End If

            If FdtState = RTDtmFdtState.dfsConfigured Then
                '-- Ensure all GUI clients are closed before you release the DTM.
                If PendingResponsesOnGuiCloseAll(AddressOf DoPrepareToRelease) Then
                    bResult = True
                    Exit Try
                End If
            End If

            DoPrepareToRelease(True)
            bResult = True

        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod(bResult)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Starts giving up the communication channel from any communication state. An active
    ''' communication is shut down asynchronously with this object as progress sink, and
    ''' OnProcessFinished completes the release when the matching id arrives. If the shutdown is
    ''' refused, the error is logged, communication is aborted and the release completes at once, as
    ''' for an inactive channel. The FDT state is not changed here; ReleaseCommunication does that.
    ''' </summary>
    Protected Overridable Function IDtm_PrepareToReleaseCommunication() As Boolean _
        Implements IDtm.PrepareToReleaseCommunication

        Dim bResult As Boolean = False
        Tracer.EnterMethod(MethodBase.GetCurrentMethod())
        Try
            If Not (FdtState = RTDtmFdtState.dfsGoingOffline Or
                FdtState = RTDtmFdtState.dfsOnline Or
                FdtState = RTDtmFdtState.dfsGoingOnline Or
                FdtState = RTDtmFdtState.dfsCommunicationSet) Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Try
            End If

            If RTContext.Communicator.CommunicationIsActive Then
                ' The new invoke id is stored before the call, so a completion reported during
                ' ShutdownCommunication can already match it.
                m_ShutDownId = CRTContext.CreateInvokeId()
                If Not RTContext.Communicator.ShutdownCommunication(m_ShutDownId, Me) Then
                    m_ShutDownId = String.Empty
                    RTContext.LogErrorMessage(RTContext.GetRuntimeDictionaryMessage("cannot_shut_down_comm"))
                    RTContext.Communicator.AbortCommunication()
                Else
                    bResult = True
                    Exit Try
                End If
            End If

            ' Synchronous completion: the communication object is dropped and the container
            ' notified, as OnProcessFinished does in the asynchronous case.
            m_ShutDownId = String.Empty
            RTContext.Communicator.FdtCommunication = Nothing
            RTContext.FDTContainer.OnPreparedToReleaseCommunication(RTContext.SystemTag)
            bResult = True

        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod(bResult)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Only stores the flag on the context; accepted from dfsConfigured and the communication
    ''' states.
    ''' </summary>
    Protected Overridable Function IDtm_PrivateDialogEnabled(ByVal enabled As Boolean) As Boolean _
            Implements IDtm.PrivateDialogEnabled

        Dim bResult As Boolean = False
        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), enabled)
        Try
            If Not (FdtState = RTDtmFdtState.dfsConfigured Or
                    FdtState = RTDtmFdtState.dfsGoingOffline Or
                    FdtState = RTDtmFdtState.dfsOnline Or
                    FdtState = RTDtmFdtState.dfsGoingOnline Or
                    FdtState = RTDtmFdtState.dfsCommunicationSet) Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Try
            End If

            RTContext.PrivateDialogEnabled = enabled
            bResult = True
        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod(bResult)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Returns to dfsConfigured only from dfsCommunicationSet and only when no communication is
    ''' active. An active one gives False without a warning, so PrepareToReleaseCommunication has to
    ''' finish first.
    ''' </summary>
    Protected Overridable Function IDtm_ReleaseCommunication() As Boolean _
        Implements IDtm.ReleaseCommunication

        Dim bResult As Boolean = False
        Tracer.EnterMethod(MethodBase.GetCurrentMethod())
        Try
            If FdtState <> RTDtmFdtState.dfsCommunicationSet Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Try
            End If

            If RTContext.Communicator.CommunicationIsActive Then
                Exit Try
            End If

            RTContext.Communicator.FdtCommunication = Nothing
            m_ShutDownId = String.Empty
            ' The state delegate is removed before the state change, so the communicator can no
            ' longer move FdtState once the DTM is back in dfsConfigured.
            RTContext.Communicator.FdtStateChangeDelegate = Nothing
            ChangeFdtState(RTDtmFdtState.dfsConfigured)
            bResult = True

        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod(bResult)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Accepts the communication object only in dfsConfigured. Handing ChangeFdtState to the
    ''' communicator as its delegate lets it move the FDT state into the online states, which no
    ''' code in this class enters itself.
    ''' </summary>
    Protected Overridable Function IDtm_SetCommunication(ByVal communication As IFdtCommunication) As Boolean _
            Implements IDtm.SetCommunication

        Dim bResult As Boolean = False
        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), communication)
        Try
            If FdtState <> RTDtmFdtState.dfsConfigured Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Try
            End If

            RTContext.Communicator.FdtCommunication = communication
            m_ShutDownId = String.Empty
            RTContext.Communicator.FdtStateChangeDelegate = AddressOf ChangeFdtState
            ChangeFdtState(RTDtmFdtState.dfsCommunicationSet)
            bResult = True

        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod(bResult)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Switches the text language in dfsRunning, dfsConfigured or dfsCommunicationSet. A requested
    ''' id that isn't listed is mapped to a listed one by its low ten bits, the primary language
    ''' part of a Windows language id; if nothing matches, the answer is False. Asking for the
    ''' current language returns True without an event.
    ''' </summary>
    Protected Overridable Function IDtm_SetLanguage(ByVal LanguageId As Integer) As Boolean _
        Implements IDtm.SetLanguage

        Dim bResult As Boolean = False
        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), LanguageId)
        Try
            If Not (FdtState = RTDtmFdtState.dfsRunning Or
                    FdtState = RTDtmFdtState.dfsConfigured Or
                    FdtState = RTDtmFdtState.dfsCommunicationSet) Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Function
            End If

            With RTContext.DtmDeviceInfo
                ' Example: a request for 2055 not in the list gives nBasicText = 2055 And 1023 =
                ' 7. If 7 is listed it is used; otherwise the first listed id whose low bits equal
                ' 7, such as 1031, is chosen. A LanguageIds of Nothing makes Array.IndexOf throw,
                ' which is traced and returns False.
                If Array.IndexOf(.LanguageIds, LanguageId) < 0 Then
                    Dim nBasicText As Integer = LanguageId And 1023
                    If Array.IndexOf(.LanguageIds, nBasicText) < 0 Then
                        Dim nIndex As Integer
                        For nIndex = 0 To .LanguageIds.GetUpperBound(0)
                            '-- Rule: If major language present but sublanguage not, _
                            '   use the first listed dialect with missing sublanguage
                            If (.LanguageIds(nIndex) And 1023) = nBasicText Then
                                Exit For
                            End If
                        Next
                        ' A For loop that ends without Exit For leaves the counter one past the
                        ' upper bound, which is how no match is detected here.
                        If nIndex > .LanguageIds.GetUpperBound(0) Then
                            '-- Device doesn't support language
                            Exit Function
                        End If
                        LanguageId = .LanguageIds(nIndex)
                    Else
                        LanguageId = nBasicText
                    End If
                End If
            End With

            If LanguageId = RTContext.CurrentLanguageId Then
                '-- Already where we want to be
                bResult = True
                Exit Try
            End If

            Dim nOldLanguage As Integer = RTContext.CurrentLanguageId
            RTContext.CurrentLanguageId = LanguageId
            ' Reading the value back shows whether the setter accepted it. If it kept the old
            ' language, no event is raised and the result is False.
            If RTContext.CurrentLanguageId = nOldLanguage Then
                '-- The driver doesn't react to the language change. _
                '   Text rendering properties of controls should never change.
                Exit Function
            End If

            ' GuiLanguageChanged makes the base DtmEvent notify the container through
            ' OnFunctionChanged.
            DtmEvent(RTDtmEventType.GuiLanguageChanged)
            bResult = True

        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod(bResult)
        End Try
        Return bResult
    End Function

#End Region
#Region " IDtmChannel member implementation "

    ''' <summary>
    ''' Builds a channel collection from the data model's channel list, walking it with First and
    ''' NextOf and wrapping only active channels; all wrappers share one method tracer. It is
    ''' accepted in every state outside the listed ones, where it returns Nothing instead. An empty
    ''' collection comes back when the data model has no channel list.
    ''' </summary>
    Protected Overridable Function IDtmChannel_GetChannels() As IFdtChannelCollection Implements IDtmChannel.GetChannels
        Tracer.EnterMethod(MethodBase.GetCurrentMethod())
        Dim oResult As IFdtChannelCollection = Nothing
        Try
            If Not (FdtState = RTDtmFdtState.dfsUp Or
                    FdtState = RTDtmFdtState.dfsNewCreated Or
                    FdtState = RTDtmFdtState.dfsExistingCreated Or
                    FdtState = RTDtmFdtState.dfsNewEnabled Or
                    FdtState = RTDtmFdtState.dfsDestroyed Or
                    FdtState = RTDtmFdtState.dfsZombie) Then
                DtmEvent(RTDtmEventType.GuiValidateData)
                Dim aFdtList As New CRTFdtChannelCollection
                Dim oChannelCollection As IRTChannelList = RTContext.DataModel.GetChannelList
                If oChannelCollection IsNot Nothing Then
                    Dim oCMT As New CMethodTracer(RTContext.Tracer.TraceService)
                    Dim oChannel As IRTChannel = oChannelCollection.First
                    Dim aChannelIf As CRTDtmChannelInterface
                    While oChannel IsNot Nothing
                        If oChannel.Active Then
                            aChannelIf = New CRTDtmChannelInterface(RTContext, oChannel, oCMT)
                            aFdtList.AddChannel(aChannelIf, oChannel.ChannelId)
                        End If
                        oChannel = oChannelCollection.NextOf(oChannel)
                    End While
                End If
                oResult = aFdtList
            Else
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
            End If
        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod(oResult)
        End Try
        Return oResult
    End Function

#End Region
#Region " IDtmActiveXInformation implementation "

    ''' <summary>
    ''' Returns the GUID string of the control type the function manager assigns to the call, in
    ''' Guid.ToString's default form of 32 hex digits with hyphens and no braces. Unlike
    ''' GetFunctions, this check also admits dfsNewEnabled. An empty string means no function
    ''' manager, no control, unreadable XML or a rejected state.
    ''' </summary>
    Protected Overridable Function IDtmActiveXInformation_GetActiveXGuid(
         ByVal FunctionCall As String) As String _
        Implements IDtmActiveXInformation.GetActiveXGuid

        Dim sResult As String = String.Empty
        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), FunctionCall)
        Try
            If FdtState = RTDtmFdtState.dfsUp Or
               FdtState = RTDtmFdtState.dfsNewCreated Or
               FdtState = RTDtmFdtState.dfsExistingCreated Or
               FdtState = RTDtmFdtState.dfsDestroyed Or
               FdtState = RTDtmFdtState.dfsZombie Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Try
            End If

            '-- Unpack the functioncall.
            Dim aCall As New CRTFunctionCall
            If Not aCall.ReadXML(FunctionCall, RTContext) Then
                Exit Try
            End If

            Dim aIntfType As Type = Nothing
            If RTContext.FunctionMan IsNot Nothing Then
                aIntfType = RTContext.FunctionMan.GetActiveXControl(aCall)
            End If

            If aIntfType Is Nothing Then
                Exit Try
            End If

            Dim oGuid As Guid = aIntfType.GUID
            sResult = oGuid.ToString

        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod(sResult)
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Same lookup as GetActiveXGuid, but returns the ProgID that RegistrationServices derives for
    ''' the type: its ProgIdAttribute value, or else its full type name.
    ''' </summary>
    Protected Overridable Function IDtmActiveXInformation_GetActiveXProgId(
         ByVal FunctionCall As String) As String _
        Implements IDtmActiveXInformation.GetActiveXProgId

        Dim sResult As String = String.Empty
        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), FunctionCall)
        Try
            If FdtState = RTDtmFdtState.dfsUp Or
               FdtState = RTDtmFdtState.dfsNewCreated Or
               FdtState = RTDtmFdtState.dfsExistingCreated Or
               FdtState = RTDtmFdtState.dfsDestroyed Or
               FdtState = RTDtmFdtState.dfsZombie Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Try
            End If

            '-- Unpack the functioncall.
            Dim aCall As New CRTFunctionCall
            If Not aCall.ReadXML(FunctionCall, RTContext) Then
                Exit Try
            End If

            Dim aIntfType As Type = Nothing
            If RTContext.FunctionMan IsNot Nothing Then
                aIntfType = RTContext.FunctionMan.GetActiveXControl(aCall)
            End If

            If aIntfType Is Nothing Then
                Exit Try
            End If

            sResult = New RegistrationServices().GetProgIdForType(aIntfType)

        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod(sResult)
        End Try
        Return sResult
    End Function

#End Region
#Region " IDtmDocumentation implementation "

    ''' <summary>
    ''' Returns documentation XML for a function call in dfsConfigured and the communication states;
    ''' a veto gives an empty string. Without a function manager, CRTDtmDocumentation describes the
    ''' parameters for the call, looked up with an empty path, under the root name DTMDoc. Otherwise
    ''' the function manager builds the XML.
    ''' </summary>
    Protected Overridable Function IDtmDocumentation_GetDocumentation(
        ByVal FunctionCall As String) As String _
        Implements IDtmDocumentation.GetDocumentation

        Dim sResult As String = String.Empty
        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), FunctionCall)
        Try
            If Not (FdtState = RTDtmFdtState.dfsConfigured Or
                    FdtState = RTDtmFdtState.dfsGoingOffline Or
                    FdtState = RTDtmFdtState.dfsOnline Or
                    FdtState = RTDtmFdtState.dfsGoingOnline Or
                    FdtState = RTDtmFdtState.dfsCommunicationSet) Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Try
            End If

            If ProhibitKeyOperation(RTKeyOperation.GetDocumentation) Then
                Exit Try
            End If

            DtmEvent(RTDtmEventType.GuiValidateData)

            '-- Unpack the functioncall.
            Dim aCall As New CRTFunctionCall
            If Not aCall.ReadXML(FunctionCall, RTContext) Then
                Exit Try
            End If

            If RTContext.FunctionMan Is Nothing Then
                '-- A driverclass must implement a custom function manager and access the
                '   customcontrols through them. A way to locate the required customcontrol
                '   not using a function manager is not known. Only visual studiohelp stuff.
                '   A more user friendly approach is to make an automatic designtime html
                '   help for each customcontrol and insert the code line in execute button
                '   click when a customcontrol is inserted into the designtime frame.
                Dim aParameterList As IRTParameterList = RTContext.DataModel.GetParameterList("", aCall)
                Dim aDesc As New CRTDtmDocumentation
                sResult = aDesc.CreateXML(RTContext, "DTMDoc", aParameterList)
            Else
                sResult = RTContext.FunctionMan.GetDocumentationXML(aCall)
            End If

        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod(sResult)
        End Try
        Return sResult
    End Function

#End Region
#Region " IDtmInformation implementation "

    ''' <summary>
    ''' Returns the DTM information XML built from the context. It uses the same state filter as the
    ''' ActiveX queries, so it answers from dfsNewEnabled on.
    ''' </summary>
    Protected Overridable Function IDtmInformation_GetInformation() As String Implements IDtmInformation.GetInformation
        Tracer.EnterMethod(MethodBase.GetCurrentMethod())
        Dim sResult As String = String.Empty
        Try
            If FdtState = RTDtmFdtState.dfsUp Or
               FdtState = RTDtmFdtState.dfsNewCreated Or
               FdtState = RTDtmFdtState.dfsExistingCreated Or
               FdtState = RTDtmFdtState.dfsDestroyed Or
               FdtState = RTDtmFdtState.dfsZombie Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Try
            End If

            Dim aInfo As New CRTDtmInformation
            sResult = aInfo.CreateXML(RTContext)
        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod(sResult)
        End Try
        Return sResult
    End Function

#End Region
#Region " IDtmOnlineParameter implementation "

    ''' <summary>
    ''' Cancels a running upload or download by invoke id while the DTM is online, going online or
    ''' has communication set; dfsGoingOffline is refused. The queue lock is taken before Try, so
    ''' the Finally releases exactly that lock on every exit path.
    ''' </summary>
    Protected Overridable Function IDtmOnlineParameter_CancelAction(ByVal InvokeId As String) As Boolean _
        Implements IDtmOnlineParameter.CancelAction

        Dim bResult As Boolean = False
        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), InvokeId)
        m_CallQueue.LockQueue()
        Try
            If Not (FdtState = RTDtmFdtState.dfsOnline Or
                    FdtState = RTDtmFdtState.dfsGoingOnline Or
                    FdtState = RTDtmFdtState.dfsCommunicationSet) Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Function
            End If

            bResult = RTContext.DataModel.CancelUpDownload(InvokeId)
        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            m_CallQueue.UnlockQueue()
            Tracer.LeaveMethod(bResult)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Starts a download for the parameters under parameterPath, with True selecting the download
    ''' direction of TriggerUpDownload. Any False result, whether from state, veto, exception or the
    ''' data model, logs the same cannot_start_param_download message in Finally.
    ''' </summary>
    Protected Overridable Function IDtmOnlineParameter_DownloadRequest(
         ByVal InvokeId As String,
         ByVal parameterPath As String) As Boolean _
         Implements IDtmOnlineParameter.DownloadRequest

        Dim bResult As Boolean = False
        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), InvokeId, parameterPath)
        m_CallQueue.LockQueue()
        Try
            If Not (FdtState = RTDtmFdtState.dfsOnline Or
                    FdtState = RTDtmFdtState.dfsGoingOnline Or
                    FdtState = RTDtmFdtState.dfsCommunicationSet) Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Function
            End If

            If ProhibitKeyOperation(RTKeyOperation.DownloadRequest) Then
                Exit Function
            End If

            DtmEvent(RTDtmEventType.GuiValidateData)

            bResult = RTContext.DataModel.TriggerUpDownload(InvokeId, parameterPath, True)
        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            m_CallQueue.UnlockQueue()
            If Not bResult Then
                RTContext.LogErrorMessage(RTContext.GetRuntimeDictionaryMessage(
                                               "cannot_start_param_download"))
            End If
            Tracer.LeaveMethod(bResult)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Mirror of DownloadRequest, with False selecting upload; failures log
    ''' cannot_start_param_upload.
    ''' </summary>
    Protected Overridable Function IDtmOnlineParameter_UploadRequest(
         ByVal InvokeId As String,
         ByVal parameterPath As String) As Boolean _
         Implements IDtmOnlineParameter.UploadRequest

        Dim bResult As Boolean = False
        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), InvokeId, parameterPath)
        m_CallQueue.LockQueue()
        Try
            If Not (FdtState = RTDtmFdtState.dfsOnline Or
                    FdtState = RTDtmFdtState.dfsGoingOnline Or
                    FdtState = RTDtmFdtState.dfsCommunicationSet) Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Function
            End If

            If ProhibitKeyOperation(RTKeyOperation.UploadRequest) Then
                Exit Function
            End If

            DtmEvent(RTDtmEventType.GuiValidateData)

            bResult = RTContext.DataModel.TriggerUpDownload(InvokeId, parameterPath, False)
        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            m_CallQueue.UnlockQueue()
            If Not bResult Then
                RTContext.LogErrorMessage(RTContext.GetRuntimeDictionaryMessage("cannot_start_param_upload"))
            End If
            Tracer.LeaveMethod(bResult)
        End Try
        Return bResult
    End Function

#End Region
#Region " IDtmParameter implementation "

    ''' <summary>
    ''' Returns parameter XML for parameterPath under the queue lock, after GuiValidateData. A veto
    ''' doesn't stop the call: the path is replaced by the marker _invalid_path_, and the XML is
    ''' built from whatever list the data model returns for it.
    ''' </summary>
    Protected Overridable Function IDtmParameter_GetParameters(ByVal parameterPath As String) As String _
            Implements IDtmParameter.GetParameters

        Dim sResult As String = String.Empty
        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), parameterPath)
        m_CallQueue.LockQueue()
        Try
            If Not (FdtState = RTDtmFdtState.dfsConfigured Or
                    FdtState = RTDtmFdtState.dfsGoingOffline Or
                    FdtState = RTDtmFdtState.dfsOnline Or
                    FdtState = RTDtmFdtState.dfsGoingOnline Or
                    FdtState = RTDtmFdtState.dfsCommunicationSet) Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Try
            End If

            If ProhibitKeyOperation(RTKeyOperation.GetParameters) Then
                parameterPath = "_invalid_path_"
            End If

            DtmEvent(RTDtmEventType.GuiValidateData)

            Dim aParameterList As IRTParameterList = RTContext.DataModel.GetParameterList(parameterPath, Nothing)

            sResult = RTContext.DtmParameters.CreateXML(RTContext, aParameterList)

        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            m_CallQueue.UnlockQueue()
            Tracer.LeaveMethod(sResult)
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Writes parameters from FdtXmlDocument into the data set. The order is state check, observer
    ''' refusal, veto, data lock, ParamLockDistribution and reading the XML; then, in the inner
    ''' Finally, ParamUnlockDistribution with the result and unlocking. Every False result logs
    ''' exactly one error: the lock message when locking failed, otherwise the general
    ''' cannot_set_parameters text.
    ''' </summary>
    Protected Overridable Function IDtmParameter_SetParameters(
         ByVal parameterPath As String,
         ByVal FdtXmlDocument As String) As Boolean _
         Implements IDtmParameter.SetParameters

        Dim bResult As Boolean = False
        Dim sErrorMessage As String = ""
        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), parameterPath, FdtXmlDocument)
        m_CallQueue.LockQueue()
        Try
            If Not (FdtState = RTDtmFdtState.dfsConfigured Or
                    FdtState = RTDtmFdtState.dfsGoingOffline Or
                    FdtState = RTDtmFdtState.dfsOnline Or
                    FdtState = RTDtmFdtState.dfsGoingOnline Or
                    FdtState = RTDtmFdtState.dfsCommunicationSet) Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Function
            End If

            '-- Don't write parameters when user level is observer
            If RTContext.UserInformation.UserLevel = CRTUserInformation.RTDtmUserLevel.dulObserver Then
                Exit Function
            End If

            If ProhibitKeyOperation(RTKeyOperation.SetParameters) Then
                parameterPath = "_invalid_path_"
            End If

            ' Exit Function here skips the inner Try, so neither the distribution events nor
            ' UnlockData run for a lock that wasn't taken.
            If Not RTContext.DtmDataState.LockData Then
                sErrorMessage = RTContext.GetRuntimeDictionaryMessage("cannot_lock_data_set")
                Exit Function
            End If

            DtmEvent(RTDtmEventType.ParamLockDistribution)
            Try
                Dim aParameterList As IRTParameterList = _
                        RTContext.DataModel.GetParameterList(parameterPath, Nothing)

                bResult = RTContext.DtmParameters.ReadXML(FdtXmlDocument, RTContext, aParameterList)

            Finally
                ' Handlers receive the result as the event parameter, and the data is unlocked
                ' only after they have run.
                DtmEvent(RTDtmEventType.ParamUnlockDistribution, bResult)
                RTContext.DtmDataState.UnlockData()
            End Try
        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            If Not bResult Then
                If sErrorMessage.Length = 0 Then
                    sErrorMessage = RTContext.GetRuntimeDictionaryMessage("cannot_set_parameters")
                End If
                RTContext.LogErrorMessage(sErrorMessage)
            End If
            m_CallQueue.UnlockQueue()
            Tracer.LeaveMethod(bResult)
        End Try
        Return bResult
    End Function

#End Region
#Region " IFdtCommunicationEvents implementation "

    ''' <summary>
    ''' Communication callbacks are not processed here. Each is queued by method name with its
    ''' arguments on m_CallQueue for the communicator, and dropped with a warning outside the
    ''' communication states. The connect, disconnect and transaction responses below follow the
    ''' same pattern.
    ''' </summary>
    Protected Overridable Sub IFdtCommunicationEvents_OnAbort(ByVal CommunicationReference As String) _
        Implements IFdtCommunicationEvents.OnAbort

        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), CommunicationReference)
        Try
            If Not (FdtState = RTDtmFdtState.dfsGoingOffline Or
                    FdtState = RTDtmFdtState.dfsOnline Or
                    FdtState = RTDtmFdtState.dfsGoingOnline Or
                    FdtState = RTDtmFdtState.dfsCommunicationSet) Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Sub
            End If

            m_CallQueue.QueueCall(RTContext.Communicator, "OnAbort", CommunicationReference)
        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    Protected Overridable Sub IFdtCommunicationEvents_OnConnectResponse(
         ByVal InvokeId As String,
         ByVal Response As String) _
        Implements IFdtCommunicationEvents.OnConnectResponse

        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), InvokeId, Response)
        Try
            If Not (FdtState = RTDtmFdtState.dfsGoingOffline Or
                    FdtState = RTDtmFdtState.dfsOnline Or
                    FdtState = RTDtmFdtState.dfsGoingOnline Or
                    FdtState = RTDtmFdtState.dfsCommunicationSet) Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Sub
            End If

            m_CallQueue.QueueCall(RTContext.Communicator, "OnConnectResponse", InvokeId, Response)
        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    Protected Overridable Sub IFdtCommunicationEvents_OnDisconnectResponse(
        ByVal InvokeId As String,
        ByVal Response As String) _
        Implements IFdtCommunicationEvents.OnDisconnectResponse

        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), InvokeId, Response)
        Try
            If Not (FdtState = RTDtmFdtState.dfsGoingOffline Or
                    FdtState = RTDtmFdtState.dfsOnline Or
                    FdtState = RTDtmFdtState.dfsGoingOnline Or
                    FdtState = RTDtmFdtState.dfsCommunicationSet) Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Sub
            End If

            m_CallQueue.QueueCall(RTContext.Communicator, "OnDisconnectResponse", InvokeId, Response)
        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    Protected Overridable Sub IFdtCommunicationEvents_OnTransactionResponse(
         ByVal InvokeId As String,
         ByVal Response As String) _
        Implements IFdtCommunicationEvents.OnTransactionResponse

        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), InvokeId, Response)
        Try
            If Not (FdtState = RTDtmFdtState.dfsGoingOffline Or
                    FdtState = RTDtmFdtState.dfsOnline Or
                    FdtState = RTDtmFdtState.dfsGoingOnline Or
                    FdtState = RTDtmFdtState.dfsCommunicationSet) Then
                Tracer.ReportMessage(INVALID_FDT_CALL, ITracer.RTSeverity.warning)
                Exit Sub
            End If

            m_CallQueue.QueueCall(RTContext.Communicator, "OnTransactionResponse", InvokeId, Response)
        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

#End Region
#Region " IFdtEvents implementation "

    ''' <summary>
    ''' These IFdtEvents methods forward to the data state unchanged, with no FDT state check;
    ''' exceptions are traced and swallowed, so the container never sees them.
    ''' </summary>
    Protected Overridable Sub IFdtEvents_OnChildParameterChanged(ByVal aSystemTag As String) _
        Implements IFdtEvents.OnChildParameterChanged

        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), aSystemTag)
        Try
            RTContext.DtmDataState.OnChildParameterChanged(aSystemTag)
        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    Protected Overridable Sub IFdtEvents_OnLockDataSet(
         ByVal aSystemTag As String,
         ByVal aUserName As String) _
        Implements IFdtEvents.OnLockDataSet

        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), aSystemTag, aUserName)
        Try
            RTContext.DtmDataState.OnLockDataSet(aSystemTag, aUserName)
        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    Protected Overridable Sub IFdtEvents_OnParameterChanged(
         ByVal aSystemTag As String,
         ByVal aParameter As String) _
        Implements IFdtEvents.OnParameterChanged

        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), aSystemTag, aParameter)
        Try
            RTContext.DtmDataState.OnParameterChanged(aSystemTag, aParameter)
        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    ''' <summary>
    ''' Returns False if the data state throws.
    ''' </summary>
    Protected Overridable Function IFdtEvents_OnUnlockDataSet(
         ByVal aSystemTag As String,
         ByVal aUserName As String) _
         As Boolean Implements IFdtEvents.OnUnlockDataSet

        Dim bResult As Boolean = False
        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), aSystemTag, aUserName)

        Try
            bResult = RTContext.DtmDataState.OnUnlockDataSet(aSystemTag, aUserName)
        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod(bResult)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Progress sink for the shutdown started in PrepareToReleaseCommunication. Only the matching
    ''' invoke id completes the release, and the id is cleared first so a second report is ignored.
    ''' A communication still active at that point is logged as an error but released all the same,
    ''' followed by OnPreparedToReleaseCommunication.
    ''' </summary>
    Protected Overridable Sub OnProcessFinished(ByVal InvokeId As String, ByVal ExtraData As Object) _
        Implements IRTProgress.OnProcessFinished

        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), InvokeId, ExtraData)
        Try
            If CRTContext.GuidStringsMatch(InvokeId, m_ShutDownId) Then
                m_ShutDownId = String.Empty
                If RTContext.Communicator.CommunicationIsActive Then
                    RTContext.LogErrorMessage(RTContext.GetRuntimeDictionaryMessage("error_shut_down_comm"))
                End If
                RTContext.Communicator.FdtCommunication = Nothing
                RTContext.FDTContainer.OnPreparedToReleaseCommunication(RTContext.SystemTag)
            End If
        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    ''' <summary>
    ''' Progress reports are traced and otherwise ignored.
    ''' </summary>
    Protected Overridable Sub OnProcessProgress(
         ByVal aInvokeId As String,
         ByVal aPercent As Short,
         ByVal aExtraData As Object) _
         Implements IRTProgress.OnProcessProgress

        Tracer.EnterMethod(MethodBase.GetCurrentMethod(), aInvokeId, aPercent, aExtraData)
        Try
        Catch oEx As Exception
            Tracer.ReportException(oEx)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Passes the context on to CRTInterfaceWrapper together with Nothing; every other field starts
    ''' from its initializer, the FDT state at dfsUp.
    ''' </summary>
    Public Sub New(ByVal aRTContext As CRTContext)
        MyBase.New(aRTContext, Nothing)
    End Sub

End Class
