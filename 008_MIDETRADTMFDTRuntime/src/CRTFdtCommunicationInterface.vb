Imports Jigfdt.Fdt100
Imports MIDETRA.DTM.[Global].Tracing
Imports System.Reflection

'''<exclude/>
''' Class that wraps the real FDT-Communication interface of
''' the device. 
''' Methods throw exceptions if the underlying reference is not set. 
''' Methods catch all exceptions from the FDT-Communication interface
''' and log them. 
<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Public Class CRTFdtCommunicationInterface
    Inherits CRTInterfaceWrapper

    Implements IFdtCommunication

    ''' <summary>
    ''' Every member below traces entry and exit and never lets an exception reach the caller.
    ''' Failures are only reported to the tracer, and the default result is returned.
    ''' </summary>
    Private Const FDTCOMM_REF_NOT_SET As String = "FDT-Communication reference was not set."


    ''' <summary>
    ''' No communication is wrapped at construction. Until FdtCommunication is set, every call
    ''' returns False, or an empty string for GetSupportedProtocols.
    ''' </summary>
    Sub New(ByVal aRTContext As CRTContext)

        MyBase.New(aRTContext, Nothing)

    End Sub

    ''' The FDT-Communication that is wrapped by this class
    Public Property FdtCommunication() As IFdtCommunication
        Get
            Return m_FdtCommunication
        End Get
        Set(ByVal Value As IFdtCommunication)
            If Value Is Nothing AndAlso Not m_FdtCommunication Is Nothing Then
            End If
            m_FdtCommunication = Value
        End Set
    End Property
    Private m_FdtCommunication As IFdtCommunication = Nothing

    '''DTM called this interface function to immediately cancel a DtmComm request (transaction)
    Public Overridable Sub Abort(ByVal fieldbusFrame As String) Implements Jigfdt.Fdt100.IFdtCommunication.Abort
        Tracer.EnterMethod(MethodBase.GetCurrentMethod, fieldbusFrame)

        ' The InvalidOperationException thrown inside this Try is caught by the Catch below, so a
        ' missing reference only shows up in the trace. Abort gives the caller no sign of it.
        Try
            If (m_FdtCommunication Is Nothing) Then
                Throw New InvalidOperationException(FDTCOMM_REF_NOT_SET)
            End If

            m_FdtCommunication.Abort(fieldbusFrame)
        Catch e As Exception
            Tracer.ReportException(e)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    '''DTM called this interface function to check if a new DtmComm request (transaction) is accepted.
    Public Overridable Function ConnectRequest(ByVal callBack As IFdtCommunicationEvents, ByVal invokeId As String, ByVal protocolId As String, ByVal fieldbusFrame As String) As Boolean Implements Jigfdt.Fdt100.IFdtCommunication.ConnectRequest

        ' The callback goes to the host as passed, so its events reach the caller directly and are
        ' not traced here.
        Tracer.EnterMethod(MethodBase.GetCurrentMethod, callBack, invokeId, protocolId, fieldbusFrame)

        ' The caller also gets False for a missing reference or an exception, so it cannot tell
        ' either case apart from a host that returned False.
        Dim returnedValue As Boolean = False

        Try
            If (m_FdtCommunication Is Nothing) Then
                Throw New InvalidOperationException(FDTCOMM_REF_NOT_SET)
            End If

            'Call the function in the host
            returnedValue = m_FdtCommunication.ConnectRequest(callBack, invokeId, protocolId, fieldbusFrame)
        Catch e As Exception
            Tracer.ReportException(e)
        Finally
            ' LeaveMethod sits in Finally so that every EnterMethod is matched, even when the host
            ' call throws.
            Tracer.LeaveMethod(returnedValue)
        End Try

        Return returnedValue
    End Function

    '''DTM called this interface function to request disconnect from the current protocol..
    Public Overridable Function DisconnectRequest(ByVal invokeId As String, ByVal fieldbusFrame As String) As Boolean Implements Jigfdt.Fdt100.IFdtCommunication.DisconnectRequest

        Tracer.EnterMethod(MethodBase.GetCurrentMethod, invokeId, fieldbusFrame)

        Dim returnedValue As Boolean = False

        Try
            If (m_FdtCommunication Is Nothing) Then
                Throw New InvalidOperationException(FDTCOMM_REF_NOT_SET)
            End If

            returnedValue = m_FdtCommunication.DisconnectRequest(invokeId, fieldbusFrame)
        Catch e As Exception
            Tracer.ReportException(e)
        Finally
            Tracer.LeaveMethod(returnedValue)
        End Try

        Return returnedValue
    End Function

    '''DTM called this interface function to get the IDs of the protocols that are supported by this system
    Public Overridable Function GetSupportedProtocols() As String Implements Jigfdt.Fdt100.IFdtCommunication.GetSupportedProtocols

        Tracer.EnterMethod(MethodBase.GetCurrentMethod)

        ' Stays empty when the reference is missing or the host call fails.
        Dim returnedValue As String = String.Empty

        Try
            If (m_FdtCommunication Is Nothing) Then
                Throw New InvalidOperationException(FDTCOMM_REF_NOT_SET)
            End If

            returnedValue = m_FdtCommunication.GetSupportedProtocols
        Catch e As Exception
            Tracer.ReportException(e)
        Finally
            Tracer.LeaveMethod(returnedValue)
        End Try

        Return returnedValue
    End Function

    '''DTM called this interface function request the start of a sequence
    Public Overridable Function SequenceBegin(ByVal fieldbusFrame As String) As Boolean Implements Jigfdt.Fdt100.IFdtCommunication.SequenceBegin
        Tracer.EnterMethod(MethodBase.GetCurrentMethod, fieldbusFrame)

        Dim returnedValue As Boolean = False

        Try
            If (m_FdtCommunication Is Nothing) Then
                Throw New InvalidOperationException(FDTCOMM_REF_NOT_SET)
            End If

            returnedValue = m_FdtCommunication.SequenceBegin(fieldbusFrame)
        Catch e As Exception
            Tracer.ReportException(e)
        Finally
            Tracer.LeaveMethod(returnedValue)
        End Try

        Return returnedValue
    End Function

    '''DTM called this interface function to give the signal that the sequence is completed
    Public Overridable Function SequenceEnd(ByVal fieldbusFrame As String) As Boolean Implements Jigfdt.Fdt100.IFdtCommunication.SequenceEnd
        Tracer.EnterMethod(MethodBase.GetCurrentMethod, fieldbusFrame)

        Dim returnedValue As Boolean = False

        Try
            If (m_FdtCommunication Is Nothing) Then
                Throw New InvalidOperationException(FDTCOMM_REF_NOT_SET)
            End If

            returnedValue = m_FdtCommunication.SequenceEnd(fieldbusFrame)
        Catch e As Exception
            Tracer.ReportException(e)
        Finally
            Tracer.LeaveMethod(returnedValue)
        End Try

        Return returnedValue
    End Function

    '''DTM called this interface function start a sequence
    Public Overridable Function SequenceStart(ByVal fieldbusFrame As String) As Boolean Implements Jigfdt.Fdt100.IFdtCommunication.SequenceStart
        Tracer.EnterMethod(MethodBase.GetCurrentMethod, fieldbusFrame)

        Dim returnedValue As Boolean = False

        Try
            If (m_FdtCommunication Is Nothing) Then
                Throw New InvalidOperationException(FDTCOMM_REF_NOT_SET)
            End If

            returnedValue = m_FdtCommunication.SequenceStart(fieldbusFrame)
        Catch e As Exception
            Tracer.ReportException(e)
        Finally
            Tracer.LeaveMethod(returnedValue)
        End Try

        Return returnedValue
    End Function

    '''DTM called this interface function to exchange data between a DTM and a device
    Public Overridable Function TransactionRequest(ByVal invokeId As String, ByVal fieldbusFrame As String) As Boolean Implements Jigfdt.Fdt100.IFdtCommunication.TransactionRequest
        Tracer.EnterMethod(MethodBase.GetCurrentMethod, invokeId, fieldbusFrame)

        Dim returnedValue As Boolean = False

        Try
            If (m_FdtCommunication Is Nothing) Then
                Throw New InvalidOperationException(FDTCOMM_REF_NOT_SET)
            End If

            returnedValue = m_FdtCommunication.TransactionRequest(invokeId, fieldbusFrame)
        Catch e As Exception
            Tracer.ReportException(e)
        Finally
            Tracer.LeaveMethod(returnedValue)
        End Try

        Return returnedValue

    End Function
End Class
