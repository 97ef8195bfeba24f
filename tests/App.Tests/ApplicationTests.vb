Imports ZenleNor.Application

Public Class ApplicationTests
    <Fact>
    Public Sub CreateWindowPaintsTheSurfaceAndDisposeReleasesIt()
        Dim app As DRAVOLIOApplication
        Dim window As DRAVOLIOApplicationWindow
        ' Everything after this Using block depends on it ending: leaving it disposes the test
        ' window, and both the application and its window must then report IsDisposed.
        Using w As New TestWindow()
            app = w.App
            window = w.Window
            Assert.Equal(1, app.WindowCount)
            window.Shell.AttachStandardTopBar()   ' as the program's MainForm does
            Using bmp As Bitmap = w.Capture()
                Dim bar = window.Shell.CreateStandardTopBarLogicalRect()
                ' Samples one pixel 300 units in from the bar's left edge, at its vertical middle,
                ' and checks that it carries the bar's tint.
                Assert.True(ShellSurface.IsBarTinted(bmp.GetPixel(CInt(bar.Left) + 300, CInt(bar.MidY))), "the top bar is painted")
                Assert.True(ShellSurface.Ink(bmp, New Rectangle(CInt(bar.MidX) - 80, CInt(bar.Top) + 10, 160, CInt(bar.Height) - 20)) > 20, "the title is painted")
                Dim top = CInt(window.Shell.StandardContentTopLogical)
                ' Every pixel from the content top down to the bottom of the capture must be
                ' white, so nothing is painted below the bar.
                Assert.Equal(0, TestWindow.CountOtherThan(bmp, Color.White, New Rectangle(0, top, bmp.Width, bmp.Height - top)))
            End Using
        End Using
        Assert.True(app.IsDisposed)
        Assert.True(window.IsDisposed)
    End Sub
End Class
