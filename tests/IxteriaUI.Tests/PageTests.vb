Imports Xunit

Public Class PageTests
    <Fact>
    Public Sub Smoke()
        Dim game = SampleGame.Install()
        game.Start()
        game.Frame()
        Assert.NotNull(game.Pages)
    End Sub
End Class
