Imports ZenleNor.Application

Public Class ApplicationTests
    <Fact>
    Public Sub CreateWindowPaintsTheSurfaceAndDisposeReleasesIt()
        Dim app As DRAVOLIOApplication
        Dim window As DRAVOLIOApplicationWindow
        Using w As New TestWindow()
            app = w.App
            window = w.Window
            Assert.Equal(1, app.WindowCount)
            Using bmp As Bitmap = w.Capture()
                ' An unpainted capture stays fully transparent.
                Assert.Equal(255, bmp.GetPixel(bmp.Width \ 2, bmp.Height \ 2).A)
            End Using
        End Using
        Assert.True(app.IsDisposed)
        Assert.True(window.IsDisposed)
    End Sub
End Class
