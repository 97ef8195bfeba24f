' Renders one verification scenario into a fresh bitmap without any form or message loop. Capture
' builds the bitmap, canvas, theme host and layer, and clears to the background colour. It then
' lets buildScene fill the context, renders, and returns the detached bitmap, which the caller
' then owns.
Option Explicit On
Option Strict On

Imports ZenleNor.Controls
Imports SkiaSharp

Namespace ZenleNor.Verification
''' <summary>
''' Owns the deterministic, private render chain used by verification captures.
''' It deliberately avoids DRAVOLIOForm and Application.Run so tests cannot depend on
''' UI lifecycle timing, main-window state or blocking message loops.
''' </summary>
Friend NotInheritable Class DRAVOLIORenderVerificationCaptureHost

    Private Sub New()
    End Sub

    Friend Shared Function Capture(scenario As DRAVOLIORenderVerificationScenario,
                                   backgroundColor As SKColor,
                                   buildScene As Action(Of DRAVOLIORenderVerificationCaptureContext)) As SKBitmap
        If scenario Is Nothing Then Throw New ArgumentNullException(NameOf(scenario))
        If buildScene Is Nothing Then Throw New ArgumentNullException(NameOf(buildScene))

        Dim bitmap = New SKBitmap(scenario.WidthPx, scenario.HeightPx, False)
        Dim canvas = New SKCanvas(bitmap)
        Dim themeHost = New Theming.ThemeHost()
        Dim layer = New ControlsLayer(Sub()
                                      End Sub)
        Dim context As DRAVOLIORenderVerificationCaptureContext = Nothing

        Try
            ' The theme comes from the scenario's key and DPI scale before the layer is hosted, so
            ' both the layer and the context see it; an unknown key throws here.
            themeHost.EnsureWithResolvedTheme(
                scenario.DpiScale,
                DRAVOLIORenderVerificationThemeResolver.Resolve(scenario.ThemeKey))

            layer.SetHost(themeHost)
            context = New DRAVOLIORenderVerificationCaptureContext(
                scenario, bitmap, canvas, themeHost, layer)

            ' Cleared before buildScene runs, so everything the scene draws lands over the
            ' background.
            context.Canvas.Clear(backgroundColor)
            buildScene(context)
            context.RenderLayerAndAfterLayer()

            Return context.DetachBitmap()

        Finally
            ' Once the context exists it owns every resource. Before that point, each resource is
            ' released here instead, so a throw during theme setup leaves nothing undisposed.
            If context IsNot Nothing Then
                context.Dispose()
            Else
                layer.Dispose()
                canvas.Dispose()
                themeHost.Dispose()
                bitmap.Dispose()
            End If
        End Try
    End Function

End Class
End Namespace
