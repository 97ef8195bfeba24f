' Carries the inputs a surface material needs to draw one surface. These are the theme context and
' surface profile, pixel bounds, corner radius, opacity, visual state, role, a strength level and
' a DPI scale. All values are fixed at construction and exposed read-only. The constructor brings
' radius, opacity, level and DPI into bounded ranges and fills in a missing surface profile from
' the theme context. Create is a shorter factory that fixes opacity at 1 and the visual state at
' Normal.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialContext
        Private _ThemeContext As Global.ZenleNor.Theming.JalriRexContext
        Private _SurfaceTheme As DRAVOLIOSurfaceThemeProfile
        Private _BoundsPx As SKRect
        Private _CornerRadiusPx As Single
        Private _Opacity As Single
        Private _VisualState As DRAVOLIOSurfaceVisualState
        Private _SurfaceRole As DRAVOLIOSurfaceRole
        Private _SurfaceStrengthLevel As Integer
        Private _Dpi As Single

        Friend ReadOnly Property ThemeContext As Global.ZenleNor.Theming.JalriRexContext
            Get
                Return _ThemeContext
            End Get
        End Property

        Friend ReadOnly Property SurfaceTheme As DRAVOLIOSurfaceThemeProfile
            Get
                Return _SurfaceTheme
            End Get
        End Property

        Friend ReadOnly Property BoundsPx As SKRect
            Get
                Return _BoundsPx
            End Get
        End Property

        Friend ReadOnly Property CornerRadiusPx As Single
            Get
                Return _CornerRadiusPx
            End Get
        End Property

        Friend ReadOnly Property Opacity As Single
            Get
                Return _Opacity
            End Get
        End Property

        Friend ReadOnly Property VisualState As DRAVOLIOSurfaceVisualState
            Get
                Return _VisualState
            End Get
        End Property

        Friend ReadOnly Property SurfaceRole As DRAVOLIOSurfaceRole
            Get
                Return _SurfaceRole
            End Get
        End Property

        Friend ReadOnly Property SurfaceStrengthLevel As Integer
            Get
                Return _SurfaceStrengthLevel
            End Get
        End Property

        Friend ReadOnly Property Dpi As Single
            Get
                Return _Dpi
            End Get
        End Property

        Friend Sub New(themeContext As Global.ZenleNor.Theming.JalriRexContext,
                       surfaceTheme As DRAVOLIOSurfaceThemeProfile,
                       surfaceStrengthLevel As Integer,
                       dpi As Single,
                       Optional boundsPx As SKRect = Nothing,
                       Optional cornerRadiusPx As Single = 0.0F,
                       Optional opacity As Single = 1.0F,
                       Optional visualState As DRAVOLIOSurfaceVisualState = DRAVOLIOSurfaceVisualState.Normal,
                       Optional surfaceRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Unknown)
            _ThemeContext = themeContext
            ' A missing surface theme is looked up from the theme context through
            ' DRAVOLIOSurfaceThemeProfileResolver, so callers may pass only a theme context.
            _SurfaceTheme = If(surfaceTheme, Global.ZenleNor.Rendering.DRAVOLIOSurfaceThemeProfileResolver.Resolve(themeContext))
            ' Bounds are stored unchanged; an omitted boundsPx is an all-zero SKRect, which the
            ' material Draw methods treat as too small to paint.
            _BoundsPx = boundsPx
            _CornerRadiusPx = SafeRadius(cornerRadiusPx)
            _Opacity = Clamp01(opacity)
            _VisualState = visualState
            _SurfaceRole = surfaceRole
            ' The strength level is clamped to 1–6, the same range LevelFactor maps onto a value
            ' span.
            _SurfaceStrengthLevel = ClampLevel(surfaceStrengthLevel)
            ' A positive DPI on the theme context overrides the dpi argument.
            _Dpi = SafeDpi(dpi, themeContext)
        End Sub

        ''' <summary>
        ''' With its defaults this gives a DPI scale of 1, strength level 3, no theme context and
        ''' empty bounds; opacity and visual state are not parameters here.
        ''' </summary>
        Friend Shared Function Create(Optional dpi As Single = 1.0F,
                                      Optional themeContext As Global.ZenleNor.Theming.JalriRexContext = Nothing,
                                      Optional surfaceTheme As DRAVOLIOSurfaceThemeProfile = Nothing,
                                      Optional surfaceStrengthLevel As Integer = 3,
                                      Optional boundsPx As SKRect = Nothing,
                                      Optional cornerRadiusPx As Single = 0.0F,
                                      Optional surfaceRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Unknown) As DRAVOLIOSurfaceMaterialContext
            Return New DRAVOLIOSurfaceMaterialContext(
                themeContext,
                surfaceTheme,
                surfaceStrengthLevel,
                dpi,
                boundsPx,
                cornerRadiusPx,
                1.0F,
                DRAVOLIOSurfaceVisualState.Normal,
                surfaceRole)
        End Function

        ''' <summary>
        ''' Clamps the strength level into 1–6; for example, 0 becomes 1 and 9 becomes 6.
        ''' </summary>
        Private Shared Function ClampLevel(value As Integer) As Integer
            If value < 1 Then
                Return 1
            End If

            If value > 6 Then
                Return 6
            End If

            Return value
        End Function

        ''' <summary>
        ''' Non-finite opacity falls back to fully opaque rather than 0, then the value is clamped
        ''' to 0–1; 1.3 becomes 1 and -0.2 becomes 0.
        ''' </summary>
        Private Shared Function Clamp01(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 1.0F
            End If

            If value < 0.0F Then
                Return 0.0F
            End If

            If value > 1.0F Then
                Return 1.0F
            End If

            Return value
        End Function

        ''' <summary>
        ''' Non-finite or negative radii become 0, which gives square corners; large radii are kept
        ''' and only limited against the rect size by RoundRect at draw time.
        ''' </summary>
        Private Shared Function SafeRadius(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
                Return 0.0F
            End If

            Return value
        End Function

        ''' <summary>
        ''' A positive theme-context DPI wins over the passed value, and whichever is chosen falls
        ''' back to 1 when zero, negative, NaN or infinite. A value of 2 with a theme Dpi of 1.5
        ''' gives 1.5. A value of 0 with no theme context gives 1.
        ''' </summary>
        Private Shared Function SafeDpi(value As Single, themeContext As Global.ZenleNor.Theming.JalriRexContext) As Single
            Dim result As Single = value
            If themeContext IsNot Nothing AndAlso themeContext.Dpi > 0.0F Then
                result = themeContext.Dpi
            End If

            If result <= 0.0F OrElse Single.IsNaN(result) OrElse Single.IsInfinity(result) Then
                Return 1.0F
            End If

            Return result
        End Function

    End Class
End Namespace
