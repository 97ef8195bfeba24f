Imports ZenleNor.Application

''' <summary>A shown Form with an SDK window made by DRAVOLIOApplication, as a program joins it.</summary>
Friend NotInheritable Class TestWindow
    Implements IDisposable

    Friend ReadOnly Form As Form
    Friend ReadOnly App As DRAVOLIOApplication
    Friend ReadOnly Window As DRAVOLIOApplicationWindow

    Friend Sub New(Optional width As Integer = 1000, Optional height As Integer = 700)
        Form = New Form() With {.Text = "Test", .ClientSize = New Size(width, height), .StartPosition = FormStartPosition.Manual}
        Form.Show()
        App = DRAVOLIOApplication.Create()
        Window = App.CreateWindow(Form)
        Pump()
    End Sub

    Friend Shared Sub Pump()
        For i As Integer = 1 To 5
            Application.DoEvents()
        Next
    End Sub

    ''' <summary>Paints the SDK's host surface and returns what it drew.</summary>
    Friend Function Capture() As Bitmap
        Window.RefreshNow()
        Pump()
        Dim surface As Control = FindSurface(Form)
        Dim bmp As New Bitmap(surface.Width, surface.Height)
        surface.DrawToBitmap(bmp, New Rectangle(0, 0, surface.Width, surface.Height))
        Return bmp
    End Function

    ''' <summary>The SDK's host surface control inside a form.</summary>
    Friend Shared Function FindSurface(parent As Control) As Control
        For Each c As Control In parent.Controls
            If TypeOf c Is SkiaSharp.Views.Desktop.SKGLControl Then Return c
            Dim inner As Control = FindSurface(c)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    ''' <summary>Raises the surface control's own input handler (OnMouseDown, OnKeyPress, ...), as WinForms does for a user's input.</summary>
    Friend Shared Sub RaiseOnSurface(form As Form, onName As String, e As EventArgs)
        Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        GetType(Control).GetMethod(onName, flags, Nothing, {e.GetType()}, Nothing).Invoke(FindSurface(form), {e})
    End Sub

    ''' <summary>Counts pixels of the captured surface in the rectangle that differ from the given colour.</summary>
    Friend Shared Function CountOtherThan(bmp As Bitmap, background As Color, area As Rectangle) As Integer
        Dim n As Integer = 0
        For y As Integer = area.Top To area.Bottom - 1 Step 2
            For x As Integer = area.Left To area.Right - 1 Step 2
                If bmp.GetPixel(x, y).ToArgb() <> background.ToArgb() Then n += 1
            Next
        Next
        Return n
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        App.Dispose()
        Form.Dispose()
    End Sub
End Class
