Public Class StartTests
    <Fact>
    Public Sub FormIsCreated()
        Dim form As New myPlayerPPC.myPlayerPPC
        Assert.Equal("myPlayer", form.Text)
        form.Dispose()
    End Sub
End Class
