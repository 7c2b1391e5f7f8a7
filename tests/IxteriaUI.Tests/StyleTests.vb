Imports System.IO
Imports System.Xml
Imports Ixteria.UI.Styles
Imports Xunit

Public Class StyleTests

    <Fact>
    Public Sub ButtonStyle_SavesItsValues_AndLoadsThemBack()
        Dim game = SampleGame.Install()
        Dim wood As New ButtonStyle("Wood", game)
        ' Values set through the indexer are written out by Save along with the style's own
        ' fields.
        wood("Caption") = "Start"
        wood("Padding") = 4

        ' The XML written by Save is read back through the XmlReader constructor; the indexer
        ' values and SkinButtonLeft must come through unchanged.
        Dim back As New ButtonStyle(XmlReader.Create(New StringReader(wood.Save().ToString())))
        Assert.Equal("Start", back("Caption"))
        Assert.Equal(4, back("Padding"))
        Assert.Equal(wood.SkinButtonLeft, back.SkinButtonLeft)
    End Sub
End Class
