' Hands drawing to a DRAVOLIOFrameSurfacePainter, fed with the theme's FrameSurface. It reports
' FullChrome, while the other materials here report SurfaceOnly. It does not resolve a palette.
' Instead it needs context.ThemeContext, its Theme and that theme's FrameSurface, and it draws
' nothing if any of them is missing.
Imports SkiaSharp

Namespace JalriRex.Rendering

    ''' <summary>
    ''' Draws the active theme's full DRAVOLIO frame surface.
    ''' This is intentionally the broadest material: surface plus header chrome.
    ''' </summary>
    Friend NotInheritable Class ThemeFramePanelShellMaterial
        Implements IPanelShellSurfaceMaterial

        Public ReadOnly Property Id As String _
            Implements IPanelShellSurfaceMaterial.Id
            Get
                Return "theme.frame"
            End Get
        End Property

        Public ReadOnly Property Features As PanelShellMaterialFeatures _
            Implements IPanelShellSurfaceMaterial.Features
            Get
                Return PanelShellMaterialFeatures.FullChrome
            End Get
        End Property

        Public Sub Draw(canvas As SKCanvas,
                        rectPx As SKRect,
                        radiusPx As Single,
                        context As PanelShellMaterialContext) _
            Implements IPanelShellSurfaceMaterial.Draw
            If canvas Is Nothing OrElse context Is Nothing Then Return
            If context.ThemeContext Is Nothing OrElse
               context.ThemeContext.Theme Is Nothing OrElse
               context.ThemeContext.Theme.FrameSurface Is Nothing Then Return
            If rectPx.Width <= 0.5F OrElse rectPx.Height <= 0.5F Then Return

            ' The painter is created on each call and disposed by Using when Draw finishes.
            Using painter As New DRAVOLIOFrameSurfacePainter()
                ' Integer strength levels from the context are converted to FrameSurfaceStrength
                ' values before the hand-off; surface strength comes before border strength in the
                ' argument order.
                painter.Draw(canvas,
                             rectPx,
                             radiusPx,
                             context.Dpi,
                             context.ThemeContext.Theme.FrameSurface,
                             ToFrameSurfaceStrength(context.SurfaceStrengthLevel),
                             ToFrameSurfaceStrength(context.BorderStrengthLevel))
            End Using
        End Sub

        ''' <summary>
        ''' Clamps to 1..6 first, so 0 maps to Level1 and 9 maps to Level6. After clamping, only 5
        ''' reaches Case Else, which yields Level5.
        ''' </summary>
        Private Shared Function ToFrameSurfaceStrength(value As Integer) As FrameSurfaceStrength
            If value < 1 Then value = 1
            If value > 6 Then value = 6

            Select Case value
                Case 1
                    Return FrameSurfaceStrength.Level1
                Case 2
                    Return FrameSurfaceStrength.Level2
                Case 3
                    Return FrameSurfaceStrength.Level3
                Case 4
                    Return FrameSurfaceStrength.Level4
                Case 6
                    Return FrameSurfaceStrength.Level6
                Case Else
                    Return FrameSurfaceStrength.Level5
            End Select
        End Function

    End Class

End Namespace
