' Decides how each dropdown menu row looks from a snapshot of the menu state, and paints the row's
' highlight. ResolveRowState compares a row with the hover and open paths at its level to give an
' interaction state. The text and chevron color resolvers and DrawRowOverlay then turn that state
' into colors. Those colors come from the theme's interaction settings, scaled by per-state fill
' and ring strengths taken from the shared Menu visual resolver. DrawRowOverlay paints a vertical
' gradient body first and then a thin rim stroke on the same snapped rectangle with the same
' corner radii, so the two stay aligned. The class holds no fields, so every call depends only on
' its arguments.
Imports ZenleNor.Architecture
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp

Namespace ZenleNor.Components.DropDownMenu
    ''' <summary>
    ''' The class has no fields. The Friend instance members delegate to Shared private helpers, so
    ''' one instance can serve any number of menus and rows.
    ''' </summary>
    Friend NotInheritable Class DropDownMenuInteractionResolver

        ''' <summary>
        ''' Hover is checked before open, so a row that is both hovered and on the open path reports
        ''' Hovered. For example, with HoverPath {2} and OpenPath {2, 0}, row 2 at level 0 resolves
        ''' to Hovered, not Selected. A disabled menu returns Disabled before either path is read.
        ''' </summary>
        Friend Function ResolveRowState(ByVal m As DropDownMenuState,
                                ByVal level As Integer,
                                ByVal rowIndex As Integer) As MelneZaState

            'Arguments:
            'm -> menu state snapshot
            'level -> menu level
            'rowIndex -> row index

            'Returns:
            'interaction state of the row

            If m Is Nothing Then Return MelneZaState.None
            If Not m.Enabled Then Return MelneZaState.Disabled

            ' Both lookups return -1 when the level has no entry. A non-negative row index that
            ' matches neither path falls through to None.
            Dim hoverIdx As Integer = ResolveHoverIndex(m, level)
            Dim openIdx As Integer = ResolveOpenIndex(m, level)

            If rowIndex = hoverIdx Then Return MelneZaState.Hovered
            If rowIndex = openIdx Then Return MelneZaState.Selected
            Return MelneZaState.None

        End Function

        ''' <summary>
        ''' HoverPath holds one row index per menu level, indexed by level. A level outside
        ''' 0..Count-1, or a missing path, yields -1. For example, a path with two entries answers
        ''' levels 0 and 1, and level 2 gives -1.
        ''' </summary>
        Friend Function ResolveHoverIndex(ByVal m As DropDownMenuState,
                                  ByVal level As Integer) As Integer

            'Arguments:
            'm -> menu state snapshot
            'level -> menu level

            'Returns:
            'hovered row index for the requested level

            If m Is Nothing Then Return -1
            If m.HoverPath Is Nothing Then Return -1
            If level < 0 OrElse level >= m.HoverPath.Count Then Return -1

            Return m.HoverPath(level)

        End Function

        ''' <summary>
        ''' Mirrors ResolveHoverIndex over OpenPath. A level with no open submenu, or a missing
        ''' path, gives -1.
        ''' </summary>
        Friend Function ResolveOpenIndex(ByVal m As DropDownMenuState,
                                 ByVal level As Integer) As Integer

            'Arguments:
            'm -> menu state snapshot
            'level -> menu level

            'Returns:
            'open row index for the requested level

            If m Is Nothing Then Return -1
            If m.OpenPath Is Nothing Then Return -1
            If level < 0 OrElse level >= m.OpenPath.Count Then Return -1

            Return m.OpenPath(level)

        End Function

        ''' <summary>
        ''' Every state except None gets an overlay, Disabled included. Disabled rows may therefore
        ''' still receive a DisabledFill body and a faint rim in DrawRowOverlay.
        ''' </summary>
        Friend Function ShouldDrawRowOverlay(ByVal state As MelneZaState) As Boolean

            'Arguments:
            'state -> row interaction state

            'Returns:
            'true if overlay should be painted for the given state

            Return state <> MelneZaState.None

        End Function

        ''' <summary>
        ''' Starts from the theme's item text color and tints it toward the interaction ring color
        ''' by a per-state factor times the Menu ring strength. For example, Selected with a ring
        ''' strength of 0.5 mixes with a factor of 0.24 × 0.5 = 0.12. A disabled row or menu skips
        ''' the ring and is instead mixed with the semantic Disabled color at 0.42.
        ''' </summary>
        Friend Function ResolveTextColor(ByVal ctx As JalriRexContext,
                                 ByVal rowState As MelneZaState,
                                 ByVal menuEnabled As Boolean,
                                 ByVal menuTheme As IMASMenuTheme) As SKColor

            'Arguments:
            'ctx -> active theme context
            'rowState -> resolved row interaction state
            'menuEnabled -> boolean flag
            'menuTheme -> resolved menu theme

            'Returns:
            'resolved text color

            If ctx Is Nothing OrElse ctx.Theme Is Nothing OrElse menuTheme Is Nothing Then
                ' White is the fallback whenever the context, its theme or the menu theme is
                ' missing, because none of the theme colors below can then be read.
                Return SKColors.White
            End If

            ' A disabled menu starts from TextDisabled and is then mixed toward the Disabled
            ' semantic color below, so it is muted twice.
            Dim baseText As SKColor = If(menuEnabled, menuTheme.ItemText.Text, menuTheme.ItemText.TextDisabled)

            If rowState = MelneZaState.Disabled OrElse Not menuEnabled Then
                Return ColorMath.Mix(baseText,
            DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Semantics.Disabled,
            0.42F)
            End If

            Dim interaction As MenuInteractionColors = ResolveMenuInteractionColors(rowState, ctx.Theme)
            Dim ringStrength As Single = ResolveRingStrength(rowState)

            ' The None state gets a transparent ring from ResolveMenuInteractionColors, so it
            ' always keeps the base color here. Any state whose ring the theme turns off, or whose
            ' strength is zero, keeps it too.
            If interaction.Ring.Alpha = 0 OrElse ringStrength <= 0.0F Then
                Return baseText
            End If

            ' Selected tints most strongly (0.24), Pressed and Focused share 0.18, and Hovered is
            ' lightest (0.16), each multiplied by the ring strength.
            Select Case rowState
                Case MelneZaState.Hovered
                    Return ColorMath.Mix(baseText, interaction.Ring, 0.16F * ringStrength)

                Case MelneZaState.Selected
                    Return ColorMath.Mix(baseText, interaction.Ring, 0.24F * ringStrength)

                Case MelneZaState.Pressed
                    Return ColorMath.Mix(baseText, interaction.Ring, 0.18F * ringStrength)

                Case MelneZaState.Focused
                    Return ColorMath.Mix(baseText, interaction.Ring, 0.18F * ringStrength)

                Case Else
                    Return baseText
            End Select

        End Function

        ''' <summary>
        ''' Follows the same steps as ResolveTextColor, but for the submenu chevron and with
        ''' slightly stronger factors. Icon or IconMuted is the base, the disabled mix is 0.46, and
        ''' the state tints are 0.18, 0.28 and 0.2. This keeps the chevron a little more accented
        ''' than the row text for the same state.
        ''' </summary>
        Friend Function ResolveChevronColor(ByVal ctx As JalriRexContext,
                                    ByVal rowState As MelneZaState,
                                    ByVal menuEnabled As Boolean,
                                    ByVal menuTheme As IMASMenuTheme) As SKColor

            'Arguments:
            'ctx -> active theme context
            'rowState -> resolved row interaction state
            'menuEnabled -> boolean flag
            'menuTheme -> resolved menu theme

            'Returns:
            'resolved chevron color

            If ctx Is Nothing OrElse ctx.Theme Is Nothing OrElse menuTheme Is Nothing Then
                Return SKColors.White
            End If

            Dim baseIcon As SKColor = If(menuEnabled, menuTheme.ItemText.Icon, menuTheme.ItemText.IconMuted)

            If rowState = MelneZaState.Disabled OrElse Not menuEnabled Then
                Return ColorMath.Mix(baseIcon,
            DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Semantics.Disabled,
            0.46F)
            End If

            Dim interaction As MenuInteractionColors = ResolveMenuInteractionColors(rowState, ctx.Theme)
            Dim ringStrength As Single = ResolveRingStrength(rowState)

            If interaction.Ring.Alpha = 0 OrElse ringStrength <= 0.0F Then
                Return baseIcon
            End If

            Select Case rowState
                Case MelneZaState.Hovered
                    Return ColorMath.Mix(baseIcon, interaction.Ring, 0.18F * ringStrength)

                Case MelneZaState.Selected
                    Return ColorMath.Mix(baseIcon, interaction.Ring, 0.28F * ringStrength)

                Case MelneZaState.Pressed
                    Return ColorMath.Mix(baseIcon, interaction.Ring, 0.2F * ringStrength)

                Case MelneZaState.Focused
                    Return ColorMath.Mix(baseIcon, interaction.Ring, 0.2F * ringStrength)

                Case Else
                    Return baseIcon
            End Select

        End Function

        ''' <summary>
        ''' Pairs the body fill color with the rim color for one state. A transparent member means
        ''' the theme left that part off, and callers test Alpha = 0 to skip it.
        ''' </summary>
        Private Structure MenuInteractionColors
            Friend Fill As SKColor
            Friend Ring As SKColor
        End Structure

        ''' <summary>
        ''' isDisabled overrides the passed state, so a disabled row always paints with the Disabled
        ''' colors. Drawing stops early if the row is 2 px or less in either dimension, if both
        ''' interaction colors are transparent, or if the snapped rectangle collapses to 1 px or
        ''' less.
        ''' </summary>
        Friend Sub DrawRowOverlay(ByVal canvas As SKCanvas,
                          ByVal ctx As JalriRexContext,
                          ByVal dpi As Single,
                          ByVal r As SKRect,
                          ByVal panelCornerPx As Single,
                          ByVal isFirst As Boolean,
                          ByVal isLast As Boolean,
                          ByVal state As MelneZaState,
                          ByVal isDisabled As Boolean,
                          ByVal itemSurface As DRAVOLIOMenuItemSurfaceTheme)

            'Arguments:
            'canvas -> skia canvas
            'ctx -> active theme context
            'dpi -> device scale factor
            'r -> row rectangle
            'panelCornerPx -> panel corner radius
            'isFirst -> boolean flag
            'isLast -> boolean flag
            'state -> interaction state
            'isDisabled -> boolean flag
            'itemSurface -> resolved popup item surface

            'Returns:
            'nothing

            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If r.Width <= 2.0F OrElse r.Height <= 2.0F Then Return

            ' The dpi is normalized by PixelSnap.SafeDpi before it feeds the ring metrics here and
            ' the rim width in DrawMenuRowRim.
            dpi = PixelSnap.SafeDpi(dpi)

            Dim th As IMASAppTheme = ctx.Theme
            If th Is Nothing Then Return

            Dim resolvedState As MelneZaState =
                If(isDisabled, MelneZaState.Disabled, state)
            Dim interaction As MenuInteractionColors =
                ResolveMenuInteractionColors(resolvedState, th)

            Dim fillColor As SKColor = interaction.Fill
            Dim ringColor As SKColor = interaction.Ring

            If fillColor.Alpha = 0 AndAlso ringColor.Alpha = 0 Then Return

            Dim fillStrength As Single = ResolveFillStrength(resolvedState)
            Dim ringStrength As Single = ResolveRingStrength(resolvedState)

            ' The body and the rim both use baseR, the rectangle snapped with these dpi-based
            ' metrics, so the fill edge and the stroke line up.
            Dim geom As DRAVOLIOSurfaceInteractionRing.Metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim baseR As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(r, geom)

            If baseR.Width <= 1.0F OrElse baseR.Height <= 1.0F Then Return

            ' Shell radii for the overlay geometry. The performance hover layer does not
            ' paint a one-pixel inset ring here, so keeping this overlay pill-inset made
            ' fully saturated menu surfaces (most visible for disabled rows via DisabledFill)
            ' expose white corner gaps when compared to the shared hover shell.
            Dim shellTL As Single = If(isFirst, PixelSnap.SafeRadius(panelCornerPx), 0.0F)
            Dim shellTR As Single = If(isFirst, PixelSnap.SafeRadius(panelCornerPx), 0.0F)
            ' Bottom corners follow isLast in the same way that top corners follow isFirst. Middle
            ' rows stay square, and a single-row menu that passes both flags gets all four corners
            ' rounded to the panel radius.
            Dim shellBR As Single = If(isLast, PixelSnap.SafeRadius(panelCornerPx), 0.0F)
            Dim shellBL As Single = If(isLast, PixelSnap.SafeRadius(panelCornerPx), 0.0F)

            ' These stay transparent when the fill strength is zero or the fill color is off, and
            ' the gradient is then skipped so only the rim is drawn.
            Dim fillTop As SKColor = SKColors.Transparent
            Dim fillBottom As SKColor = SKColors.Transparent

            If fillStrength > 0.0F Then
                ResolveMenuRowBodyFill(itemSurface, th, resolvedState, fillColor, fillStrength, fillTop, fillBottom)
            End If

            If fillTop.Alpha > 0 OrElse fillBottom.Alpha > 0 Then
                ' A top-to-bottom gradient with three stops. The middle stop is the 0.52 mix of
                ' the top and bottom colors, placed at 0.52 of the height, so the blend is close
                ' to linear. Clamp tiling holds the end colors beyond the rectangle.
                Using sh As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(baseR.Left, baseR.Top),
                    New SKPoint(baseR.Left, baseR.Bottom),
                    New SKColor() {fillTop, ColorMath.Mix(fillTop, fillBottom, 0.52F), fillBottom},
                    New Single() {0.0F, 0.52F, 1.0F},
                    SKShaderTileMode.Clamp)

                    ' The shader supplies the color. The opaque white paint color leaves the
                    ' shader's alpha unchanged.
                    Using fillPaint As New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = sh,
                        .Color = SKColors.White,
                        .BlendMode = SKBlendMode.SrcOver
                    }
                        Using rr As New SKRoundRect()
                        ' SKRoundRect takes the radii in the order top-left, top-right,
                        ' bottom-right, bottom-left, matching the shell values computed above.
                        rr.SetRectRadii(baseR, New SKPoint() {New SKPoint(shellTL, shellTL),
                                        New SKPoint(shellTR, shellTR),
                                        New SKPoint(shellBR, shellBR),
                                        New SKPoint(shellBL, shellBL)})
                        canvas.DrawRoundRect(rr, fillPaint)
                        End Using

                    End Using

                End Using

            End If

            ' The rim is drawn after the body so its stroke sits on top of the gradient, using the
            ' same rectangle and radii.
            DrawMenuRowRim(canvas, dpi,
                           baseR,
                           shellTL, shellTR, shellBR, shellBL,
                           itemSurface,
                           resolvedState,
                           ringColor,
                           ringStrength)

        End Sub

        ''' <summary>
        ''' Both outputs are reset to transparent first, so any early return or unlisted state (such
        ''' as None) leaves nothing to paint. Each state mixes the interaction fill toward the theme
        ''' surface colors, and the mix factor shrinks as fillStrength grows. For example, Hovered
        ''' at strength 1 gives 0.18 − 0.08 = 0.10 for the top and 0.14 − 0.06 = 0.08 for the
        ''' bottom. A stronger state therefore stays closer to the fill color.
        ''' </summary>
        Private Shared Sub ResolveMenuRowBodyFill(ByVal itemSurface As DRAVOLIOMenuItemSurfaceTheme,
                                                  ByVal appTheme As IMASAppTheme,
                                                  ByVal state As MelneZaState,
                                                  ByVal fillColor As SKColor,
                                                  ByVal fillStrength As Single,
                                                  ByRef fillTop As SKColor,
                                                  ByRef fillBottom As SKColor)

            fillTop = SKColors.Transparent
            fillBottom = SKColors.Transparent

            If appTheme Is Nothing OrElse fillColor.Alpha = 0 Then Return

            Dim surfaceTop As SKColor =
                DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.SurfaceTop
            Dim surfaceMid As SKColor =
                DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.SurfaceMid
            Dim surfaceBot As SKColor =
                DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.SurfaceBot

            Select Case state
                Case MelneZaState.Hovered
                    fillTop = ColorMath.Mix(fillColor, surfaceTop, Clamp01(0.18F - fillStrength * 0.08F))
                    fillBottom = ColorMath.Mix(fillColor, surfaceMid, Clamp01(0.14F - fillStrength * 0.06F))

                    Return
                Case MelneZaState.Selected
                    fillTop = ColorMath.Mix(fillColor, surfaceTop, Clamp01(0.12F - fillStrength * 0.06F))
                    fillBottom = ColorMath.Mix(fillColor, surfaceMid, Clamp01(0.1F - fillStrength * 0.05F))

                    Return
                ' Pressed is the only state that uses the mid and bottom surface colors instead of
                ' top and mid, which gives a deeper gradient than the others.
                Case MelneZaState.Pressed
                    fillTop = ColorMath.Mix(fillColor, surfaceMid, Clamp01(0.2F - fillStrength * 0.05F))
                    fillBottom = ColorMath.Mix(fillColor, surfaceBot, Clamp01(0.18F - fillStrength * 0.05F))

                    Return
                Case MelneZaState.Focused
                    fillTop = ColorMath.Mix(fillColor, surfaceTop, Clamp01(0.16F - fillStrength * 0.07F))
                    fillBottom = ColorMath.Mix(fillColor, surfaceMid, Clamp01(0.13F - fillStrength * 0.05F))

                    Return
                Case MelneZaState.Disabled
                    fillTop = ColorMath.Mix(fillColor, surfaceTop, Clamp01(0.28F - fillStrength * 0.06F))
                    fillBottom = ColorMath.Mix(fillColor, surfaceMid, Clamp01(0.24F - fillStrength * 0.05F))
            End Select

        End Sub

        ''' <summary>
        ''' The rim color is the item border mixed toward the ring color by 0.56 × ringStrength,
        ''' clamped to 0..1. It is drawn at a low per-state alpha, for example Selected at strength
        ''' 1 gives 38 of 255. The stroke is inset by half its width so it falls inside baseR.
        ''' </summary>
        Private Shared Sub DrawMenuRowRim(ByVal canvas As SKCanvas,
                                  ByVal dpi As Single,
                                  ByVal baseR As SKRect,
                                  ByVal tl As Single,
                                  ByVal tr As Single,
                                  ByVal br As Single,
                                  ByVal bl As Single,
                                  ByVal itemSurface As DRAVOLIOMenuItemSurfaceTheme,
                                  ByVal state As MelneZaState,
                                  ByVal ringColor As SKColor,
                                  ByVal ringStrength As Single)

            If canvas Is Nothing Then Return
            If baseR.Width <= 1.0F OrElse baseR.Height <= 1.0F Then Return
            If ringStrength <= 0.0F OrElse ringColor.Alpha = 0 Then Return

            Dim rimColor As SKColor =
                ColorMath.Mix(itemSurface.Border, ringColor, Clamp01(0.56F * ringStrength))

            ' Only the five listed states draw a rim. None, or any other value, returns without
            ' painting.
            Dim alpha As Byte
            Select Case state
                Case MelneZaState.Hovered
                    alpha = ClampByte(CInt(28.0F * ringStrength))
                Case MelneZaState.Selected
                    alpha = ClampByte(CInt(38.0F * ringStrength))
                Case MelneZaState.Pressed
                    alpha = ClampByte(CInt(18.0F * ringStrength))
                Case MelneZaState.Focused
                    alpha = ClampByte(CInt(30.0F * ringStrength))
                Case MelneZaState.Disabled
                    alpha = ClampByte(CInt(14.0F * ringStrength))
                Case Else
                    Return
            End Select

            ' The width scales with dpi but never drops below one pixel. For example, dpi 2 gives
            ' 1.9 and dpi 1 gives 1.0.
            Dim rimWidth As Single = Math.Max(1.0F, 0.95F * dpi)

            Using rimPaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = False,
                .Style = SKPaintStyle.Stroke,
                .StrokeJoin = SKStrokeJoin.Round,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeWidth = rimWidth,
                .Color = rimColor.WithAlpha(alpha)
            }
                Using rr As New SKRoundRect()
                ' Insetting by half the stroke width keeps the whole stroke inside the snapped
                ' rectangle. The corner radii are passed through unchanged.
                rr.SetRectRadii(PixelSnap.InsetAll(baseR, rimWidth * 0.5F),
                                New SKPoint() {New SKPoint(tl, tl),
                                New SKPoint(tr, tr),
                                New SKPoint(br, br),
                                New SKPoint(bl, bl)})
                canvas.DrawRoundRect(rr, rimPaint)
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Reads the theme's per-state Fill and Ring toggles and copies a color only when its
        ''' toggle is on, so a theme can turn off either part on its own. Disabled always takes its
        ''' ring from the Disabled semantic color, whatever toggle the theme has. None, a missing
        ''' theme or missing interaction settings yield the transparent pair.
        ''' </summary>
        Private Shared Function ResolveMenuInteractionColors(
                ByVal st As MelneZaState,
                ByVal theme As IMASAppTheme) As MenuInteractionColors

            Dim empty As New MenuInteractionColors()
            empty.Fill = SKColors.Transparent
            empty.Ring = SKColors.Transparent

            If theme Is Nothing OrElse DRAVOLIOAppThemeContracts.Foundation(theme).Interaction Is Nothing Then
                Return empty
            End If

            Dim result As MenuInteractionColors = empty

            Select Case st
                Case MelneZaState.Hovered
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Hover.Fill.Enabled Then
                        result.Fill = DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Hover.Fill.Color
                    End If
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Hover.Ring.Enabled Then
                        result.Ring = DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Hover.Ring.Color
                    End If

                Case MelneZaState.Pressed
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Pressed.Fill.Enabled Then
                        result.Fill = DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Pressed.Fill.Color
                    End If
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Pressed.Ring.Enabled Then
                        result.Ring = DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Pressed.Ring.Color
                    End If

                Case MelneZaState.Selected
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Selected.Fill.Enabled Then
                        result.Fill = DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Selected.Fill.Color
                    End If
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Selected.Ring.Enabled Then
                        result.Ring = DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Selected.Ring.Color
                    End If

                Case MelneZaState.Focused
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Focused.Fill.Enabled Then
                        result.Fill = DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Focused.Fill.Color
                    End If
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Focused.Ring.Enabled Then
                        result.Ring = DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.Focused.Ring.Color
                    End If

                Case MelneZaState.Disabled
                    If DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.DisabledFill.Enabled Then
                        result.Fill = DRAVOLIOAppThemeContracts.Foundation(theme).Interaction.DisabledFill.Color
                    End If
                    result.Ring = DRAVOLIOAppThemeContracts.Foundation(theme).Semantics.Disabled

            End Select

            Return result
        End Function

        ''' <summary>
        ''' Both strengths come from the shared visual resolver under ControlKind.Menu, so this
        ''' class can only scale them, not redefine them per state.
        ''' </summary>
        Private Shared Function ResolveFillStrength(ByVal st As MelneZaState) As Single
            Return General.MelneZaStateVisualResolver.ResolveFillStrength(
        Values.CommonEnums.ControlKind.Menu, st)
        End Function

        Private Shared Function ResolveRingStrength(ByVal st As MelneZaState) As Single
            Return General.MelneZaStateVisualResolver.ResolveRingStrength(
        Values.CommonEnums.ControlKind.Menu, st)
        End Function

        ''' <summary>
        ''' NaN and infinities map to 0, so a bad strength turns a mix or alpha off instead of
        ''' spreading into the color math.
        ''' </summary>
        Private Shared Function Clamp01(ByVal v As Single) As Single

            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v

        End Function

        ''' <summary>
        ''' Keeps the value inside 0..255 before CByte, which would raise an overflow for integers
        ''' outside that range.
        ''' </summary>
        Private Shared Function ClampByte(ByVal v As Integer) As Byte

            If v < 0 Then Return 0
            If v > 255 Then Return 255
            Return CByte(v)

        End Function

    End Class

End Namespace
