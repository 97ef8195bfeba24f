Namespace ZenleNor.Rendering
    ''' <summary>
    ''' Holds the read-only colour snapshot for one header. Its default value has every colour at
    ''' zero.
    ''' </summary>
    Friend Structure DRAVOLIOSurfaceHeaderChromePlan
        ' =========================================================
        ' ДАННЫЕ ПРИНЯТОГО ТЕМНОГО МАНИФЕСТА
        ' =========================================================
        Friend ReadOnly HeaderTop As SkiaSharp.SKColor
        ''' <summary>
        ''' Each field is ReadOnly, so it can be set only inside this structure's constructor. A
        ''' different colour set needs a new plan, not an edit to an existing one.
        ''' </summary>
        Friend ReadOnly HeaderMid As SkiaSharp.SKColor
        Friend ReadOnly HeaderBottom As SkiaSharp.SKColor
        Friend ReadOnly HeaderSheen As SkiaSharp.SKColor
        Friend ReadOnly HeaderSeparator As SkiaSharp.SKColor
        ''' <summary>
        ''' The four text colours sit between the five header colours and the shadow colours. The
        ''' constructor takes them in the same order, as arguments six to nine.
        ''' </summary>
        Friend ReadOnly TextTitle As SkiaSharp.SKColor
        Friend ReadOnly TextSubtitle As SkiaSharp.SKColor
        Friend ReadOnly TextIcon As SkiaSharp.SKColor
        Friend ReadOnly TextAccent As SkiaSharp.SKColor
        ''' <summary>
        ''' No field is checked or derived from another. Each keeps exactly the SKColor it was
        ''' given, including a fully transparent zero colour.
        ''' </summary>
        Friend ReadOnly ShadowBase As SkiaSharp.SKColor
        Friend ReadOnly ShadowAmbient As SkiaSharp.SKColor
        Friend ReadOnly ShadowContact As SkiaSharp.SKColor
        Friend ReadOnly DividerLight As SkiaSharp.SKColor
        Friend ReadOnly DividerDark As SkiaSharp.SKColor
        ''' <summary>
        ''' SKColor is a value type, so the structure holds all fifteen colours directly. Copying
        ''' the plan copies every colour.
        ''' </summary>
        Friend ReadOnly Glow As SkiaSharp.SKColor

        ' Создает конечный снимок header-chrome поверхности на текущем кадре.
        Friend Sub New(
            headerTop As SkiaSharp.SKColor,
            headerMid As SkiaSharp.SKColor,
            headerBottom As SkiaSharp.SKColor,
            headerSheen As SkiaSharp.SKColor,
            headerSeparator As SkiaSharp.SKColor,
            textTitle As SkiaSharp.SKColor,
            textSubtitle As SkiaSharp.SKColor,
            textIcon As SkiaSharp.SKColor,
            textAccent As SkiaSharp.SKColor,
            shadowBase As SkiaSharp.SKColor,
            shadowAmbient As SkiaSharp.SKColor,
            shadowContact As SkiaSharp.SKColor,
            dividerLight As SkiaSharp.SKColor,
            dividerDark As SkiaSharp.SKColor,
            glow As SkiaSharp.SKColor)

            ' Arguments are passed by position, so reordering the parameters would silently swap
            ' colours without any compile error.
            Me.HeaderTop = headerTop
            ' Visual Basic does not require a structure constructor to assign every field. A field
            ' left out here would keep its zero default with no compiler warning.
            Me.HeaderMid = headerMid
            Me.HeaderBottom = headerBottom
            Me.HeaderSheen = headerSheen
            Me.HeaderSeparator = headerSeparator
            Me.TextTitle = textTitle
            Me.TextSubtitle = textSubtitle
            Me.TextIcon = textIcon
            Me.TextAccent = textAccent
            Me.ShadowBase = shadowBase
            Me.ShadowAmbient = shadowAmbient
            Me.ShadowContact = shadowContact
            Me.DividerLight = dividerLight
            Me.DividerDark = dividerDark
            ' No parameter is optional, so a call passing fewer than fifteen colours fails to
            ' compile rather than leaving Glow unset.
            Me.Glow = glow
        End Sub

    End Structure
End Namespace
