' Bundles the inputs a panel shell material needs for one draw: theme context, shell theme,
' density, two strength levels and a DPI scale. The constructor normalizes the numbers once, so
' material Draw methods can use them without checking them again.
Imports JalriRex.Theming

Namespace JalriRex.Rendering
    Friend NotInheritable Class PanelShellMaterialContext
        Friend Sub New(themeContext As ThemeContext, shellTheme As JalriRex.Theming.IPanelShellTheme, density As DRAVOLIOPanelShellDensity, borderStrengthLevel As Integer, surfaceStrengthLevel As Integer, dpi As Single)
            Me.ThemeContext = themeContext
            Me.ShellTheme = shellTheme
            Me.Density = density
            ' Both strength levels are clamped to 1 through 6; for example 0 becomes 1 and 9
            ' becomes 6.
            Me.BorderStrengthLevel = ClampLevel(borderStrengthLevel)
            Me.SurfaceStrengthLevel = ClampLevel(surfaceStrengthLevel)
            ' A zero or negative DPI falls back to 1, so pixel sizes multiplied by Dpi never
            ' collapse to zero.
            Me.Dpi = If(dpi <= 0F, 1F, dpi)
        End Sub

        Friend ReadOnly Property ThemeContext As ThemeContext
        Public ReadOnly Property ShellTheme As JalriRex.Theming.IPanelShellTheme
        Public ReadOnly Property Density As DRAVOLIOPanelShellDensity
        Public ReadOnly Property BorderStrengthLevel As Integer
        Public ReadOnly Property SurfaceStrengthLevel As Integer
        Public ReadOnly Property Dpi As Single

        Private Shared Function ClampLevel(value As Integer) As Integer
            If value < 1 Then
                Return 1
            End If
            If value > 6 Then
                Return 6
            End If
            Return value
        End Function
    End Class
End Namespace
