' Holds the per-frame inputs for painting surface chrome: theme context, resolved theme profile,
' material id, pixel bounds, corner radius, strength levels, DPI, role and visual state. The
' constructor normalizes each value once, so readers such as DRAVOLIOSurfaceHeaderChromePlanner
' can use the properties without re-checking ranges. Fields are assigned only in the constructor
' and are exposed through read-only properties, so a context is not reassigned after it is built.
' When no theme profile is passed, one is resolved from the theme context, so SurfaceTheme is not
' Nothing after construction.
Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOSurfaceChromeContext
        ' =========================================================
        ' ПУБЛИЧНЫЕ КОНТЕЙНЕРЫ ДАННЫХ НА ТЕКУЩИЙ КАДР
        ' =========================================================
        Friend ReadOnly Property ThemeContext As ZenleNor.Theming.JalriRexContext
            Get
                Return _ThemeContext
            End Get
        End Property

        Friend ReadOnly Property SurfaceTheme As DRAVOLIOSurfaceThemeProfile
            Get
                Return _SurfaceTheme
            End Get
        End Property

        Friend ReadOnly Property MaterialId As String
            Get
                Return _MaterialId
            End Get
        End Property

        ''' <summary>
        ''' Both rectangles are stored unchanged. Only the radius, levels, DPI and material id are
        ''' normalized.
        ''' </summary>
        Friend ReadOnly Property BoundsPx As SkiaSharp.SKRect
            Get
                Return _BoundsPx
            End Get
        End Property

        Friend ReadOnly Property BaseBoundsPx As SkiaSharp.SKRect
            Get
                Return _BaseBoundsPx
            End Get
        End Property

        Friend ReadOnly Property CornerRadiusPx As Single
            Get
                Return _CornerRadiusPx
            End Get
        End Property

        ''' <summary>
        ''' Border and surface strength levels are kept in the range 1..6 by ClampLevel.
        ''' </summary>
        Friend ReadOnly Property BorderStrengthLevel As Integer
            Get
                Return _BorderStrengthLevel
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

        Friend ReadOnly Property SurfaceRole As DRAVOLIOSurfaceRole
            Get
                Return _SurfaceRole
            End Get
        End Property

        Friend ReadOnly Property VisualState As DRAVOLIOSurfaceVisualState
            Get
                Return _VisualState
            End Get
        End Property

        ' =========================================================
        ' ВНУТРЕННИЕ ДАННЫЕ
        ' =========================================================
        Private _ThemeContext As ZenleNor.Theming.JalriRexContext
        Private _SurfaceTheme As DRAVOLIOSurfaceThemeProfile
        Private _MaterialId As String
        Private _BoundsPx As SkiaSharp.SKRect
        Private _BaseBoundsPx As SkiaSharp.SKRect
        Private _CornerRadiusPx As Single
        Private _BorderStrengthLevel As Integer
        Private _SurfaceStrengthLevel As Integer
        Private _Dpi As Single
        Private _SurfaceRole As DRAVOLIOSurfaceRole
        Private _VisualState As DRAVOLIOSurfaceVisualState

        ' Создает конечный контекст данных текущего кадра хрома.
        Friend Sub New(
            themeContext As ZenleNor.Theming.JalriRexContext,
            surfaceTheme As DRAVOLIOSurfaceThemeProfile,
            materialId As String,
            boundsPx As SkiaSharp.SKRect,
            baseBoundsPx As SkiaSharp.SKRect,
            cornerRadiusPx As Single,
            borderStrengthLevel As Integer,
            surfaceStrengthLevel As Integer,
            dpi As Single,
            Optional surfaceRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Unknown,
            Optional visualState As DRAVOLIOSurfaceVisualState = DRAVOLIOSurfaceVisualState.Normal)

            _ThemeContext = themeContext
            ' If() calls the resolver only when no profile is passed. With a Nothing themeContext,
            ' the resolver falls back to its built-in frame and chrome values.
            _SurfaceTheme = If(surfaceTheme, DRAVOLIOSurfaceThemeProfileResolver.Resolve(themeContext))
            _MaterialId = NormalizeMaterialId(materialId)
            _BoundsPx = boundsPx
            _BaseBoundsPx = baseBoundsPx
            _CornerRadiusPx = SafeRadius(cornerRadiusPx)
            _BorderStrengthLevel = ClampLevel(borderStrengthLevel)
            _SurfaceStrengthLevel = ClampLevel(surfaceStrengthLevel)
            ' themeContext is passed so that a positive theme DPI overrides the dpi argument; see
            ' SafeDpi.
            _Dpi = SafeDpi(dpi, themeContext)
            _SurfaceRole = surfaceRole
            _VisualState = visualState
        End Sub

        ' =========================================================
        ' ВСПОМОГАТЕЛЬНЫЕ ЗАЩИТЫ ДАННЫХ
        ' =========================================================
        Private Shared Function NormalizeMaterialId(value As String) As String
            ' The shared material key normalizer is used, so ids compare the same way here and in
            ' DRAVOLIOSurfaceHeaderChromePlanner. An empty result becomes "auto", which the
            ' planner treats as "use chrome-profile header colors".
            Dim normalized As String = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
            If normalized.Length = 0 Then
                Return "auto"
            End If

            Return normalized
        End Function

        ''' <summary>
        ''' Clamps strength levels to 1..6. For example, 0 becomes 1 and 9 becomes 6.
        ''' </summary>
        Private Shared Function ClampLevel(value As Integer) As Integer
            If value < 1 Then Return 1
            If value > 6 Then Return 6
            Return value
        End Function

        Private Shared Function SafeRadius(value As Single) As Single
            ' NaN, infinite and negative radii become 0, so a stored radius is always finite and
            ' non-negative.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

        ''' <summary>
        ''' The theme context DPI is preferred over the argument whenever it is positive. For
        ''' example, value 2 with theme DPI 1.5 gives 1.5, and value 2 with theme DPI 0 gives 2.
        ''' </summary>
        Private Shared Function SafeDpi(value As Single, themeContext As ZenleNor.Theming.JalriRexContext) As Single
            Dim resolvedDpi As Single = value
            If themeContext IsNot Nothing AndAlso themeContext.Dpi > 0.0F Then
                resolvedDpi = themeContext.Dpi
            End If

            ' A non-positive, NaN or infinite result becomes 1.0. Examples are value -1 with no
            ' theme context, or an infinite theme DPI, which passes the > 0 test above. A NaN
            ' theme DPI fails that test, so the argument stays in place.
            If resolvedDpi <= 0.0F OrElse Single.IsNaN(resolvedDpi) OrElse Single.IsInfinity(resolvedDpi) Then
                Return 1.0F
            End If

            Return resolvedDpi
        End Function

    End Class
End Namespace
