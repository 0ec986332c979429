Public Class SAGHttpServiceTests

    <Fact>
    Public Sub AbortBeforeRequestAnswersError()
        Assert.StartsWith("ERROR:", New SAGHttpService().Abort)
    End Sub

End Class
