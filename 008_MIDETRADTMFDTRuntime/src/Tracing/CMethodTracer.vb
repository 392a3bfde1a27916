Imports System.Reflection

Namespace Global.MIDETRA.DTM.[Global].Tracing

    ''' <summary>
    ''' Severity levels of the trace messages.
    ''' </summary>
    Public Interface ITracer
        ''' <summary>
        ''' The member names are written as the category argument of Trace.WriteLine through
        ''' ToString, so renaming a member changes the trace output.
        ''' </summary>
        Enum RTSeverity
            info
            inform
            warning
            [error]
        End Enum
    End Interface

    ''' <summary>
    ''' Traces entered and left methods, messages and exceptions to System.Diagnostics.Trace.
    ''' The trace service it is given is only held and handed on.
    ''' </summary>
    Public Class CMethodTracer

        Private m_TraceService As Object
        ''' <summary>
        ''' One stack per tracer, shared by every thread that uses it. Each access locks the stack
        ''' itself, so calls from different threads interleave on the same stack.
        ''' </summary>
        Private m_Methods As New System.Collections.Generic.Stack(Of MethodBase)

        Public Sub New(ByVal aTraceService As Object)
            m_TraceService = aTraceService
        End Sub

        Public ReadOnly Property TraceService() As Object
            Get
                Return m_TraceService
            End Get
        End Property

        ''' <summary>
        ''' The method entered last and not yet left, or Nothing.
        ''' </summary>
        Public ReadOnly Property CurrentMethod() As MethodBase
            Get
                SyncLock m_Methods
                    If m_Methods.Count = 0 Then Return Nothing
                    Return m_Methods.Peek()
                End SyncLock
            End Get
        End Property

        Public Sub EnterMethod(ByVal aMethod As MethodBase, ByVal ParamArray args() As Object)
            SyncLock m_Methods
                m_Methods.Push(aMethod)
            End SyncLock
            ' The push happens under the lock but the trace write happens outside it. The args are
            ' joined with ", ", so EnterMethod(m, 1, "a") writes "> Type.Method(1, a)".
            Trace.WriteLine("> " & MethodName(aMethod) & "(" & String.Join(", ", args) & ")")
        End Sub

        Public Sub LeaveMethod()
            ' Pops whatever was entered last rather than a named method, so Enter and Leave calls
            ' must pair up in order. On an empty stack PopMethod gives Nothing and the line reads
            ' just "< ".
            Trace.WriteLine("< " & MethodName(PopMethod()))
        End Sub

        Public Sub LeaveMethod(ByVal aResult As Object)
            Trace.WriteLine("< " & MethodName(PopMethod()) & " = " & Convert.ToString(aResult))
        End Sub

        Public Sub ReportException(ByVal ex As Exception)
            ' CurrentMethod only peeks, so after reporting an exception the caller still has to
            ' call LeaveMethod to pop the method.
            Trace.WriteLine(MethodName(CurrentMethod) & ": " & ex.ToString(), ITracer.RTSeverity.error.ToString())
        End Sub

        Public Sub ReportMessage(ByVal aText As String, ByVal aSeverity As ITracer.RTSeverity)
            Trace.WriteLine(aText, aSeverity.ToString())
        End Sub

        Public Sub ReportMessage(ByVal aMethod As MethodBase, ByVal aValue As Object, ByVal aText As String, ByVal aSeverity As ITracer.RTSeverity)
            Trace.WriteLine(MethodName(aMethod) & " " & aText & " " & Convert.ToString(aValue), aSeverity.ToString())
        End Sub

        Private Function PopMethod() As MethodBase
            SyncLock m_Methods
                If m_Methods.Count = 0 Then Return Nothing
                Return m_Methods.Pop()
            End SyncLock
        End Function

        ''' <summary>
        ''' Joins the declaring type's name and the method name with a dot, as in
        ''' "CMethodTracer.EnterMethod". Nothing gives an empty string, which the empty-stack cases
        ''' of CurrentMethod and PopMethod rely on.
        ''' </summary>
        Private Shared Function MethodName(ByVal aMethod As MethodBase) As String
            If aMethod Is Nothing Then Return String.Empty
            Return aMethod.DeclaringType.Name & "." & aMethod.Name
        End Function

    End Class

End Namespace
