Imports MIDETRA.DTM.FDT.Runtime.Comm

''' <summary>
''' Class that describes the object that is associated to an invokeid in the 
''' communication layer
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class CRTTransaction

    '********************************************************************************************
    '   Constants, Types and Enums
    '********************************************************************************************

    '********************************************************************************************
    '   Enums
    '********************************************************************************************

    Public Enum RTTransactionStatusCode
        ''' <summary>
        ''' Failures are negative and progress runs from 0 to 3. IsBusy and IsFailed compare
        ''' against these values, so the order must be kept.
        ''' </summary>
        tscAborted = -5
        tscInternalErr = -4
        tscCommErr = -3
        tscRequestErr = -2
        tscConnectErr = -1
        tscEmpty = 0            'The transaction has just been created
        tscInitialized = 1      'The transaction is initialized / ready to be called
        tscRequested = 2        'The transaction has been invoked
        tscCompleted = 3        'The transaction has been completed
    End Enum

    '********************************************************************************************
    '   Member variables
    '********************************************************************************************

    Private m_Command As IRTCommand
    Private m_TransactionId As String
    Private m_GroupId As String
    Private m_bDownLoad As Boolean
    Private m_bOnce As Boolean
    Private m_StatusCode As RTTransactionStatusCode
    Private m_nCounter As Integer


    '********************************************************************************************
    '   Constructors and Initializers
    '********************************************************************************************

    Public Sub New()
        ' Until Init runs there is no transaction id, so ReInit does nothing.
        m_TransactionId = String.Empty
        m_GroupId = String.Empty
        m_StatusCode = RTTransactionStatusCode.tscEmpty
    End Sub

    ''' <summary>
    ''' Init the transaction
    ''' </summary>
    ''' <param name="aCommand">Command to be added</param>
    ''' <param name="aDownload">True if the transaction has been initiated by the 
    ''' field device (i.e. a spontaneous notification)</param>
    ''' <param name="aGroupId">Group id to which the command belongs to</param>
    ''' <remarks></remarks>
    Public Sub Init(ByVal aCommand As IRTCommand, ByVal aDownload As Boolean, ByVal aGroupId As String)
        ' Each Init gives the transaction a new transaction id and resets status, counter and
        ' Once.
        m_Command = aCommand
        m_TransactionId = CRTContext.CreateInvokeId
        m_GroupId = aGroupId
        m_bDownLoad = aDownload
        m_bOnce = False
        m_StatusCode = RTTransactionStatusCode.tscInitialized
        m_nCounter = 0
    End Sub

    ''' <summary>
    '''  Re-Initialize the transaction 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ReInit()
        ' Works only after Init has set a transaction id. It keeps the id, command and group,
        ' and resets status and counter but not Once.
        If m_TransactionId.Length > 0 Then
            m_StatusCode = RTTransactionStatusCode.tscInitialized
            m_nCounter = 0
        End If

    End Sub

    '********************************************************************************************
    '   Properties
    '********************************************************************************************

#Region "properties"
    Property Command() As IRTCommand
        Get
            Return Me.m_Command
        End Get
        Set(ByVal Value As IRTCommand)
            Me.m_Command = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the number of times the command has been executed 
    ''' </summary>
    Property Counter() As Integer
        Get
            Return Me.m_nCounter
        End Get
        Set(ByVal Value As Integer)
            Me.m_nCounter = Value
        End Set
    End Property

    ReadOnly Property DownLoad() As Boolean
        Get
            Return Me.m_bDownLoad
        End Get
    End Property

    ReadOnly Property GroupId() As String
        Get
            Return Me.m_GroupId
        End Get
    End Property

    Property Once() As Boolean
        Get
            Return Me.m_bOnce
        End Get
        Set(ByVal Value As Boolean)
            Me.m_bOnce = Value
        End Set
    End Property

    Property StatusCode() As RTTransactionStatusCode
        Get
            Return Me.m_StatusCode
        End Get
        Set(ByVal Value As RTTransactionStatusCode)
            Me.m_StatusCode = Value
        End Set
    End Property

    ReadOnly Property TransactionId() As String
        Get
            Return Me.m_TransactionId
        End Get
    End Property

    ReadOnly Property IsBusy() As Boolean
        Get
            ' Only tscInitialized and tscRequested count as busy; empty, completed and failed
            ' transactions do not.
            Return (Me.m_StatusCode > RTTransactionStatusCode.tscEmpty And _
                        Me.m_StatusCode < RTTransactionStatusCode.tscCompleted)
        End Get
    End Property

    ReadOnly Property IsCompleted() As Boolean
        Get
            Return Me.m_StatusCode = RTTransactionStatusCode.tscCompleted
        End Get
    End Property

    ReadOnly Property IsAborted() As Boolean
        Get
            Return Me.m_StatusCode = RTTransactionStatusCode.tscAborted
        End Get
    End Property


    ReadOnly Property IsEmpty() As Boolean
        Get
            Return Me.m_StatusCode = RTTransactionStatusCode.tscEmpty
        End Get
    End Property

    ReadOnly Property IsFailed() As Boolean
        Get
            ' Every negative code counts as failed, tscAborted included; callers that treat an
            ' abort separately also test IsAborted.
            Return Me.m_StatusCode < RTTransactionStatusCode.tscEmpty
        End Get
    End Property
#End Region

End Class
