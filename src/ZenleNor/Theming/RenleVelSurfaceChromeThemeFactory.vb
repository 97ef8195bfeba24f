' Chooses the source for the surface chrome theme by priority. A panel shell theme is used when
' given, otherwise a frame surface theme, otherwise a fixed built-in palette. Every branch fills
' the same eighteen constructor slots, so a chrome theme is returned even when both inputs are
' Nothing.
Imports SkiaSharp

Imports ZenleNor.Values.Color

Namespace ZenleNor.Theming

    Friend NotInheritable Class RenleVelSurfaceChromeThemeFactory
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A Nothing input is not an error here; it only moves the choice to the next branch.
        ''' </summary>
        Friend Shared Function Create(ByVal panelShell As IMASPanelShellTheme, ByVal frameSurface As IMASFrameSurfaceTheme) As IMASSurfaceChromeTheme
            If panelShell IsNot Nothing Then
                ' Every color and both strength values are copied from the panel shell's header,
                ' text, shadow, chrome, divider and effects groups.
                Return New DRAVOLIOSurfaceChromeTheme(
                    panelShell.Header.FillTop,
                    panelShell.Header.FillMid,
                    panelShell.Header.FillBottom,
                    panelShell.Header.Sheen,
                    panelShell.Header.Separator,
                    panelShell.Text.Title,
                    panelShell.Text.Subtitle,
                    panelShell.Text.Icon,
                    panelShell.Text.Detail,
                    panelShell.Text.Accent,
                    panelShell.Shadow.Base,
                    panelShell.Shadow.Ambient,
                    panelShell.Shadow.Contact,
                    panelShell.Chrome.DefaultBorderStrength,
                    panelShell.Chrome.DefaultSurfaceStrength,
                    panelShell.Divider.Light,
                    panelShell.Divider.Dark,
                    panelShell.Effects.Glow)
            End If

            If frameSurface IsNot Nothing Then
                ' The four text slots take literal colors identical to the fallback's. ShadowBase
                ' fills all three shadow slots, and both strength slots are 3.
                Return New DRAVOLIOSurfaceChromeTheme(
                    frameSurface.SurfaceTop,
                    frameSurface.SurfaceMid,
                    frameSurface.SurfaceBot,
                    frameSurface.TopLift,
                    frameSurface.SeparatorHairline,
                    New SKColor(28, 36, 46, 255),
                    New SKColor(79, 92, 108, 255),
                    New SKColor(50, 64, 82, 255),
                    New SKColor(95, 108, 124, 255),
                    frameSurface.BorderAccent,
                    frameSurface.ShadowBase,
                    frameSurface.ShadowBase,
                    frameSurface.ShadowBase,
                    3,
                    3,
                    frameSurface.SeparatorHairline,
                    frameSurface.BottomAnchor,
                    frameSurface.TopLift)
            End If

            ' The fallback uses literal colors throughout, with Core.ShadowBase in the three
            ' shadow slots and 3 for both strengths.
            Return New DRAVOLIOSurfaceChromeTheme(
                New SKColor(238, 244, 249, 245),
                New SKColor(225, 234, 242, 244),
                New SKColor(211, 223, 234, 242),
                New SKColor(255, 255, 255, 70),
                New SKColor(255, 255, 255, 36),
                New SKColor(28, 36, 46, 255),
                New SKColor(79, 92, 108, 255),
                New SKColor(50, 64, 82, 255),
                New SKColor(95, 108, 124, 255),
                New SKColor(86, 155, 226, 255),
                Core.ShadowBase,
                Core.ShadowBase,
                Core.ShadowBase,
                3,
                3,
                New SKColor(255, 255, 255, 36),
                New SKColor(0, 0, 0, 28),
                New SKColor(255, 255, 255, 70))
        End Function

    End Class

End Namespace
