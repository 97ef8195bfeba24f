' Holds one flat set of surface chrome colors and two integer strengths. All of them are passed to
' a single eighteen-argument constructor and are then readable only through the
' IMASSurfaceChromeTheme properties. Unlike the recipe-based themes, it takes no grouped
' structures: header, text, shadow, divider and glow values arrive as separate arguments. The
' constructor is the only place that normalizes anything. It passes both strengths through
' ClampStrength, so every instance reports values from 1 to 6, and it keeps the colors exactly as
' given.
Imports SkiaSharp

Namespace ZenleNor.Theming

    ''' <summary>
    ''' Sealed, and its fields are assigned only in the constructor, so an instance reports the same
    ''' values for its whole lifetime and can be shared by reference.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceChromeTheme
        Implements IMASSurfaceChromeTheme

        ''' <summary>
        ''' Every color parameter has the same SKColor type, so the compiler cannot catch two colors
        ''' passed in swapped positions; named arguments help keep them straight. The two Integer
        ''' strengths sit between shadowContact and dividerLight.
        ''' </summary>
        Friend Sub New(headerTop As SKColor,
                       headerMid As SKColor,
                       headerBottom As SKColor,
                       headerSheen As SKColor,
                       headerSeparator As SKColor,
                       textTitle As SKColor,
                       textSubtitle As SKColor,
                       textIcon As SKColor,
                       textDetail As SKColor,
                       textAccent As SKColor,
                       shadowBase As SKColor,
                       shadowAmbient As SKColor,
                       shadowContact As SKColor,
                       defaultBorderStrength As Integer,
                       defaultSurfaceStrength As Integer,
                       dividerLight As SKColor,
                       dividerDark As SKColor,
                       glow As SKColor)
            _HeaderTop = headerTop
            _HeaderMid = headerMid
            _HeaderBottom = headerBottom
            _HeaderSheen = headerSheen
            _HeaderSeparator = headerSeparator
            _TextTitle = textTitle
            _TextSubtitle = textSubtitle
            _TextIcon = textIcon
            _TextDetail = textDetail
            _TextAccent = textAccent
            _ShadowBase = shadowBase
            _ShadowAmbient = shadowAmbient
            _ShadowContact = shadowContact
            ' Clamped here rather than in the getters, so the stored field and every later read
            ' agree. For example, a caller passing 0 gets 1 back from DefaultBorderStrength.
            _DefaultBorderStrength = ClampStrength(defaultBorderStrength)
            _DefaultSurfaceStrength = ClampStrength(defaultSurfaceStrength)
            _DividerLight = dividerLight
            _DividerDark = dividerDark
            _Glow = glow
        End Sub

        ''' <summary>
        ''' Limits a strength to the closed range 1 to 6. For example, 0 or -3 becomes 1, 9 becomes
        ''' 6, and 4 is returned unchanged. It is Shared and reads no instance state, so it can run
        ''' while the constructor is still filling fields.
        ''' </summary>
        Private Shared Function ClampStrength(value As Integer) As Integer
            ' This comparison does no arithmetic, so Integer.MinValue and every other negative
            ' value resolve to 1 without any risk of overflow.
            If value < 1 Then
                Return 1
            End If
            If value > 6 Then
                Return 6
            End If
            Return value
        End Function

        ''' <summary>
        ''' Not declared ReadOnly, but nothing in the class writes these fields outside the
        ''' constructor.
        ''' </summary>
        Private _HeaderTop As SKColor
        Private _HeaderMid As SKColor
        Private _HeaderBottom As SKColor
        Private _HeaderSheen As SKColor
        Private _HeaderSeparator As SKColor
        Private _TextTitle As SKColor
        Private _TextSubtitle As SKColor
        Private _TextIcon As SKColor
        Private _TextDetail As SKColor
        Private _TextAccent As SKColor
        Private _ShadowBase As SKColor
        Private _ShadowAmbient As SKColor
        Private _ShadowContact As SKColor
        ''' <summary>
        ''' Holds the clamped value, never the raw constructor argument.
        ''' </summary>
        Private _DefaultBorderStrength As Integer
        Private _DefaultSurfaceStrength As Integer
        Private _DividerLight As SKColor
        Private _DividerDark As SKColor
        Private _Glow As SKColor

        Public ReadOnly Property HeaderTop As SKColor Implements IMASSurfaceChromeTheme.HeaderTop
            Get
                Return _HeaderTop
            End Get
        End Property

        Public ReadOnly Property HeaderMid As SKColor Implements IMASSurfaceChromeTheme.HeaderMid
            Get
                Return _HeaderMid
            End Get
        End Property

        Public ReadOnly Property HeaderBottom As SKColor Implements IMASSurfaceChromeTheme.HeaderBottom
            Get
                Return _HeaderBottom
            End Get
        End Property

        Public ReadOnly Property HeaderSheen As SKColor Implements IMASSurfaceChromeTheme.HeaderSheen
            Get
                Return _HeaderSheen
            End Get
        End Property

        Public ReadOnly Property HeaderSeparator As SKColor Implements IMASSurfaceChromeTheme.HeaderSeparator
            Get
                Return _HeaderSeparator
            End Get
        End Property

        Public ReadOnly Property TextTitle As SKColor Implements IMASSurfaceChromeTheme.TextTitle
            Get
                Return _TextTitle
            End Get
        End Property

        Public ReadOnly Property TextSubtitle As SKColor Implements IMASSurfaceChromeTheme.TextSubtitle
            Get
                Return _TextSubtitle
            End Get
        End Property

        Public ReadOnly Property TextIcon As SKColor Implements IMASSurfaceChromeTheme.TextIcon
            Get
                Return _TextIcon
            End Get
        End Property

        Public ReadOnly Property TextDetail As SKColor Implements IMASSurfaceChromeTheme.TextDetail
            Get
                Return _TextDetail
            End Get
        End Property

        Public ReadOnly Property TextAccent As SKColor Implements IMASSurfaceChromeTheme.TextAccent
            Get
                Return _TextAccent
            End Get
        End Property

        Public ReadOnly Property ShadowBase As SKColor Implements IMASSurfaceChromeTheme.ShadowBase
            Get
                Return _ShadowBase
            End Get
        End Property

        Public ReadOnly Property ShadowAmbient As SKColor Implements IMASSurfaceChromeTheme.ShadowAmbient
            Get
                Return _ShadowAmbient
            End Get
        End Property

        Public ReadOnly Property ShadowContact As SKColor Implements IMASSurfaceChromeTheme.ShadowContact
            Get
                Return _ShadowContact
            End Get
        End Property

        ''' <summary>
        ''' Always between 1 and 6 inclusive, because the constructor stored the clamped value.
        ''' </summary>
        Public ReadOnly Property DefaultBorderStrength As Integer Implements IMASSurfaceChromeTheme.DefaultBorderStrength
            Get
                Return _DefaultBorderStrength
            End Get
        End Property

        ''' <summary>
        ''' Carries the same 1-to-6 range as DefaultBorderStrength but is clamped independently, so
        ''' the two strengths need not match.
        ''' </summary>
        Public ReadOnly Property DefaultSurfaceStrength As Integer Implements IMASSurfaceChromeTheme.DefaultSurfaceStrength
            Get
                Return _DefaultSurfaceStrength
            End Get
        End Property

        Public ReadOnly Property DividerLight As SKColor Implements IMASSurfaceChromeTheme.DividerLight
            Get
                Return _DividerLight
            End Get
        End Property

        Public ReadOnly Property DividerDark As SKColor Implements IMASSurfaceChromeTheme.DividerDark
            Get
                Return _DividerDark
            End Get
        End Property

        Public ReadOnly Property Glow As SKColor Implements IMASSurfaceChromeTheme.Glow
            Get
                Return _Glow
            End Get
        End Property

    End Class

End Namespace
