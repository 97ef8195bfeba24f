' Combines the theme's panel-shell settings with a spec into the values the renderer paints with:
' the shell theme, the surface material and two strength levels. TryCreate is the only way to
' build one. It returns False and leaves style Nothing when the context, theme, panel-shell theme,
' spec or material is missing.
Option Strict On
Option Explicit On

Imports JalriRex.Theming

Namespace JalriRex.Rendering
    Friend NotInheritable Class DRAVOLIOPanelShellResolvedStyle
        Private _ShellTheme As IPanelShellTheme
        Public ReadOnly Property ShellTheme As IPanelShellTheme
            Get
                Return Me._ShellTheme
            End Get
        End Property
        Private _Material As IPanelShellSurfaceMaterial
        Public ReadOnly Property Material As IPanelShellSurfaceMaterial
            Get
                Return Me._Material
            End Get
        End Property
        Private _BorderStrengthLevel As Integer
        Public ReadOnly Property BorderStrengthLevel As Integer
            Get
                Return Me._BorderStrengthLevel
            End Get
        End Property
        Private _SurfaceStrengthLevel As Integer
        Public ReadOnly Property SurfaceStrengthLevel As Integer
            Get
                Return Me._SurfaceStrengthLevel
            End Get
        End Property

        Private Sub New(shellTheme As IPanelShellTheme,
                        material As IPanelShellSurfaceMaterial,
                        borderStrengthLevel As Integer,
                        surfaceStrengthLevel As Integer)
            Me._ShellTheme = shellTheme
            Me._Material = material
            ' Both levels are clamped to 1..6 here, so explicit spec values are brought into range
            ' as well as theme defaults.
            Me._BorderStrengthLevel = ClampStrength(borderStrengthLevel)
            Me._SurfaceStrengthLevel = ClampStrength(surfaceStrengthLevel)
        End Sub

        Friend Shared Function TryCreate(ctx As ThemeContext,
                                         spec As DRAVOLIOPanelShellSpec,
                                         ByRef style As DRAVOLIOPanelShellResolvedStyle) As Boolean

            style = Nothing
            If ctx Is Nothing OrElse ctx.Theme Is Nothing OrElse spec Is Nothing Then Return False
            If ctx.Theme.PanelShell Is Nothing Then Return False

            Dim shellTheme As IPanelShellTheme = ctx.Theme.PanelShell
            ' Default means the theme chrome's default; any other value is taken as its integer
            ' level.
            Dim borderStrength As Integer = If(spec.BorderStrength = DRAVOLIOPanelShellStrength.Default, ClampStrength(shellTheme.Chrome.DefaultBorderStrength), CInt(spec.BorderStrength))
            Dim surfaceStrength As Integer = If(spec.SurfaceStrength = DRAVOLIOPanelShellStrength.Default, ClampStrength(shellTheme.Chrome.DefaultSurfaceStrength), CInt(spec.SurfaceStrength))
            ' A material object on the spec wins; otherwise the registry is asked by key, and a
            ' failed lookup makes TryCreate return False.
            Dim material As IPanelShellSurfaceMaterial = spec.SurfaceMaterial
            If material Is Nothing Then material = PanelShellMaterialRegistry.Resolve(spec.SurfaceMaterialKey, Nothing)

            If material Is Nothing Then Return False

            style = New DRAVOLIOPanelShellResolvedStyle(shellTheme, material, borderStrength, surfaceStrength)
            Return True
        End Function

        Private Shared Function ClampStrength(value As Integer) As Integer
            If value < 1 Then Return 1
            If value > 6 Then Return 6
            Return value
        End Function

    End Class
End Namespace
