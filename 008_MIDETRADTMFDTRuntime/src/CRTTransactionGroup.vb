Imports MIDETRA.DTM.FDT.Runtime.Comm

''' <summary>
''' Groups data exchange requests under one group id in the communicator and runs them together.
''' It receives the communicator's progress and finish events for that group and forwards them
''' to the originator. While a run is active it can hold the dataset lock and keep the GUI
''' disabled.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class CRTTransactionGroup
    Implements IDisposable, IRTProgress
    '******************************************************************************
    '   Constants, Types and Enums
    '******************************************************************************
#Region "Constants, Types and Enums"
    '******************************************************************************
    '   Enums
    '******************************************************************************
    Public Enum RTTransactionGroupStatus
        tgsOK                           'success
        tgsInitErr                      'could not initialize the transaction group
        tgsAddRequestErr                'could not add a request 
        tgsExecRequestErr               'could not execute
        tgsNoGroupErr                   'no group id, when a group id is required
        tgsConnectErr                  'could not achieve a connection
        tgsRepeatedExecErr              'Execute has been called without finishing the previous Execute
        tgsLockErr                      'The dataset could not be locked, process terminated
        tgsGroupAborted                 'Group has been aborted due to a bad connection
        tgsGroupFailed                  'Group has been failed due to a communication error
        tgsGroupNotCompleted            'Group has not completed although OnProcessFinished has been called
        tgsGroupCanceled                'Group has been cancelled without completing all its requests
    End Enum


#End Region
    '******************************************************************************
    '   Member variables
    '******************************************************************************
#Region "Member variables"

    Private m_RTContext As CRTContext
    Private m_bAutoRemoveRequests As Boolean
    Private m_bConnected As Boolean
    Private m_bDataSetLocked As Boolean 'True if the dataset is locked
    Private m_bNewLockDataSet As Boolean
    Private m_bGUIDisabled As Boolean 'True if the GUI is disabled
    Private m_bNewDisableGUI As Boolean
    Private m_bAutoFreeResources As Boolean 'Set to resume the dataset or enable the gui at everyResult if AutoRemoveRequests is True

    Private m_GroupId As String 'The id of the requests in the communicator
    Private m_Originator As IRTProgress 'We are executing a process on behalf of this originator
    Private m_bExecuting As Boolean 'True if an execute has been started
    Private m_LastResultStatus As RTTransactionGroupStatus 'The status of the last OnProcessFinished identified with my GroupId

#End Region

    '******************************************************************************
    '   Me.Dispose implementation
    '******************************************************************************
#Region "Me.Dispose implementation"
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Me.Clear()
            m_RTContext = Nothing
        End If
    End Sub
#End Region

    ''' <summary>
    ''' IRTProgress.OnProcessFinished event
    ''' </summary>
    ''' <param name="aInvokeId">The invokeid associated with the call</param>
    Protected Overridable Sub OnProcessFinished(ByVal aInvokeId As String, ByVal aExtraData As Object) Implements IRTProgress.OnProcessFinished
        ' Events for any other invoke id are ignored.
        If Me.IsMyGroupId(aInvokeId) Then
            ' A cancel status set by CancelRequests is kept, not replaced by evaluating the
            ' requests.
            If Not m_LastResultStatus = RTTransactionGroupStatus.tgsGroupCanceled Then
                Select Case m_RTContext.Communicator.GetGroupTransactionStatus(m_GroupId)
                    Case CRTTransaction.RTTransactionStatusCode.tscAborted
                        m_LastResultStatus = RTTransactionGroupStatus.tgsGroupAborted
                    Case Else
                        m_LastResultStatus = RTTransactionGroupStatus.tgsOK
                        ' The first failed or incomplete request decides the result. A request
                        ' that was aborted on its own is not counted as failed, but because it
                        ' is not completed it gives tgsGroupNotCompleted. An empty request
                        ' list gives tgsOK.
                        For Each RTTransaction As CRTTransaction In m_RTContext.Communicator.GetDataExchangeRequests(m_GroupId)
                            If RTTransaction.IsFailed AndAlso Not RTTransaction.IsAborted Then
                                m_LastResultStatus = RTTransactionGroupStatus.tgsGroupFailed
                                Exit For
                            ElseIf Not RTTransaction.IsCompleted Then
                                m_LastResultStatus = RTTransactionGroupStatus.tgsGroupNotCompleted
                                Exit For
                            End If
                        Next
                End Select
            End If
            ' These flags are cleared before the originator is called so that its
            ' OnProcessFinished may call ExecuteRequests again; otherwise that call would
            ' return tgsRepeatedExecErr. If it does re-execute, ExecuteRequests sets these
            ' flags and m_bExecuting again, and the checks below read those new values.
            m_bExecuting = False
            m_bNewLockDataSet = False
            m_bNewDisableGUI = False
            If Not m_Originator Is Nothing Then
                m_Originator.OnProcessFinished(aInvokeId, aExtraData)
            End If
            ' The lock is kept when the originator started a new run with aLockDataSet True
            ' inside its callback, or when aAutoFreeResources was False. In the second case
            ' the caller must unlock the dataset.
            If m_bDataSetLocked And Not m_bNewLockDataSet And m_bAutoFreeResources Then
                m_RTContext.DtmDataState.UnlockData()
                m_bDataSetLocked = False
            End If
            If m_bGUIDisabled And Not m_bNewDisableGUI And m_bAutoFreeResources Then
                m_RTContext.DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.GuiEnable, Nothing)
                m_bGUIDisabled = False
            End If
            ' Skipped when the originator re-executed, so the new run keeps its originator and
            ' requests. The group id is checked again because the callback may have replaced
            ' or cleared it through AssignGroupId or RemoveRequests.
            If Not m_bExecuting AndAlso Me.IsMyGroupId(aInvokeId) Then
                m_Originator = Nothing
                ' Without auto remove, the group id and its requests stay so the same group
                ' can be executed again.
                If m_bAutoRemoveRequests And m_GroupId.Length > 0 Then
                    m_RTContext.Communicator.ClearDataExchangeRequests(m_GroupId)
                    m_GroupId = String.Empty
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' IRTProgress.OnProcessProgress event, 
    ''' </summary>
    ''' <param name="aInvokeId">Invoke id associated with the call</param>
    ''' <param name="aPercent">Value indicating the progress in percentage</param>
    ''' <param name="aExtraData">Extra client data</param>
    ''' <remarks>The progress message is only meaningful when all request have been 
    ''' completed successfuly</remarks>
    Protected Overridable Sub OnProcessProgress(ByVal aInvokeId As String, ByVal aPercent As Short, ByVal aExtraData As Object) Implements IRTProgress.OnProcessProgress
        ' Progress is forwarded only for this group and only while an originator is set.
        If Me.IsMyGroupId(aInvokeId) Then
            If Not m_Originator Is Nothing Then
                m_Originator.OnProcessProgress(aInvokeId, aPercent, aExtraData)
            End If
        End If
    End Sub

    '******************************************************************************
    '   Constructors and Initializers 
    '******************************************************************************

#Region "Constructors and Initializers"
    ''' <summary>
    ''' New constructor
    ''' </summary>
    ''' <param name="aRTContext">The rt context associated to this transaction group</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal aRTContext As CRTContext)
        m_RTContext = aRTContext
        m_bAutoRemoveRequests = False
        m_bConnected = False
        m_bDataSetLocked = False
        m_bGUIDisabled = False
        m_bAutoFreeResources = True
        m_GroupId = String.Empty
        m_Originator = Nothing
        m_bExecuting = False
        ' Stays tgsGroupNotCompleted until a run has finished.
        m_LastResultStatus = RTTransactionGroupStatus.tgsGroupNotCompleted
    End Sub

#End Region

    '******************************************************************************
    '   Public Methods
    '******************************************************************************
#Region "Public Methods"

    ''' <summary>
    ''' Clear all the group request transactions. This method must be call when the context is released
    ''' </summary>
    Public Sub Clear()
        ' Static locals in an instance method are kept per instance. A nested Clear on the
        ' same instance while one is running does nothing. The Finally keeps the count
        ' balanced when a step throws, but the resets after the failing step are then skipped.
        Static nEntered As Integer

        nEntered = nEntered + 1
        Try
            If nEntered = 1 Then
                If m_GroupId.Length > 0 Then
                    m_RTContext.Communicator.ClearDataExchangeRequests(m_GroupId)
                    m_GroupId = String.Empty
                End If
                ' Unlike RemoveRequests, Clear unlocks and re-enables the GUI whatever
                ' m_bAutoFreeResources says.
                If m_bDataSetLocked Then
                    m_RTContext.DtmDataState.UnlockData()
                    m_bDataSetLocked = False
                End If
                If m_bGUIDisabled Then
                    m_RTContext.DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.GuiEnable, Nothing)
                    m_bGUIDisabled = False
                End If
                If m_bConnected Then
                    m_RTContext.Communicator.ReleaseConnection()
                    m_bConnected = False
                End If


                ' Returns every field to the constructor's values.
                m_bAutoRemoveRequests = False
                m_bConnected = False
                m_bDataSetLocked = False
                m_bGUIDisabled = False
                m_bAutoFreeResources = True
                m_GroupId = String.Empty
                m_Originator = Nothing
                m_bExecuting = False
                m_LastResultStatus = RTTransactionGroupStatus.tgsGroupNotCompleted
            End If
        Finally
            nEntered = nEntered - 1
        End Try
    End Sub


    ''' <summary>
    ''' Open the connection
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OpenConnection() As RTTransactionGroupStatus
        Dim RTTransactionGroupStatus As RTTransactionGroupStatus

        RTTransactionGroupStatus = RTTransactionGroupStatus.tgsOK
        ' Opens only once; later calls return tgsOK while the flag is set. A failed open
        ' leaves the flag False.
        If Not m_bConnected Then
            If m_RTContext.Communicator.OpenConnection Then
                m_bConnected = True
            Else
                RTTransactionGroupStatus = RTTransactionGroupStatus.tgsConnectErr
            End If
        End If

        Return RTTransactionGroupStatus
    End Function

    ''' <summary>
    ''' Closes the connection
    ''' </summary>
    Public Function ReleaseConnection() As RTTransactionGroupStatus
        ' Only a connection opened through this group is released. Always returns tgsOK.
        If m_bConnected Then
            m_RTContext.Communicator.ReleaseConnection()
            m_bConnected = False
        End If
        Return RTTransactionGroupStatus.tgsOK
    End Function

    ''' <summary>
    ''' Add a command as data exchange request to this transaction group
    ''' </summary>
    ''' <param name="aCommand">Command to be added</param>
    ''' <param name="aDownload">True if the request has been initiated by the server</param>
    ''' <returns></returns>
    Public Function AddRequest(ByVal aCommand As IRTCommand, ByVal aDownload As Boolean) As RTTransactionGroupStatus
        ' Requests cannot be added while the group is executing.
        If m_bExecuting Then
            Return RTTransactionGroupStatus.tgsAddRequestErr
        End If
        ' The group id is created with the first request; all later requests share it.
        If m_GroupId.Length = 0 Then
            m_GroupId = CRTContext.CreateInvokeId
        End If
        If m_RTContext.Communicator.AddDataExchangeRequest(aCommand, aDownload, m_GroupId) Then
            Return RTTransactionGroupStatus.tgsOK
        Else
            'Maybe you can only call AddDataExchangeRequest when the application is in 
            'Establish state (i.e. CRTContext.DtmDataState.IsInEstablishState)
            m_RTContext.Communicator.ClearDataExchangeRequests(m_GroupId)
            m_GroupId = String.Empty
            Return RTTransactionGroupStatus.tgsAddRequestErr
        End If
    End Function

    ''' <summary>
    ''' Add a list of commands as data exchange requests to this transaction group
    ''' </summary>
    ''' <param name="aCommandList">The list of commands</param>
    ''' <returns></returns>
    Public Function AddRequests(ByVal aCommandList As IRTCommandList) As RTTransactionGroupStatus
        Dim Command As IRTCommand = Nothing
        Dim bDownload As Boolean = False
        Dim RTTransactionGroupStatus As RTTransactionGroupStatus

        If m_bExecuting Then
            Return RTTransactionGroupStatus.tgsAddRequestErr
        End If

        RTTransactionGroupStatus = RTTransactionGroupStatus.tgsOK

        ' An empty list adds nothing and returns tgsAddRequestErr.
        aCommandList.First(Command, bDownload)
        If Command Is Nothing Then
            Return RTTransactionGroupStatus.tgsAddRequestErr
        End If

        ' Stops at the first failure. Because a failed AddRequest clears the whole group, the
        ' requests already added from this list are gone too.
        Do While Not Command Is Nothing
            RTTransactionGroupStatus = Me.AddRequest(Command, bDownload)
            If RTTransactionGroupStatus <> RTTransactionGroupStatus.tgsOK Then
                Exit Do
            End If

            aCommandList.NextElement(Command, bDownload)
        Loop

        Return RTTransactionGroupStatus
    End Function

    ''' <summary>
    ''' Remove all requests from this transaction group
    ''' </summary>
    ''' <returns></returns>
    Public Function RemoveRequests() As RTTransactionGroupStatus
        ' Requests are cleared without being aborted, and the executing flag is reset.
        If m_GroupId.Length > 0 Then
            m_RTContext.Communicator.ClearDataExchangeRequests(m_GroupId)
            m_GroupId = String.Empty
        End If
        ' With m_bAutoFreeResources False, the lock and the disabled GUI are kept.
        If m_bDataSetLocked And m_bAutoFreeResources Then
            m_RTContext.DtmDataState.UnlockData()
            m_bDataSetLocked = False
        End If

        If m_bGUIDisabled And m_bAutoFreeResources Then
            m_RTContext.DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.GuiEnable, Nothing)
            m_bGUIDisabled = False
        End If

        m_Originator = Nothing
        m_bExecuting = False
        m_LastResultStatus = RTTransactionGroupStatus.tgsGroupNotCompleted

        Return RTTransactionGroupStatus.tgsOK
    End Function

    ''' <summary>
    ''' Associate an existing group id to this transaction group
    ''' </summary>
    ''' <param name="aGroupId">Id of the transaction group id</param>
    ''' <remarks></remarks>
    Public Sub AssignGroupId(ByVal aGroupId As String)
        ' Assigning the same id does nothing. A different id first removes the current
        ' requests, which may unlock the dataset and re-enable the GUI.
        If aGroupId <> m_GroupId Then
            Me.RemoveRequests()
            m_GroupId = aGroupId
        End If
    End Sub

    ''' <summary>
    ''' Execute the transaction requests 
    ''' </summary>
    ''' <param name="aOriginator">Originator of the call, the events will be called in this 
    ''' object</param>
    ''' <param name="aExtraData">Extra client data that will be received in the event handler aOriginator.OnProcessFinished </param>
    ''' <param name="aAutoRemoveRequests">Set to true to automatically remove requests 
    ''' after the execution completes</param>
    ''' <param name="aDisableGUI">Set to true to disable GUI when the execution 
    ''' starts</param>
    ''' <param name="aLockDataSet">If True lock the dataset, set to false only when you are going to call ExecuteRequests several 
    ''' times in the same group. In this situation the development is responsible of calling the dataset UnlockData when the group has finished 
    ''' its execution</param>
    ''' <param name="aAutoFreeResources">Automaticaly Free resources Unlock Dataset and Enable GUI when each Request ends</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExecuteRequests(ByVal aOriginator As IRTProgress, ByVal aExtraData As Object, _
                                    ByVal aAutoRemoveRequests As Boolean, ByVal aDisableGui As Boolean, _
                                    Optional ByVal aLockDataSet As Boolean = True, _
                                    Optional ByVal aAutoFreeResources As Boolean = True) As RTTransactionGroupStatus
        ' A group id comes from AddRequest or AssignGroupId.
        If m_GroupId.Length = 0 Then
            Return RTTransactionGroupStatus.tgsNoGroupErr
        End If
        If m_bExecuting Then
            Return RTTransactionGroupStatus.tgsRepeatedExecErr
        End If
        ' An existing lock, left over from an earlier run of this group, is reused rather than
        ' taken twice. A lock failure returns before the GUI or any run state is changed.
        If Not (m_bDataSetLocked) And aLockDataSet Then
            If m_RTContext.DtmDataState.LockData Then
                m_bDataSetLocked = True
            Else
                Return RTTransactionGroupStatus.tgsLockErr
            End If
        End If
        ' OnProcessFinished reads this after its originator callback; True at that point keeps
        ' the lock for the new run.
        m_bNewLockDataSet = aLockDataSet
        If Not (m_bGUIDisabled) And aDisableGui Then
            m_RTContext.DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.GuiDisable, Nothing)
            m_bGUIDisabled = True
        End If
        m_bNewDisableGUI = aDisableGui

        ' The run state is set before the communicator call so that OnProcessFinished,
        ' whenever it is raised, finds this run's originator and options.
        m_Originator = aOriginator
        m_bExecuting = True
        m_LastResultStatus = RTTransactionGroupStatus.tgsGroupNotCompleted
        m_bAutoRemoveRequests = aAutoRemoveRequests
        m_bAutoFreeResources = aAutoFreeResources
        ' Me is passed as the progress sink, so events reach this class first and are
        ' forwarded from here.
        If m_RTContext.Communicator.ExecuteDataExchangeRequests(m_GroupId, Me, aExtraData) Then
            Return RTTransactionGroupStatus.tgsOK
        Else
            'No events will be raised by the communicator, since the transactions 
            'were not added to the transaction list.
            'We reinitialize the state to indicate that the execution is not in progress
            m_Originator = Nothing
            m_bExecuting = False
            m_LastResultStatus = RTTransactionGroupStatus.tgsGroupNotCompleted
            m_bAutoRemoveRequests = False
            m_bAutoFreeResources = True
            ' On a failed start the lock and GUI are released regardless of
            ' aAutoFreeResources, including a lock held from an earlier run.
            If m_bDataSetLocked Then
                m_RTContext.DtmDataState.UnlockData()
                m_bDataSetLocked = False
            End If
            m_bNewLockDataSet = False
            If m_bGUIDisabled Then
                m_RTContext.DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.GuiEnable, Nothing)
                m_bGUIDisabled = False
            End If
            m_bNewDisableGUI = False
            Return RTTransactionGroupStatus.tgsExecRequestErr
        End If
    End Function

    ''' <summary>
    ''' Cancel all pending requests 
    ''' </summary>
    ''' <returns>Return RTTransactionGroupStatus</returns>
    ''' <remarks></remarks>
    Public Function CancelRequests() As RTTransactionGroupStatus
        ' Only a running group can be cancelled; otherwise tgsNoGroupErr is returned.
        If m_GroupId.Length > 0 AndAlso Me.IsExecuting Then
            ' Set before the abort call so it is already in place whenever OnProcessFinished
            ' runs, which keeps it as the result. It stays until ExecuteRequests,
            ' RemoveRequests or Clear resets it.
            m_LastResultStatus = RTTransactionGroupStatus.tgsGroupCanceled
            m_RTContext.Communicator.AbortDataExchangeRequests(m_GroupId)
        Else
            Return RTTransactionGroupStatus.tgsNoGroupErr
        End If
        Return RTTransactionGroupStatus.tgsOK
    End Function

    ''' <summary>
    ''' Returns true if this transaction group has a GroupId
    ''' </summary>
    ''' <param name="aGroupId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsMyGroupId(ByVal aGroupId As String) As Boolean
        Return CRTContext.GuidStringsMatch(aGroupId, m_GroupId)
    End Function


#End Region

    '******************************************************************************
    '   Public Properties
    '******************************************************************************

#Region "Public Properties"

    ReadOnly Property RTContext() As CRTContext
        Get
            Return m_RTContext
        End Get
    End Property

    ReadOnly Property GroupId() As String
        Get
            Return m_GroupId
        End Get
    End Property

    ReadOnly Property ConnectionIsOpened() As Boolean
        Get
            Return m_bConnected
        End Get
    End Property

    ''' <summary>
    ''' Return true if the group is valid
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property GroupIsValid() As Boolean
        Get
            ' False when there is no group id or when the communicator reports tscInternalErr
            ' for the group.
            If m_GroupId.Length > 0 AndAlso Not m_RTContext.Communicator.GetGroupTransactionStatus(m_GroupId) = CRTTransaction.RTTransactionStatusCode.tscInternalErr Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ReadOnly Property IsExecuting() As Boolean
        Get
            Return m_bExecuting
        End Get
    End Property

    ReadOnly Property LastResultStatus() As RTTransactionGroupStatus
        Get
            LastResultStatus = m_LastResultStatus
        End Get
    End Property

    ReadOnly Property Originator() As IRTProgress
        Get
            Originator = m_Originator
        End Get
    End Property

#End Region

End Class
