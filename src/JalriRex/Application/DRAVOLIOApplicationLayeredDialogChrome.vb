' Public wrapper that paints the layered dialog frame from application-level types. It unwraps the
' scene context and the options object into their internal theme context and core options, then
' delegates all drawing to DRAVOLIOLayeredDialogChrome.
Imports SkiaSharp

Namespace JalriRex.Application
    Public NotInheritable Class DRAVOLIOApplicationLayeredDialogChrome
        Private Sub New()
        End Sub

        Public Shared Sub Draw(canvas As SKCanvas,
                               width As Integer,
                               height As Integer,
                               context As DRAVOLIOApplicationLayeredSceneContext,
                               shellTitle As String,
                               options As DRAVOLIOApplicationLayeredDialogChromeOptions)
            If canvas Is Nothing OrElse context Is Nothing OrElse options Is Nothing OrElse width <= 0 OrElse height <= 0 Then Return
            ' A null title becomes an empty string, which draws no title. The shell rectangle that
            ' the painter returns is discarded here.
            DRAVOLIOLayeredDialogChrome.Draw(canvas, width, height, context.ThemeContextCore, If(shellTitle, String.Empty), options.Core)
        End Sub
    End Class
End Namespace
