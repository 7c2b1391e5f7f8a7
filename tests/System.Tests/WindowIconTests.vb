Imports System.Drawing
Imports System.Windows.Forms
Imports Ixteria.Common.Helper

' Mono's WinForms and libgdiplus are not safe to use from several threads at once (the test host
' crashed now and then), so the test classes, which make windows and bitmaps, run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class WindowIconTests
    <Fact>
    Public Sub ChangeWindowIconSetsTheIconOfTheFormBehindTheHandle()
        Using form As New Form(), bitmap As New Bitmap(16, 16)
            bitmap.SetPixel(3, 3, Color.Red)
            Dim before As Icon = form.Icon
            Assert.True(ChangeWindowIcon(form.Handle, bitmap))
            Assert.NotSame(before, form.Icon)
            Assert.Equal(Color.Red.ToArgb(), form.Icon.ToBitmap().GetPixel(3, 3).ToArgb())

            Dim png As New IO.MemoryStream()
            bitmap.Save(png, Imaging.ImageFormat.Png)
            Assert.True(ChangeWindowIcon(form.Handle, png.ToArray()))
            Assert.False(ChangeWindowIcon(form.Handle, New Byte() {1, 2, 3}))
            Assert.False(ChangeWindowIcon(form.Handle, IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".png")))
        End Using
    End Sub
End Class
