''' <summary>
''' Tracks a DTM instance's data-set state, its FDT data-set lock and its persistent/transient
''' state, and fans the IRTPersist calls out to registered child objects. LockData and UnlockData
''' keep a nesting count and call the FDT container only on the first lock and the last unlock.
''' Setting DataPersistState to Transient takes one of those locks, and setting it back to
''' Persistent releases it. A change of DataSetState can force Transient. Lock events from other
''' parties and parameter changes from other DTMs come in through the On* handlers, which update the
''' shared foreign-lock flag and the depth counter.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTDtmDataState
    Implements IRTPersist

    ''' <summary>
    ''' Data state persistency element name
    ''' </summary>
    Const DATASTATE_PROPERTY_NAME = "DTMRuntime.DataSetState"

#Region "Constants"

    ''' <summary>
    ''' Dataset state constants. These match the ones of the 
    ''' FdtDataSetStateConstants within MIDETRA/Ralronex.fdt100.dtmObj.dll.
    ''' </summary>
    Public Enum RTDtmDataSetState
        ''' <summary>
        ''' The numeric values are passed straight to DataModel.DataSetState and written to the
        ''' property bag, so renumbering would break stored data.
        ''' </summary>
        dssDefault = 0 '                   fdtDataSetStateDefault
        dssValidModified = 1 '             fdtDataSetStateValidModified
        dssInvalidModified = 2 '           fdtDataSetStateInvalidModified
        dssAllDataLoaded = 3 '             fdtDataSetStateAllDataLoaded
        dssZombie = 4 '                      fdtDataSetStateZombie
    End Enum

#End Region

#Region "Core data model data states: locking state and data persistence"


    ''' <summary>
    ''' Counts the number of parameter changed-event handler being called.
    ''' </summary>
    Dim m_nOnParameterChangedDepth As Integer = 0

    ''' <summary>
    ''' The lock is refused, and the count left unchanged, in the zombie state or for a user
    ''' level of Observer or lower.
    ''' </summary>
    Public Function LockData() As Boolean
        If m_FdtDataSetState = RTDtmDataSetState.dssZombie Or _
                        m_RTContext.UserInformation.UserLevel <= CRTUserInformation.RTDtmUserLevel.dulObserver Then
            LockData = False
            Exit Function
        End If
        ' Only the first lock asks the container; nested calls just increment. For example, the
        ' first call succeeds and returns True with count 1, and a second call returns True with
        ' count 2.
        If m_nLocked = 0 Then
            With m_RTContext
                If .FDTContainer.LockDataSet(.SystemTag) Then
                    m_nLocked += 1
                ElseIf Not m_bForeignLocked Then
                    m_bForeignLocked = True
                    m_RTContext.DtmInterface.DtmEvent( _
                                CRTDtmInterface.RTDtmEventType.FdtLock, Nothing)
                End If
            End With
        Else
            m_nLocked += 1
        End If
        LockData = m_nLocked > 0
    End Function

    ''' <summary>
    ''' Mirrors LockData: in the zombie state it returns False and the count stays as it is.
    ''' </summary>
    Public Function UnlockData() As Boolean
        If m_FdtDataSetState = RTDtmDataSetState.dssZombie Then
            UnlockData = False
            Exit Function
        End If
        If m_nLocked > 0 Then
            ' Only the release that takes the count from 1 to 0 reaches the container; a failed
            ' unlock is logged but the count still drops.
            If m_nLocked = 1 Then
                With m_RTContext
                    If Not .FDTContainer.UnlockDataSet(.SystemTag) Then
                        .LogErrorMessage( _
                                        .GetRuntimeDictionaryMessage("unlock_data_set_failed"))
                    End If
                End With
            End If
            m_nLocked -= 1
        End If
        ' True once nothing is held. For example, count 2 becomes 1 and returns False, then 1
        ' becomes 0 and returns True; a call at count 0 also returns True.
        UnlockData = m_nLocked = 0
    End Function

    Private m_bForeignLocked As Boolean = False

    Public ReadOnly Property IsForeignLocked() As Boolean
        Get
            Return m_bForeignLocked
        End Get
    End Property

    ''' <summary>
    ''' InitNew and ReadFromPropBag clear this temporarily so that restoring a state does not mark
    ''' the data transient.
    ''' </summary>
    Private m_bTransientAfterDataSetStateChanged As Boolean = True

    Public ReadOnly Property HaveLocked() As Boolean
        Get
            Return m_nLocked > 0
        End Get
    End Property

    Public ReadOnly Property IsChangingFromOtherDTM() As Boolean
        Get
            Return m_nOnParameterChangedDepth > 0
        End Get
    End Property

    Public ReadOnly Property IsChangingFromCommunication() As Boolean
        Get
            Return m_RTContext.Communicator.InTransactionResponse
        End Get
    End Property

    Public ReadOnly Property IsChangingFromSetParameters() As Boolean
        Get
            Return m_RTContext.DtmParameters.InReadXML
        End Get
    End Property

    Private m_DataPersistState As IRTPersist.RTDataPersistState = IRTPersist.RTDataPersistState.dpsPersistent

    Public Property DataPersistState() As IRTPersist.RTDataPersistState
        Get
            Return m_DataPersistState
        End Get
        Set(ByVal value As IRTPersist.RTDataPersistState)
            ' Setting the same value again still runs when a lock was deferred, so repeating
            ' Transient retries the lock.
            If value <> m_DataPersistState Or m_bDataPersistLockRequired Then
                m_DataPersistState = value
                If m_DataPersistState = IRTPersist.RTDataPersistState.dpsTransient Then
                    ' The lock is only attempted in these FDT states; in any other state the
                    ' request is remembered in m_bDataPersistLockRequired.
                    If m_RTContext.DtmInterface.FdtState() = CRTDtmInterface.RTDtmFdtState.dfsConfigured Or _
                       m_RTContext.DtmInterface.FdtState() = CRTDtmInterface.RTDtmFdtState.dfsGoingOnline Or _
                       m_RTContext.DtmInterface.FdtState() = CRTDtmInterface.RTDtmFdtState.dfsOnline Or _
                       m_RTContext.DtmInterface.FdtState() = CRTDtmInterface.RTDtmFdtState.dfsGoingOffline Or _
                       m_RTContext.DtmInterface.FdtState() = CRTDtmInterface.RTDtmFdtState.dfsCommunicationSet Then
                        If Not LockData() Then
                            m_RTContext.LogErrorMessage(m_RTContext.GetRuntimeDictionaryMessage("cannot_lock_data_set"))
                        Else
                            m_bDataPersistLockHeld = True
                        End If
                        ' A refused lock is logged and not retried later, because the pending flag
                        ' is cleared either way.
                        m_bDataPersistLockRequired = False
                    Else
                        m_bDataPersistLockRequired = True
                    End If
                ElseIf m_DataPersistState = IRTPersist.RTDataPersistState.dpsPersistent Then
                    ' A deferred or refused lock was never taken, so there is nothing to release.
                    If m_bDataPersistLockHeld Then
                        UnlockData()
                    End If
                    m_bDataPersistLockHeld = False
                    m_bDataPersistLockRequired = False
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' True while a Transient request waits for an FDT state in which the lock may be taken.
    ''' </summary>
    Private m_bDataPersistLockRequired As Boolean = False
    ''' <summary>
    ''' Set only for the lock taken by DataPersistState itself, so returning to Persistent never
    ''' releases a lock counted by other LockData callers.
    ''' </summary>
    Private m_bDataPersistLockHeld As Boolean = False
    Dim m_FdtDataSetState As RTDtmDataSetState = RTDtmDataSetState.dssDefault
    Private m_nLocked As Integer = 0

    ''' <summary>
    ''' Data state changed requires an transient data persistence state,
    ''' even if the current dtm is in an interface state, without tracking
    ''' of changes for the parameter set (currentStandby).
    ''' </summary>
    Property DataSetState() As RTDtmDataSetState
        Get
            ' Zombie is kept locally: once set, the getter stops refreshing from the data model
            ' until the setter assigns another value.
            If m_FdtDataSetState <> RTDtmDataSetState.dssZombie Then
                m_FdtDataSetState = m_RTContext.DataModel.DataSetState
            End If
            Return m_FdtDataSetState
        End Get
        Set(ByVal aNewValue As RTDtmDataSetState)
            Dim aOldValue As RTDtmDataSetState = m_FdtDataSetState
            m_FdtDataSetState = aNewValue
            m_RTContext.DataModel.DataSetState = aNewValue
            If aNewValue = RTDtmDataSetState.dssZombie Then
                ' Entering zombie drops every nested lock at once by unlocking the container
                ' directly and zeroing the count. LockData and UnlockData refuse in this state, so
                ' they cannot be used here.
                If m_nLocked > 0 Then
                    Dim RTContext As CRTContext = m_RTContext
                    With RTContext
                        If .FDTContainer IsNot Nothing Then
                            If Not .FDTContainer.UnlockDataSet(.SystemTag) Then
                                .LogErrorMessage( _
                                        .GetRuntimeDictionaryMessage("unlock_data_set_failed"))
                            End If
                        End If
                    End With
                    m_nLocked = 0
                    m_bDataPersistLockHeld = False
                End If
                m_bForeignLocked = False
            ElseIf aNewValue <> aOldValue Then
                If m_bTransientAfterDataSetStateChanged Then
                    DataPersistState = IRTPersist.RTDataPersistState.dpsTransient
                End If
            End If
        End Set
    End Property


    Property TransientAfterDataSetStateChanged() As Boolean
        Get
            Return m_bTransientAfterDataSetStateChanged
        End Get
        Set(ByVal value As Boolean)
            m_bTransientAfterDataSetStateChanged = value
        End Set
    End Property

    ''' <summary>
    ''' FDT event handling for data locking.
    ''' </summary>
    Public Sub OnLockDataSet(ByVal aSystemTag As String, ByVal aUserName As String)
        ' The handler's arguments are not used; the flag makes repeated notifications raise
        ' FdtLock only once.
        If Not m_bForeignLocked Then
            m_bForeignLocked = True
            m_RTContext.DtmInterface.DtmEvent( _
                        CRTDtmInterface.RTDtmEventType.FdtLock, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Always returns True; FdtUnlock is raised only if a foreign lock was recorded.
    ''' </summary>
    Public Function OnUnlockDataSet(ByVal aSystemTag As String, ByVal aUserName As String) As Boolean
        If m_bForeignLocked Then
            m_bForeignLocked = False
            m_RTContext.DtmInterface.DtmEvent( _
                        CRTDtmInterface.RTDtmEventType.FdtUnlock, Nothing)
        End If
        Return True
    End Function

    ''' <summary>
    ''' FDT event handling for other DTM's parameter change. Used to
    ''' refresh own values.
    ''' </summary>
    Public Sub OnParameterChanged(ByVal aSystemTag As String, ByVal aParameter As String)
        ' IsChangingFromOtherDTM reads this depth. Only the outermost call reads the parameter, so
        ' nested notifications raised during that read are ignored.
        m_nOnParameterChangedDepth += 1
        Try
            If m_nOnParameterChangedDepth = 1 Then
                Dim param As New CRTDtmParamPersist()
                If param.ReadPrivatePersistenceXML(m_RTContext, aParameter, Me) Then
                    ' The data now matches the persisted parameter, so the state returns to
                    ' Persistent, which releases this instance's lock unless it was deferred or refused.
                    ' Exceptions are swallowed.
                    Me.DataPersistState = IRTPersist.RTDataPersistState.dpsPersistent
                    m_RTContext.DtmInterface.DtmEvent _
                        (CRTDtmInterface.RTDtmEventType.GuiUpdateAll, Nothing)
                End If
            End If
        Catch ex As Exception
        Finally
            ' Runs even on an exception, so the depth cannot stay raised.
            m_nOnParameterChangedDepth -= 1
        End Try
    End Sub

    Public Sub OnChildParameterChanged(ByVal aSystemTag As String)
        ' This change could be done by the user, parameters are updated
        ' therefore by the user
    End Sub

#End Region

#Region "IRTPersist interface implementation"

    ''' <summary>
    ''' Collection which holds all persistent objects owned by the RTContext.
    ''' </summary>
    Private m_PersistColl As New Collection

    Private m_RTContext As CRTContext

    ''' <summary>
    ''' Registered objects are initialised first, in collection order, and then this state is reset
    ''' to Default.
    ''' </summary>
    Public Sub InitNew(ByVal aDtmInit As CRTDtmInit) Implements IRTPersist.InitNew
        Dim RTPersist As IRTPersist
        For Each RTPersist In m_PersistColl
            RTPersist.InitNew(aDtmInit)
        Next
        ' The flag is saved and restored so that the reset does not switch the data to Transient
        ' or take a lock.
        Dim PrevTransientAfterDataSetStateChanged As Boolean = m_bTransientAfterDataSetStateChanged
        m_bTransientAfterDataSetStateChanged = False
        Me.DataSetState = RTDtmDataSetState.dssDefault
        m_bTransientAfterDataSetStateChanged = PrevTransientAfterDataSetStateChanged
    End Sub

    Public Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag) _
                        Implements IRTPersist.ReadFromPropBag
        Dim RTPersist As IRTPersist
        For Each RTPersist In m_PersistColl
            RTPersist.ReadFromPropBag(aPropBag)
        Next
        Dim PrevTransientAfterDataSetStateChanged As Boolean = m_bTransientAfterDataSetStateChanged
        m_bTransientAfterDataSetStateChanged = False
        ' A bag without the element yields dssDefault; as in InitNew, the transient switch is
        ' suppressed while the state is restored.
        Me.DataSetState = aPropBag.ReadProperty(DATASTATE_PROPERTY_NAME, RTDtmDataSetState.dssDefault)
        m_bTransientAfterDataSetStateChanged = PrevTransientAfterDataSetStateChanged
    End Sub

    Public Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag) _
                        Implements IRTPersist.WriteToPropBag
        Dim RTPersist As IRTPersist
        For Each RTPersist In m_PersistColl
            RTPersist.WriteToPropBag(aPropBag)
        Next
        ' The getter refreshes from the data model first, so the current model state is what is
        ' saved.
        aPropBag.WriteProperty(DATASTATE_PROPERTY_NAME, Me.DataSetState, RTDtmDataSetState.dssDefault)
    End Sub

#End Region

#Region "Persistent object registration"

    Public Sub New(ByVal RTContext As CRTContext)
        m_RTContext = RTContext
    End Sub

    ''' <summary>
    ''' The collection order set by aBefore or aAfter is the order used by InitNew, ReadFromPropBag
    ''' and WriteToPropBag. A key that is already present makes Collection.Add throw.
    ''' </summary>
    Public Sub RegisterPersistObject(ByVal aPersistObj As IRTPersist, _
                                     ByVal aKey As String, Optional ByVal aBefore As Object = Nothing, _
                                     Optional ByVal aAfter As Object = Nothing)

        m_PersistColl.Add(aPersistObj, aKey, aBefore, aAfter)
    End Sub

    Public Sub UnregisterPersistObject(ByVal aPersistObj As IRTPersist)
        Dim i As Integer
        ' Searches by reference from the end and removes only the last matching entry; an object
        ' that is not registered is ignored.
        For i = m_PersistColl.Count To 1 Step -1
            Dim DataPersistObj As IRTPersist = CType(m_PersistColl.Item(i), IRTPersist)
            If DataPersistObj Is aPersistObj Then
                m_PersistColl.Remove(i)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' aSelector is either the registration key or a 1-based index; an unknown key or an index out
    ''' of range makes Collection.Item throw.
    ''' </summary>
    Public Function GetPersistObject(ByVal aSelector As Object) As IRTPersist
        Return CType(m_PersistColl.Item(aSelector), IRTPersist)
    End Function

#End Region

End Class
