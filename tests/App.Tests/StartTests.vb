Public Class StartTests
    ''' <summary>The program's start: MainForm.OnLoad joins the SDK and its standard top bar shows the form's title.</summary>
    <Fact>
    Public Sub MainFormStartsTheSdkWindowAndPaintsTheTopBarWithItsTitle()
        Using form As New JalriRex.MainForm()
            form.Show()
            TestWindow.Pump()
            Dim surface = TestWindow.FindSurface(form)
            Assert.NotNull(surface)

            Using bmp = ShellSurface.Draw(surface)
                Assert.True(ShellSurface.IsBarTinted(bmp.GetPixel(300, 24)), "the top bar is painted")
                Assert.True(ShellSurface.Ink(bmp, New Rectangle(bmp.Width \ 2 - 60, 10, 180, 28)) > 30, "the title is painted")
                Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(300, 300).ToArgb())
            End Using
        End Using
    End Sub
End Class
