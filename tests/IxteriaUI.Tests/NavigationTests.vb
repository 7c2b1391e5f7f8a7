Imports Ixteria.UI.Animation
Imports Ixteria.UI.Compoents
Imports Ixteria.UI.Controls
Imports Ixteria.UI.Navigation
Imports Xunit

''' <summary>
''' Going from the sample's title page to another page of the root frame.
''' </summary>
Public Class NavigationTests

    ''' <summary>
    ''' This page keeps the NavigationContext it receives so the test can read the query string
    ''' after arriving.
    ''' </summary>
    Private Class NextPage
        Inherits Page
        Public Context As NavigationContext
        Public Sub New(frame As Frame)
            MyBase.New("Next", frame)
        End Sub
        Public Overrides Sub OnNavigatedTo(previousPage As Page, e As NavigationContext)
            ' The context is stored before the base handling runs.
            Context = e
            MyBase.OnNavigatedTo(previousPage, e)
        End Sub
    End Class

    <Fact>
    Public Sub Navigation_WaitsForThePagesAnimations_ThenShowsTheNextPage_WithItsQuery()
        Dim game = DispatcherTests.StartAlone()
        Dim frame = game.RootFrame
        Dim title = frame.Content
        Dim target As New NextPage(frame)
        ' This is a 0.1 s fade of the title page's opacity from 1 to 0.
        Dim fade As New FloatAnimation With {.Duration = TimeSpan.FromSeconds(0.1), .From = 1.0F, .[To] = 0.0F}
        fade.BeginAnimation(title, "Opacity")

        ' The navigation is requested while the fade is still running.
        title.Navigation(target, New NavigationContext(New Uri("ixteria://pages/next?from=Title")))
        For i = 1 To 3
            game.Frame()
        Next
        Assert.Same(title, frame.Content)
        ' After 3 frames the fade has not finished, so the frame still shows the title, and the
        ' title is disabled while it waits.
        Assert.False(title.Enable)

        ' Ten more frames pass the 0.1 s the fade needs, which lets the switch happen.
        For i = 1 To 10
            game.Frame()
        Next
        Assert.Equal(0.0F, title.Opacity)
        Assert.Same(target, frame.Content)
        Assert.True(target.IsActive)
        Assert.False(title.IsActive)
        ' The query "from=Title" in the URI is parsed into named values.
        Assert.Equal("Title", target.Context.QueryString("from"))
    End Sub

End Class
