Imports SkiaSharp
Imports JalriRex.FloatRuntime

Namespace JalriRex
Partial Public Class MainForm

    ' Joins the SDK to this window: an application window whose standard top bar bears the form's title.
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ZenleNor.Application.DRAVOLIOApplication.AttachWindow(Me, configure:=Sub(window) window.Shell.AttachStandardTopBar())
    End Sub

End Class
End Namespace
