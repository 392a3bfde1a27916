Public Class ContextTests

    <Fact>
    Public Sub ErrorsCanBeLoggedBeforeAFrameIsAttached()
        ' With no frame the message is queued for it; the context's tracer must exist by then.
        Assert.Null(Record.Exception(Sub() Call New CRTContext().LogErrorMessage("no frame yet")))
    End Sub

End Class
