Imports MIDETRA.DTM.Global.Tracing

''' <summary>
''' Base class for DTM interface wrappers. This class provides a place for
''' common helper functions that these wrappers need.
''' A CRTInterfaceWrapper always has a related CRTContext object, giving it
''' access to the internals of the runtime.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class CRTInterfaceWrapper
    Inherits MarshalByRefObject

    Private m_RTContext As CRTContext
    Private m_Tracer As CMethodTracer
    ''' <summary>
    ''' With no tracer given, the context's tracer is used, so aRTContext must not be Nothing then.
    ''' </summary>
    Public Sub New(ByVal aRTContext As CRTContext, Optional ByVal aTracer As CMethodTracer = Nothing)
        m_RTContext = aRTContext
        If aTracer Is Nothing Then
            m_Tracer = aRTContext.Tracer
        Else
            m_Tracer = aTracer
        End If
    End Sub
    ''' <summary>
    ''' Issue this statement to override the default life time services
    ''' and make the objects "immortal"
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        ' With no lease the remoting object is not collected on lease expiry; it lives until
        ' disconnected or its AppDomain unloads.
        Return Nothing
    End Function
    Public ReadOnly Property RTContext() As CRTContext
        Get
            Return m_RTContext
        End Get
    End Property
    Public Property Tracer() As CMethodTracer
        Get
            Return m_Tracer
        End Get
        Set(ByVal value As CMethodTracer)
            ' Only the constructor can store Nothing here, through the context's tracer.
            If value Is Nothing Then
                Throw New ArgumentNullException("Tracer", "Cannot be null/Nothing")
            End If
            m_Tracer = value
        End Set
    End Property

End Class
