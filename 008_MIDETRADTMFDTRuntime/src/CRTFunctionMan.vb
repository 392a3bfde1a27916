''' <summary>
''' Base class for all runtime function managers, having interfaces to
''' FDTContainer and TCE
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class CRTFunctionMan

    Private m_RTContext As CRTContext
    ''' <summary>
    ''' Protected so that derived managers can work on it directly; each manager starts with its own
    ''' new instance created in the constructor.
    ''' </summary>
    Protected m_DtmFunctions As CRTDtmFunctions
    ''' <summary>
    ''' Derived managers supply the control type and documentation for a call, the function list for
    ''' an operation phase, and the invocation of a call under an invoke id.
    ''' </summary>
    Public MustOverride Function GetActiveXControl(ByVal aFuncCall As CRTFunctionCall) As Type
    Public MustOverride Function GetDocumentationXML(ByVal aFuncCall As CRTFunctionCall) As String
    Public MustOverride Function GetFunctionsXML(ByVal aOpPhase As CRTOperationPhase.RTDtmOperationPhase) As String
    Public MustOverride Function InvokeFunctionRequest(ByVal aInvokeId As String, ByVal aFuncCall As CRTFunctionCall) As Boolean

    ''' <summary>
    ''' The context is stored without a check and handed out unchanged by RTContext.
    ''' </summary>
    Public Sub New(ByVal aRTContext As CRTContext)
        m_RTContext = aRTContext
        m_DtmFunctions = New CRTDtmFunctions()
    End Sub
    Public ReadOnly Property RTContext() As CRTContext
        Get
            Return m_RTContext
        End Get
    End Property
    Public ReadOnly Property DtmFunctions() As CRTDtmFunctions
        Get
            Return m_DtmFunctions
        End Get
    End Property
End Class
