Imports System.Threading
Imports System.Windows.Forms


''' <summary>
''' Two independent queues: m_QueuedCalls is gated by the lock count and drained on the caller's
''' thread, and m_AsyncQueue is drained by a worker thread.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTCallQueue
  'This class implements a thread-safe queue of callbacks that will allow us to postpone the
  '  execution of callbacks until after we've exited the FDT component's thread.  This helps
  '  prevent one FDT component callback from interfering with another, especially in
  '  situations where an FDT component calls into us while we are synchronously making a call
  '  to that same FDT component.
  'When an FDT component makes a call to the runtime, this class is used to queue up subsequent
  '  callbacks. Each individual callback is represented by a CRTCallQueue.CRTQueuedCall
  '  instance.  Once we exit back into the FDT component, we will make all callbacks stored in
  '  the queue.  After each callback that we call, we need to check whether another call into
  '  the FDT component has been made in the meantime.  If so, we exit the callback loop and
  '  return control to the FDT component that made the latest call.  Then, instead of
  '  continuing with the callbacks, we exit our original thread and let the new FDT component
  '  call become our new current processing thread. We will end up with one thread on the call
  '  stack for each nested call from FDT components.  The queue can again be processed
  '  properly when all of the threads are eventually unwound.
  'In the case where a call arrives from an FDT component that we don't own (i.e. a call to
  '  FdtDevice that did not create the datatypes, or such) we will marshal the calls before
  '  making the call to the FDT device.  This is to prevent the complexity of trying to
  '  re-enter the code in the FDT component.

  Private m_nLocks As Integer = 0
  ''' <summary>
  ''' Also the monitor guarding m_nLocks; every change to either happens inside SyncLock on this
  ''' object.
  ''' </summary>
  Private m_QueuedCalls As New Queue
  Private m_SyncCtl As Control

  'Asynchronous callback queuing
  '  In some cases, loadable components will make calls into the runtime during property
  '  initialization.  In these cases, we will queue the calls.  The component is hosted on
  '  one thread, which is blocked while we make these calls because of our own locking
  '  mechanism.  When we are done with initialization, we will make the appropriate calls into
  '  the component.  These calls should not be blocked.  This is especially important in the
  '  case of a main dialog (Go called from Main), because we will not regain control until
  '  the dialog is closed (when we return form Go).  We therefore add a dedicated
  '  asynchronous queue that will always run on a separate thread in invoke calls into
  '  components.
  Private m_AsyncQueue As Queue
  ''' <summary>
  ''' Non-Nothing means a worker is running. AsyncInvoke starts one only while this is Nothing, and
  ''' AsyncClear only sends the exit marker while it is set.
  ''' </summary>
  Private m_AsyncQueueThread As Thread

  ''' <summary>
  ''' The sync control is created on the constructing thread, so marshalled calls are sent to that
  ''' thread.
  ''' </summary>
  Public Sub New(ByVal aMarshalThreads As Boolean)
    If aMarshalThreads Then
      CreateSyncControl()
    Else
      m_SyncCtl = Nothing
    End If
    m_AsyncQueue = New Queue
    m_AsyncQueueThread = Nothing
  End Sub

#Region "Async Queue Management"
  ''' <summary>
  ''' Worker loop. It ends only on the Nothing marker or an exception, and both paths reset
  ''' m_AsyncQueueThread so the next AsyncInvoke starts a new worker.
  ''' </summary>
  Private Sub RunAsyncQueue()
    Try
      Dim evtFlushCall As [Delegate]
      Dim [call] As CRTQueuedCall

      'Instead of inefficiently creating a call each iteration, create it once
      evtFlushCall = New MethodInvoker(AddressOf AsyncFlush)

      While True
        If m_SyncCtl Is Nothing Then
          'If we don't have a sync control, always invoke directly on our same thread (do this without leaving SyncLock)
          'Entering the monitor blocks all other threads from entering.  This allows us to wait for all items
          '  to be put in the queue so that they are invoked in the same order they were queued in
          SyncLock m_AsyncQueue
            'Wait until there is no work to do
            Do While m_AsyncQueue.Count = 0
              ' Wait releases the lock so AsyncInvoke can enqueue and Pulse. The loop re-checks
              ' Count because the wait may simply time out.
              Monitor.Wait(m_AsyncQueue, 500) 'Use a timeout of 500ms
            Loop

            'The following will de-queue a call
            [call] = m_AsyncQueue.Dequeue()
            'A Nothing call on the queue has special meaning.  It is used for a thread failsafe
            '  in case we cleared the queue in the middle of an active call.
            If [call] Is Nothing Then
              'If m_AsyncQueueThread reached the end of the function, we will exit.
              m_AsyncQueueThread = Nothing
              Exit While
            End If

          End SyncLock

          'After we have released the monitor, make the call
          [call].Invoke()
        Else
          'Use the sync control in a thread-safe manner
          SyncLock m_AsyncQueue
            'Wait until there is something to do
            Do While m_AsyncQueue.Count = 0
              Monitor.Wait(m_AsyncQueue, 500) 'Use a timeout of 500ms
            Loop

            'Now, this time we don't de-queue, since we are going to marshal.  This way, if we
            '  need to break out because of a problem, we can just set the value of m_AsyncQueueThread
            '  (which is done in the ELSE clause) and remove the only copy of it so it can start
            '  up a new thread the next time it's called.

            'The following will free other threads to add our invoke AFTER the call below to make
            '  sure our ordering is correct, and it will ensure we are thread-safe

            'If InvokeRequired is true, calling the method through the sync control will leave this
            '  thread SyncLock and enter the main UI thread.  This will allow other threads in
            '  to add the InvokeCall.
            'If InvokeRequired is false, simply invoking the method through the sync control directly
            '  will put the call at the end of the work queue, behind all of the work items that have
            '  just been added.  This inherently provides locking semantics.
            'Then, we will release the messages below after having put all of our Complete messages
            '  after the work item by exiting our SyncLock on m_AsyncMessages.
            'The sequence of messages will be maintained in order because the entrance to the SyncLock
            '  releases other threads waiting for that to invoke, but this thread, being the main
            '  UI thread, will go on to mark all of our complete messages as dispatch waiting
            '  (remember InvokeCall itself is a dispatch waiting message to the UI thread)
            If m_AsyncQueue.Peek Is Nothing Then
              'New in ver 4.0-- during the period that this was invoked from a separate thread
              '  (via InvokeCall), a Clear call may have occured.  This is a failsafe in case
              '  the Clear call was made on an invoking CRTQueuedCall.
              'Before AsyncInvoke was introduced, all AsyncInvoke calls were coming from the main UI
              '  thread, so everything ran linearly.  Clear could not happen while Invoke was still
              '  running the main UI "thread".
              'Now, we must make sure the call was actually removed and that we exit the lock.
              m_AsyncQueue.Dequeue()

              'If m_AsyncQueueThread reached the end of the function, we will exit.
              m_AsyncQueueThread = Nothing
              Exit While
            End If
          End SyncLock

          ' Blocks this worker until AsyncFlush returns on the control's thread. One Invoke may
          ' run many queued calls; the Nothing marker is left for the Peek check above.
          m_SyncCtl.Invoke(evtFlushCall)
        End If
      End While

    Finally
      'If we get here because we had an exception, reset m_AsyncQueueThread to no longer
      '  indicate the processing thread is running
      SyncLock m_AsyncQueue
        If m_AsyncQueueThread Is Thread.CurrentThread Then
          m_AsyncQueueThread = Nothing
        End If
      End SyncLock
    End Try
  End Sub
#End Region

#Region "Control Synchronized Queueing Management"
  ''' <summary>
  ''' Empties both queues. A call already running is not interrupted.
  ''' </summary>
  Public Sub Clear()
    SyncLock m_QueuedCalls
      m_QueuedCalls.Clear()
    End SyncLock
    AsyncClear()
  End Sub
  ''' <summary>
  ''' Nesting count. While it is above 0, QueueCall only enqueues.
  ''' </summary>
  Public Sub LockQueue()
    SyncLock m_QueuedCalls
      m_nLocks += 1
    End SyncLock
  End Sub
  ''' <summary>
  ''' Drains only while the count is exactly 1, the outermost lock. A call that locks again stops
  ''' the loop, and the remaining calls wait for that nested unlock. An unlock with count 0 does
  ''' nothing.
  ''' </summary>
  Public Sub UnlockQueue()
    Dim [call] As CRTQueuedCall

    SyncLock m_QueuedCalls
      If m_nLocks > 0 Then
        Try
          While m_nLocks = 1 AndAlso m_QueuedCalls.Count > 0
            [call] = m_QueuedCalls.Dequeue()
            'Exit the SyncLock on m_QueuedCalls before invoking the call
            Monitor.Exit(m_QueuedCalls)
            Try
              [call].Invoke(m_SyncCtl)
            Finally
              ' Must be re-entered even when the call throws, because End SyncLock exits the
              ' monitor again.
              Monitor.Enter(m_QueuedCalls)
            End Try
          End While
        Finally
          ' Decrements even if a call throws. The exception propagates and the calls not yet run
          ' stay queued.
          m_nLocks -= 1
        End Try
      End If
    End SyncLock
  End Sub

  ''' <summary>
  ''' With the count at 0 the call runs on the caller's thread before this returns; otherwise it
  ''' waits for the outermost UnlockQueue.
  ''' </summary>
  Public Sub QueueCall(ByVal aCall As CRTQueuedCall)
    Dim bInvokeInline As Boolean

    bInvokeInline = False
    SyncLock m_QueuedCalls
      'Queue the call
      m_QueuedCalls.Enqueue(aCall)

      'Queuing the call switches the queue from blocking (locks > 0) to invoking (locks = 0).
      ' If the queue is in invoking mode, we need to invoke the call right away and dequeue it.
      If m_nLocks = 0 Then
        'Use the thread of the runtime to call out into the component by using the Lock then
        '  Unlock function simulation.  Inside the "lock", change "locks" to 1 to indicate it's
        '  in queuing mode before having to enter the component's code
        m_nLocks += 1
        ' Raising the count inside the same lock keeps another thread from also starting to drain.
        bInvokeInline = True
      End If
    End SyncLock

    If bInvokeInline Then
      UnlockQueue()
    End If
  End Sub

  Public Sub QueueResultCall(ByVal aCalledObject As Object, ByVal aMethodName As String, _
                          ByVal aExtraData As Object, ByVal aResultDelegate As CRTQueuedCall.DCallResult, _
                          ByVal ParamArray aParameters() As Object)
    'Queue a call on a particular object.  The call queued will use reflection and late binding
    '  to actually make the call.  All calls must be on public methods on the object

    'Add a result to invoke after the initial call is completed
    Dim [Call] As New CRTQueuedCall
    [Call].CalledObject = aCalledObject
    ' Type.GetMethod by name finds public methods only and throws AmbiguousMatchException for
    ' overloads. If none is found the call fails later with InvalidOperationException when
    ' invoked.
    [Call].CalledMethod = aCalledObject.GetType.GetMethod(aMethodName)
    [Call].Parameters = aParameters
    [Call].ExtraData = aExtraData
    [Call].ResultDelegate = aResultDelegate
    QueueCall([Call])
  End Sub
  Public Sub QueueCall(ByVal aCalledObject As Object, ByVal aMethodName As String, _
                   ByVal ParamArray aParameters() As Object)
    QueueCall(aCalledObject, aCalledObject.GetType.GetMethod(aMethodName), aParameters)
  End Sub
  Public Sub QueueCall(ByVal aCalledObject As Object, ByVal aMethod As System.Reflection.MethodBase, _
                   ByVal ParamArray aParameters() As Object)
    'Queue a call on a particular object.  The call queued will use reflection and late binding
    '  to actually make the call.  All calls must be on public methods on the object
    Dim [Call] As New CRTQueuedCall
    [Call].CalledObject = aCalledObject
    [Call].CalledMethod = aMethod
    [Call].Parameters = aParameters
    QueueCall([Call])
  End Sub

  Public Function InvokeCall(ByVal aCalledObject As Object, ByVal aMethodName As String, _
                      ByVal ParamArray aParameters() As Object) As Object
    'Queue and immediately call a call call on a particular object.  The call made will
    ' use reflection and late binding to actually make the call.  The call will always
    ' be synchronized through the thread-safe sync control
    Return InvokeCall(aCalledObject, aCalledObject.GetType.GetMethod(aMethodName), aParameters)
  End Function
  ''' <summary>
  ''' Bypasses both queues and the lock count and returns the method's result, marshalling only when
  ''' called off the sync control's thread.
  ''' </summary>
  Public Function InvokeCall(ByVal aCalledObject As Object, ByVal aMethod As System.Reflection.MethodBase, _
                      ByVal ParamArray aParameters() As Object) As Object
    'Queue and immediately call a call call on a particular object.  The call made will
    ' use reflection and late binding to actually make the call.  The call will always
    ' be synchronized through the thread-safe sync control
    Dim [Call] As New CRTQueuedCall
    [Call].CalledObject = aCalledObject
    [Call].CalledMethod = aMethod
    [Call].Parameters = aParameters
    Return [Call].Invoke(m_SyncCtl)
  End Function

  Public Function MarshalRequired() As Boolean
    ' This function basically checks to see if we are initialized with a marshaling object
    '  and if the current thread requires marshaling to call this object.  If it does not
    '  need marshaling, we should avoid creating a delegate and simply make the call.
    '  Additionally, this function encapsulates our internal where we only check if our sync
    '  object was set with the control that is passed in on initialization.
    If m_SyncCtl Is Nothing OrElse Not (m_SyncCtl.InvokeRequired()) Then
      'Here, we could either have no threading, or we could be on the same control 
      Return False
    End If

    Return True
  End Function
#End Region
#Region "Asynchronous Queue Management"
  ''' <summary>
  ''' The marker is enqueued only while a worker exists. Otherwise it would stay queued and make the
  ''' next worker exit immediately.
  ''' </summary>
  Public Sub AsyncClear()
    'Queued calls after this point will be destroyed.  Calls that finish after the clear
    '  should no longer add to the queue.
    'Nothing all outstanding calls.  This must be done to prevent threads
    '  from re-filling the queue after it is cleared.
    'Add Nothing to queue so that we can signal a thread failsafe if
    '  necessary.
    SyncLock m_AsyncQueue
      m_AsyncQueue.Clear()

      If Not m_AsyncQueueThread Is Nothing Then
        m_AsyncQueue.Enqueue(Nothing)
        Monitor.Pulse(m_AsyncQueue)
      End If
    End SyncLock

  End Sub
  ''' <summary>
  ''' Runs on the sync control's thread. Calls run outside the lock so they can AsyncInvoke or
  ''' AsyncClear themselves. It stops at the Nothing marker without removing it, so RunAsyncQueue
  ''' can see it and exit.
  ''' </summary>
  Public Sub AsyncFlush()
    Dim [call] As CRTQueuedCall

    Do While True
      'Use SyncLock each time to be thread-safe.  Try to keep the code inside the lock
      '  to a minimum

      'Note that we can't use Dequeue to pull the message off the queue or we will be
      '  blocking the queue if we try to invoke the call after the message is already off
      'It would be nice to remove the item before we invoke it because the invocation may
      '  call back into the system and Clear it, so we want to avoid a dequeue in these cases

      'We can dequeue the item since we now invoke from a different queue.
      'We still need to check for the special condition for "end of thread" when we find
      '  a nothing or empty item on the queue

      'Check to see if we are done.  Done is defined as no event in the queue and no calls
      '  it could get it from
      'Also pull out the message if it's there
      SyncLock m_AsyncQueue
        'If we will exit our lock with Nothing (failsafe flag), or if the queue is empty,
        '  break out
        If m_AsyncQueue.Count > 0 AndAlso Not m_AsyncQueue.Peek Is Nothing Then
          [call] = m_AsyncQueue.Dequeue()
        Else
          [call] = Nothing
        End If
      End SyncLock

      If Not [call] Is Nothing Then
        'Call is ready.  Make the call on a normal thread
        [call].Invoke()
      Else
        'If we don't need any more events, we can release the thread
        'This will happen if we have a nothing on the queue.  We then
        '  release the thread and clear the thread object so it will be restarted
        '  when the next message comes in
        Exit Do
      End If

    Loop
  End Sub
  Public Sub AsyncInvoke(ByVal aCalledObject As Object, ByVal aMethodName As String, _
                    ByVal ParamArray aParameters() As Object)
    'Queue a call on a particular object.  The call queued will use reflection and late binding
    '  to actually make the call.  All calls must be on public methods on the object.
    ' The call will be asyncronously made on a different thread than the current one.
    '  This routine should only be used if a call must be made while a call is being made
    '  back to us from an FDT object.
    AsyncInvoke(aCalledObject, aCalledObject.GetType.GetMethod(aMethodName), aParameters)
  End Sub


  Public Sub AsyncInvoke(ByVal aCalledObject As Object, ByVal aMethod As System.Reflection.MethodBase, _
                    ByVal ParamArray aParameters() As Object)
    'Queue a call on a particular object.  The call queued will use reflection and late binding
    '  to actually make the call.  All calls must be on public methods on the object.
    ' The call will be asyncronously made on a different thread than the current one.
    '  This routine should only be used if a call must be made while a call is being made
    '  back to us from an FDT object.
    Dim [Call] As New CRTQueuedCall
    [Call].CalledObject = aCalledObject
    [Call].CalledMethod = aMethod
    [Call].Parameters = aParameters

    'Queue the Asynchronous call because a call is already on the stack.
    'Make sure we start up the asychronous invoke queue if it's not up
    '  and running
    ' The calls will be asysnchronously made on a different thread
    '  than the current one.
    SyncLock m_AsyncQueue
      m_AsyncQueue.Enqueue([Call])
      ' If no worker is waiting, the pulse is lost, but the 500 ms timeout re-check still picks
      ' the call up.
      Monitor.Pulse(m_AsyncQueue)

      If m_AsyncQueueThread Is Nothing Then
        ' Started inside the lock so two callers cannot both start a worker. New threads are
        ' foreground by default, so this one keeps the process alive until it receives the marker;
        ' Dispose sends it.
        m_AsyncQueueThread = New Thread(AddressOf RunAsyncQueue)
        m_AsyncQueueThread.Start()
      End If
    End SyncLock

  End Sub
#End Region

#Region "Creation and Disposal"
  ''' <summary>
  ''' CreateControl binds the handle to the calling thread. InvokeRequired and Invoke compare
  ''' against that thread, and Invoke waits for it to process messages.
  ''' </summary>
  Public Sub CreateSyncControl()
    'By default, the sync_control is nothing in the CRTCallQueue class so Invoke calls
    '  will always be made directly.  However, this call can be made to the main UI
    '  thread when the runtime begins running
    m_SyncCtl = New Control()
    m_SyncCtl.CreateControl()
    m_SyncCtl.Visible = False
    m_SyncCtl.Enabled = False
  End Sub
  ''' <summary>
  ''' Waits up to 3000 ms in 50 ms steps, 60 checks, for the worker to exit, then disposes the
  ''' control regardless.
  ''' </summary>
  Public Sub Dispose()
    Clear()

    Dim nTimeout As Integer
    nTimeout = 3000
    'If the thread object is null, the thread should no longer be running
    While Not m_AsyncQueueThread Is Nothing AndAlso nTimeout > 0
      'Block currrent thread for up to 3 seconds, checking every 50msec to see if the
      '  async flush thread is still going
      Thread.Sleep(50)
      nTimeout -= 50

      'Clear the queue until the queue is ready to clear.  If we are in the process
      '  of running calls, there may have been another call queued up between
      '  when we checked for an outstanding thread above and another one just after
      'So, keep clearing the queue until we know the thread has exited
      AsyncClear()
    End While

    'Finally, dispose the sync control if it was created
    If Not m_SyncCtl Is Nothing Then
      m_SyncCtl.Dispose()
      m_SyncCtl = Nothing
    End If
  End Sub
#End Region

#Region "Properties"
  ''' <summary>
  ''' Read without taking the lock, so the value may already be stale.
  ''' </summary>
  Public ReadOnly Property Locks() As Integer
    Get
      Return m_nLocks
    End Get
  End Property
#End Region

#Region "CRTQueuedCall Nested Class"
  <System.Runtime.InteropServices.ComVisible(False)> _
  Public Class CRTQueuedCall
    'This class encapsulates a call that we will queue when a callback is made by the
    '  component.  In order to call it, it uses reflection since the called objects and
    '  methods aren't generally known at compile time.
    Public CalledObject As Object = Nothing
    Public CalledMethod As System.Reflection.MethodBase = Nothing
    Public Parameters() As Object = Nothing
    Public ExtraData As Object = Nothing


    Public Delegate Sub DCallResult(ByVal aCall As CRTQueuedCall, ByVal aResult As Object)
    Public ResultDelegate As DCallResult = Nothing

    Private Delegate Function DInvokeCall() As Object

    Function Invoke() As Object
      'Basically, we use reflection to call the call on the called object.
      '  Then, if a result exists, call that delegate
      If Not CalledMethod Is Nothing Then
        If Parameters Is Nothing OrElse Parameters.Length = 0 Then
          ' Empty parameter arrays are passed as Nothing, which MethodBase.Invoke accepts for
          ' parameterless methods.
          Invoke = CalledMethod.Invoke(CalledObject, Nothing)
        Else
          Invoke = CalledMethod.Invoke(CalledObject, Parameters)
        End If
        'Call the result if it's not nothing
        If Not ResultDelegate Is Nothing Then ResultDelegate.Invoke(Me, Invoke)
      Else
        Throw New InvalidOperationException("Method unknown, cannot invoke.")
      End If
    End Function
    Function Invoke(ByVal aSyncCtl As Control) As Object
      'If a control is provided and our thread requires marshaling, invoke the call through the
      ' synchronizing process.  Otherwise, make the normal call
      If aSyncCtl Is Nothing OrElse Not aSyncCtl.InvokeRequired Then
        Return Invoke()
      Else
        ' Control.Invoke blocks the caller until the control's thread has run the call, then
        ' returns its result.
        Return aSyncCtl.Invoke(New DInvokeCall(AddressOf Invoke))
      End If
    End Function
  End Class
#End Region

End Class
