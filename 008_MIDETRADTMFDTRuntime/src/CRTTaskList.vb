''' <summary>
''' Tracks a set of outstanding task ids and reports once, through a delegate, when the last one
''' finishes. AddTask stores ids in a hashtable keyed by id. TaskHasFinished removes an id, records
''' any failure in a shared success flag, and calls the done delegate with that flag when the
''' removal empties the set. RemoveTask drops an id without touching the flag or calling the
''' delegate.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class CRTTaskList
    '********************************************************************************************
    '   Constants, Types and Enums
    '********************************************************************************************

    Public Delegate Sub DTasksDone(ByVal aSuccess As Boolean)

    '********************************************************************************************
    '   Member variables
    '********************************************************************************************
    Private m_Tasks As Hashtable
    Private m_bSuccess As Boolean
    Private m_TasksDoneDelegate As DTasksDone


    '********************************************************************************************
    '   Constructors and Initializers
    '********************************************************************************************

    Public Sub New()
        m_Tasks = New Hashtable()
        m_bSuccess = True
        m_TasksDoneDelegate = Nothing
    End Sub

    '********************************************************************************************
    '   Methods
    '********************************************************************************************

    Public Sub Clear()
        m_Tasks.Clear()
        m_bSuccess = True
        m_TasksDoneDelegate = Nothing
    End Sub

    Public Sub AddTask(ByVal aTaskId As String)
        ' The success flag resets only when the set is empty, so a new batch starts clean while
        ' tasks added to a running batch keep its earlier failures.
        If m_Tasks.Count = 0 Then
            m_bSuccess = True
        End If
        ' Assigning through Item, rather than calling Add, means a duplicate id overwrites its
        ' entry instead of throwing, so it is counted once.
        m_Tasks.Item(aTaskId) = aTaskId
    End Sub

    Public Sub RemoveTask(ByVal aTaskId As String)
        m_Tasks.Remove(aTaskId)
    End Sub

    Public Sub TaskHasFinished(ByVal aTaskId As String, ByVal aSuccess As Boolean)
        Dim nCountBefore As Integer

        nCountBefore = m_Tasks.Count
        If nCountBefore > 0 Then
            m_Tasks.Remove(aTaskId)
            ' A drop in count proves the id was present, so unknown or already finished ids change
            ' nothing and cannot call the delegate twice.
            If m_Tasks.Count < nCountBefore Then
                If Not aSuccess Then
                    m_bSuccess = False
                End If
                ' With two tasks where the first fails and the second succeeds, the flag becomes
                ' False and the delegate receives False.
                If nCountBefore = 1 Then
                    If Not m_TasksDoneDelegate Is Nothing Then
                        m_TasksDoneDelegate(m_bSuccess)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Return a list of the taskids with no result 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetOutstandingTasks() As String()
        Dim i As Integer
        ' With zero tasks the bound is -1, giving an empty array; the order follows hashtable
        ' enumeration, not insertion.
        Dim TaskIds(m_Tasks.Count - 1) As String
        Dim Values As New ArrayList(m_Tasks.Values)

        For i = 0 To m_Tasks.Count - 1
            TaskIds(i) = CStr(Values(i))
        Next
        Return TaskIds
    End Function
    '********************************************************************************************
    '   Properties
    '********************************************************************************************

    ReadOnly Property IsPending() As Boolean
        Get
            Return m_Tasks.Count > 0
        End Get
    End Property

    ReadOnly Property Successful() As Boolean
        Get
            Return m_bSuccess
        End Get
    End Property

    Public Property TasksDoneDelegate() As DTasksDone
        Get
            TasksDoneDelegate = m_TasksDoneDelegate
        End Get
        Set(ByVal Value As DTasksDone)
            m_TasksDoneDelegate = Value
        End Set
    End Property

End Class
