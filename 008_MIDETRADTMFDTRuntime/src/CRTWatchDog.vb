' Runs one background thread per instance that wakes every CycleTime milliseconds, adds that cycle
' to each registered task's elapsed time and asks the task whether it is still alive. A task
' finishes when its alive callback returns False or its elapsed time reaches its timeout; its
' finished callback then decides whether it is removed or restarted from zero. The task table
' serves as the lock guarding the thread reference and as the monitor used to wake the thread.
' AddTask starts a thread when none is running, and the thread ends by itself once the table is
' empty or its reference has been cleared or replaced.
Imports System.Threading

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTWatchDog

    Private Const THREAD_NAME_PREFIX As String = "rtwatchdog_"

    ''' <summary>
    ''' With this timeout a task ends only when its alive callback returns False.
    ''' </summary>
    Public Const TIMEOUT_INFINITE As Integer = -1

    Public Delegate Function DTaskAlive(ByVal aTaskId As Object, ByRef aEllapsedTime As Integer) As Boolean
    Public Delegate Function DFinished(ByVal aTaskId As Object, ByVal aIsTimedout As Boolean) As Boolean

    'TaskAliveEvent returns false if the task has to be removed
    'FinishedEvent has to respond
    '   false - when the task should be started again
    '   true - when the task has to be finally removed
    Private Class CRTWatchDogTask

        Public TaskId As Object = Nothing
        ''' <summary>
        ''' AddTask always overwrites this default.
        ''' </summary>
        Public Timeout As Integer = 10000 '10 seconds
        Public EllapsedTime As Integer = 0
        Public TaskAliveEvent As DTaskAlive = Nothing
        Public FinishedEvent As DFinished = Nothing

    End Class

    Private m_CycleTime As Integer = 1000 '1 second
    ''' <summary>
    ''' Keyed by task id; also the lock that guards m_WatchDogThread.
    ''' </summary>
    Private m_Tasks As New Hashtable()
    ''' <summary>
    ''' The running thread compares this with itself; setting it to Nothing or to another thread
    ''' tells the running one to stop.
    ''' </summary>
    Private m_WatchDogThread As Thread = Nothing
    ''' <summary>
    ''' Shared across instances so thread names are unique, e.g. rtwatchdog_1, rtwatchdog_2.
    ''' </summary>
    Private Shared m_nWatchDogThreads As Integer = 0

    Private Sub RunWatchDog()
        Dim myThread As Thread = Thread.CurrentThread
        Try
            While True
                Dim lTasks() As CRTWatchDogTask
                SyncLock m_Tasks
                    If m_WatchDogThread IsNot myThread Then Return 'stop task
                    ' Wait releases the table lock and returns after one cycle or earlier when
                    ' Clear pulses the monitor.
                    Monitor.Wait(m_Tasks, m_CycleTime)
                    If m_WatchDogThread IsNot myThread Then Return 'stop task
                    ' With no tasks left the thread drops its own reference under the lock, so the
                    ' next AddTask starts a new thread.
                    If m_Tasks.Count <= 0 Then
                        m_WatchDogThread = Nothing
                        Return
                    End If
                    ReDim lTasks(m_Tasks.Count - 1)
                    ' Callbacks run on this snapshot without the table lock, so they can call
                    ' AddTask, RemoveTask or RestartTask.
                    m_Tasks.Values.CopyTo(lTasks, 0)
                End SyncLock
                For Each Task As CRTWatchDogTask In lTasks
                    SyncLock Task
                        ' Saturates instead of overflowing: with a 1000 ms cycle, an elapsed time
                        ' of Int32.MaxValue - 500 becomes Int32.MaxValue.
                        If Task.EllapsedTime > (Int32.MaxValue - m_CycleTime) Then
                            Task.EllapsedTime = Int32.MaxValue
                        Else
                            Task.EllapsedTime += m_CycleTime
                        End If
                    End SyncLock
                    Dim bPerformFinish As Boolean = False
                    Dim bHasTimedOut As Boolean = False
                    If Task.TaskAliveEvent IsNot Nothing AndAlso _
                        Not Task.TaskAliveEvent(Task.TaskId, Task.EllapsedTime) Then
                        bPerformFinish = True
                    End If
                    ' Example: timeout 10000 and cycle 1000 reach 10000 on the tenth tick, which
                    ' counts as a timeout.
                    If Task.Timeout <> TIMEOUT_INFINITE AndAlso _
                        Task.EllapsedTime >= Task.Timeout Then
                        bPerformFinish = True
                        bHasTimedOut = True
                    End If
                    If bPerformFinish Then
                        Dim bRemove As Boolean = True
                        ' Without a finished callback the task is always removed.
                        If Task.FinishedEvent IsNot Nothing AndAlso _
                            Not Task.FinishedEvent(Task.TaskId, bHasTimedOut) Then
                            bRemove = False
                        End If
                        If bRemove Then
                            SyncLock m_Tasks
                                ' Removes only if the entry is still this object; an AddTask with
                                ' the same id during the callbacks has replaced it and keeps the
                                ' new task.
                                If m_Tasks(Task.TaskId) Is Task Then m_Tasks.Remove(Task.TaskId)
                            End SyncLock
                        Else
                            Task.EllapsedTime = 0 'restart  
                        End If
                    End If
                Next
            End While
        Finally
            ' Clears the reference only if it still points to this thread, so a newer thread
            ' started after Clear keeps running.
            SyncLock m_Tasks
                If m_WatchDogThread IsNot Nothing AndAlso _
                    myThread Is m_WatchDogThread Then
                    m_WatchDogThread = Nothing
                End If
            End SyncLock
        End Try
    End Sub

    Public Sub Clear()
        SyncLock m_Tasks
            m_Tasks.Clear()
            If m_WatchDogThread IsNot Nothing Then
                m_WatchDogThread = Nothing
                ' Wakes the waiting thread early; it then sees the changed reference and exits.
                Monitor.Pulse(m_Tasks)
            End If
        End SyncLock
    End Sub

    Public Sub AddTask(ByVal aTaskId As Object, ByVal aTimeout As Integer, _
                       ByVal aTaskAliveEvent As DTaskAlive, _
                       ByVal aFinishedEvent As DFinished)
        Dim Task As New CRTWatchDogTask()
        Task.TaskId = aTaskId
        Task.Timeout = aTimeout
        Task.EllapsedTime = 0
        Task.TaskAliveEvent = aTaskAliveEvent
        Task.FinishedEvent = aFinishedEvent
        SyncLock m_Tasks
            ' An existing id is replaced, so the task starts again from zero with the new
            ' callbacks and timeout.
            m_Tasks(aTaskId) = Task
            If m_WatchDogThread Is Nothing Then
                m_WatchDogThread = New Thread(AddressOf RunWatchDog)
                ' A background thread does not keep the process alive.
                m_WatchDogThread.IsBackground = True
                m_WatchDogThread.Name = THREAD_NAME_PREFIX & Interlocked.Increment(m_nWatchDogThreads)
                m_WatchDogThread.Start()
            End If
        End SyncLock
    End Sub

    Public Sub RemoveTask(ByVal aTaskId As Object)
        SyncLock m_Tasks
            ' An unknown id is ignored; the thread notices an empty table on its next tick and
            ' exits.
            If m_Tasks.Count > 0 Then m_Tasks.Remove(aTaskId)
        End SyncLock
    End Sub

    Public Sub RestartTask(ByVal aTaskId As Object)
        Dim Task As CRTWatchDogTask
        SyncLock m_Tasks
            ' An unknown id finds Nothing and is ignored. The reset happens outside the table lock.
            Task = CType(m_Tasks(aTaskId), CRTWatchDogTask)
        End SyncLock
        If Task IsNot Nothing Then
            SyncLock Task
                Task.EllapsedTime = 0
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Read on each tick as both the wait length and the amount added to every task's elapsed time.
    ''' </summary>
    Public Property CycleTime() As Integer
        Get
            Return m_CycleTime
        End Get
        Set(ByVal Value As Integer)
            m_CycleTime = Value
        End Set
    End Property

End Class
