' Decides how each drop-down menu row looks for its interaction state and paints its highlight
' with SkiaSharp. A row's state comes from the per-level hover and open paths in
' DropDownMenuState, with hover checked before open. That state selects fill and ring colours from
' the app theme's interaction settings, and strengths from InteractionStateVisuals for the Menu
' control kind. The same colour pair tints the row text and chevron and drives the overlay.
' DrawRowOverlay paints a vertical gradient body through ResolveMenuRowBodyFill, then calls
' DrawMenuRowRim whether or not a fill was painted.
Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.General
Imports JalriRex.Theming
Imports JalriRex.Values

Namespace JalriRex.Components.DropDownMenu

    ''' <summary>
    ''' Holds no fields and every method reads only its arguments, so one instance can serve any
    ''' number of menus.
    ''' </summary>
    Friend NotInheritable Class DropDownMenuInteractionResolver

        ''' <summary>
        ''' Returns Disabled for the whole menu when it is not enabled, before any path lookup.
        ''' Hover is tested before open, so a row that is both hovered and on the open path shows as
        ''' Hovered. Example: with HoverPath {2, 0} and OpenPath {2}, level 0 row 2 gives Hovered,
        ''' level 1 row 0 gives Hovered, and level 1 row 1 gives None because OpenPath has no level
        ''' 1 entry.
        ''' </summary>
        Public Function ResolveRowState(m As DropDownMenuState, level As Integer, rowIndex As Integer) As MelneZaState

            If m Is Nothing Then Return MelneZaState.None

            If Not m.Enabled Then Return MelneZaState.Disabled

            Dim hi As Integer = ResolveHoverIndex(m, level)
            Dim oi As Integer = ResolveOpenIndex(m, level)

            If rowIndex = hi Then Return MelneZaState.Hovered
            If rowIndex = oi Then Return MelneZaState.Selected

            Return MelneZaState.None

        End Function

        ''' <summary>
        ''' Entry n of HoverPath is the hovered row in the level-n panel; -1 means no hover at that
        ''' level, also returned for a missing state, a missing path or a level outside the list.
        ''' </summary>
        Public Function ResolveHoverIndex(m As DropDownMenuState, level As Integer) As Integer

            If m Is Nothing Then Return -1
            If m.HoverPath Is Nothing Then Return -1
            If level < 0 OrElse level >= m.HoverPath.Count Then Return -1

            Return m.HoverPath(level)

        End Function

        ''' <summary>
        ''' Same lookup as ResolveHoverIndex on OpenPath, whose entry n is the row whose submenu is
        ''' open at level n.
        ''' </summary>
        Public Function ResolveOpenIndex(m As DropDownMenuState, level As Integer) As Integer

            If m Is Nothing Then Return -1
            If m.OpenPath Is Nothing Then Return -1
            If level < 0 OrElse level >= m.OpenPath.Count Then Return -1

            Return m.OpenPath(level)

        End Function

        ''' <summary>
        ''' Every state except None gets an overlay, Disabled included, so disabled rows still
        ''' receive their own fill and rim.
        ''' </summary>
        Public Function ShouldDrawRowOverlay(state As MelneZaState) As Boolean

            Select Case state

                Case MelneZaState.None
                    Return False

                Case Else
                    Return True

            End Select

        End Function

        ''' <summary>
        ''' Starts from the enabled or disabled item text colour. A disabled row or menu is mixed
        ''' toward the theme's disabled semantic colour at 0.42 and skips ring tinting. Otherwise
        ''' the text is mixed toward the state's ring colour at a per-state factor times the menu
        ''' ring strength; at strength 1 that is 0.16 for Hovered, 0.24 for Selected and 0.18 for
        ''' Pressed and Focused. White is the fallback when any theme input is missing.
        ''' </summary>
        Friend Function ResolveTextColor(ctx As ThemeContext, rowState As MelneZaState, menuEnabled As Boolean, menuTheme As IMenuTheme) As SKColor

            If ctx Is Nothing OrElse ctx.Theme Is Nothing OrElse menuTheme Is Nothing Then
                Return SKColors.White
            End If

            Dim baseTextColor As SKColor = If(menuEnabled, menuTheme.ItemText.Text, menuTheme.ItemText.TextDisabled)

            If rowState = MelneZaState.Disabled OrElse Not menuEnabled Then
                Return ColorMath.Mix(baseTextColor, ctx.Theme.Semantics.Disabled, 0.42F)
            End If

            Dim colors = ResolveMenuInteractionColors(rowState, ctx.Theme)
            Dim ringPower As Single = ResolveRingStrength(rowState)

            ' No tint when the theme leaves this state's ring transparent or the strength table
            ' gives nothing for the state.
            If colors.Ring.Alpha = 0 OrElse ringPower <= 0F Then
                Return baseTextColor
            End If

            Select Case rowState

                Case MelneZaState.Hovered
                    Return ColorMath.Mix(baseTextColor, colors.Ring, 0.16F * ringPower)

                Case MelneZaState.Selected
                    Return ColorMath.Mix(baseTextColor, colors.Ring, 0.24F * ringPower)

                Case MelneZaState.Pressed
                    Return ColorMath.Mix(baseTextColor, colors.Ring, 0.18F * ringPower)

                Case MelneZaState.Focused
                    Return ColorMath.Mix(baseTextColor, colors.Ring, 0.18F * ringPower)

                Case Else
                    Return baseTextColor

            End Select

        End Function

        ''' <summary>
        ''' Same scheme as ResolveTextColor for the chevron, using icon colours and slightly
        ''' stronger factors: 0.46 toward the disabled colour, and 0.18, 0.28, 0.20 and 0.20 for
        ''' Hovered, Selected, Pressed and Focused.
        ''' </summary>
        Friend Function ResolveChevronColor(ctx As ThemeContext, rowState As MelneZaState, menuEnabled As Boolean, menuTheme As IMenuTheme) As SKColor

            If ctx Is Nothing OrElse ctx.Theme Is Nothing OrElse menuTheme Is Nothing Then
                Return SKColors.White
            End If

            Dim baseIconColor As SKColor = If(menuEnabled, menuTheme.ItemText.Icon, menuTheme.ItemText.IconMuted)

            If rowState = MelneZaState.Disabled OrElse Not menuEnabled Then
                Return ColorMath.Mix(baseIconColor, ctx.Theme.Semantics.Disabled, 0.46F)
            End If

            Dim colors = ResolveMenuInteractionColors(rowState, ctx.Theme)
            Dim ringPower As Single = ResolveRingStrength(rowState)

            If colors.Ring.Alpha = 0 OrElse ringPower <= 0F Then
                Return baseIconColor
            End If

            Select Case rowState

                Case MelneZaState.Hovered
                    Return ColorMath.Mix(baseIconColor, colors.Ring, 0.18F * ringPower)

                Case MelneZaState.Selected
                    Return ColorMath.Mix(baseIconColor, colors.Ring, 0.28F * ringPower)

                Case MelneZaState.Pressed
                    Return ColorMath.Mix(baseIconColor, colors.Ring, 0.2F * ringPower)

                Case MelneZaState.Focused
                    Return ColorMath.Mix(baseIconColor, colors.Ring, 0.2F * ringPower)

                Case Else
                    Return baseIconColor

            End Select

        End Function

        ''' <summary>
        ''' isDisabled overrides state, so a disabled item is drawn as Disabled whatever its hover.
        ''' Only the first row gets rounded top corners and only the last gets rounded bottom
        ''' corners, both from panelCornerPx, so the overlay follows the panel outline while inner
        ''' rows stay square.
        ''' </summary>
        Public Sub DrawRowOverlay(
            canvas As SKCanvas,
            ctx As ThemeContext,
            dpi As Single,
            r As SKRect,
            panelCornerPx As Single,
            isFirst As Boolean,
            isLast As Boolean,
            state As MelneZaState,
            isDisabled As Boolean,
            itemSurface As MenuItemSurfaceTheme
        )

            If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub

            ' Rows of 2 px or less in either dimension are skipped before any theme lookup.
            If r.Width <= 2F OrElse r.Height <= 2F Then Exit Sub

            dpi = PixelSnap.SafeDpi(dpi)

            Dim appTheme As IAppTheme = ctx.Theme
            If appTheme Is Nothing Then Exit Sub

            Dim resolvedState As MelneZaState = If(isDisabled, MelneZaState.Disabled, state)
            Dim colors = ResolveMenuInteractionColors(resolvedState, appTheme)
            ' Nothing to draw when the theme supplies neither a fill nor a ring for this state.
            If colors.Fill.Alpha = 0 AndAlso colors.Ring.Alpha = 0 Then Exit Sub

            Dim fillPower As Single = ResolveFillStrength(resolvedState)
            Dim ringPower As Single = ResolveRingStrength(resolvedState)

            ' SnapBaseRect aligns the row rectangle using these metrics; a snapped result of 1 px
            ' or less in either dimension is dropped.
            Dim m = SurfaceRing.GetMetrics(dpi, -1F, -1F, -1F, -1F)
            Dim baseR As SKRect = SurfaceRing.SnapBaseRect(r, m)
            If baseR.Width <= 1F OrElse baseR.Height <= 1F Then Exit Sub

            Dim tl As Single = If(isFirst, PixelSnap.SafeRadius(panelCornerPx), 0F)
            Dim tr As Single = If(isFirst, PixelSnap.SafeRadius(panelCornerPx), 0F)
            Dim bl As Single = If(isLast, PixelSnap.SafeRadius(panelCornerPx), 0F)
            Dim br As Single = If(isLast, PixelSnap.SafeRadius(panelCornerPx), 0F)

            Dim fillTop As SKColor = SKColors.Transparent
            Dim fillBottom As SKColor = SKColors.Transparent

            ' fillTop and fillBottom stay transparent unless the strength is positive and the
            ' state yields a body fill; both transparent skips the gradient entirely.
            If fillPower > 0F Then
                ResolveMenuRowBodyFill(itemSurface, appTheme, resolvedState, colors.Fill, fillPower, fillTop, fillBottom)
            End If

            If fillTop.Alpha > 0 OrElse fillBottom.Alpha > 0 Then
                ' Vertical gradient from row top to bottom with a middle stop at 0.52 whose colour
                ' is the 0.52 mix of the top and bottom colours.
                Using fillShader = SKShader.CreateLinearGradient(
                    New SKPoint(baseR.Left, baseR.Top),
                    New SKPoint(baseR.Left, baseR.Bottom),
                    New SKColor() {fillTop, ColorMath.Mix(fillTop, fillBottom, 0.52F), fillBottom},
                    New Single() {0.0F, 0.52F, 1.0F},
                    SKShaderTileMode.Clamp
                )

                    ' Color is opaque white so the shader's colours are drawn at their own
                    ' opacity.
                    Using fillPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = fillShader,
                    .Color = SKColors.White,
                    .BlendMode = SKBlendMode.SrcOver
                }

                        Dim fillRR As New SKRoundRect()
                        fillRR.SetRectRadii(baseR, New SKPoint() {
                        New SKPoint(tl, tl),
                        New SKPoint(tr, tr),
                        New SKPoint(bl, bl),
                        New SKPoint(br, br)
                    })

                        canvas.DrawRoundRect(fillRR, fillPaint)
                        fillRR.Dispose()
                    End Using
                End Using
            End If

            ' The rim runs its own strength and alpha checks, so it can appear on rows that got no
            ' fill.
            DrawMenuRowRim(canvas, dpi, baseR, tl, tr, bl, br, itemSurface, resolvedState, colors.Ring, ringPower)

        End Sub

        ''' <summary>
        ''' Strokes a thin outline whose colour moves from the item border toward the ring colour by
        ''' 0.56 times the strength, clamped to 0..1, at a small per-state alpha. Example: Hovered
        ''' at strength 0.5 gives a mix of 0.28 and alpha CInt(14.0) = 14; Selected at strength 1
        ''' gives alpha 38. States without a case, such as None, draw nothing.
        ''' </summary>
        Private Shared Sub DrawMenuRowRim(
            canvas As SKCanvas,
            dpi As Single,
            baseR As SKRect,
            tl As Single,
            tr As Single,
            br As Single,
            bl As Single,
            itemSurface As MenuItemSurfaceTheme,
            state As MelneZaState,
            ringColor As SKColor,
            ringStrength As Single
        )

            If canvas Is Nothing Then Exit Sub
            If baseR.Width <= 1F OrElse baseR.Height <= 1F Then Exit Sub
            If ringStrength <= 0F OrElse ringColor.Alpha = 0 Then Exit Sub

            Dim rimColor = ColorMath.Mix(itemSurface.Border, ringColor, Clamp01(0.56F * ringStrength))

            Dim alpha As Byte

            Select Case state

                Case MelneZaState.Hovered
                    alpha = ClampByte(CInt(28 * ringStrength))

                Case MelneZaState.Selected
                    alpha = ClampByte(CInt(38 * ringStrength))

                Case MelneZaState.Pressed
                    alpha = ClampByte(CInt(18 * ringStrength))

                Case MelneZaState.Focused
                    alpha = ClampByte(CInt(30 * ringStrength))

                Case MelneZaState.Disabled
                    alpha = ClampByte(CInt(14 * ringStrength))

                Case Else
                    Exit Sub

            End Select

            ' 0.95 px per dpi unit but never under 1 px; at dpi 2 the rim is 1.9 px wide.
            Dim rimWidth As Single = Math.Max(1F, 0.95F * dpi)

            Using rimPaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = False,
                .Style = SKPaintStyle.Stroke,
                .StrokeJoin = SKStrokeJoin.Round,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeWidth = rimWidth,
                .Color = rimColor.WithAlpha(alpha)
            }

                ' A stroke is centred on its path, so insetting by half the width keeps the whole
                ' rim inside baseR rather than spilling past the row edge.
                Dim inset As Single = rimWidth * 0.5F
                Dim rimRect As SKRect = PixelSnap.InsetAll(baseR, inset)

                Dim rimRR As New SKRoundRect()
                rimRR.SetRectRadii(rimRect, New SKPoint() {
                    New SKPoint(tl, tl),
                    New SKPoint(tr, tr),
                    New SKPoint(br, br),
                    New SKPoint(bl, bl)
                })

                canvas.DrawRoundRect(rimRR, rimPaint)
                rimRR.Dispose()
            End Using

        End Sub

        ''' <summary>
        ''' Produces top and bottom gradient colours by mixing the state's fill colour with the
        ''' theme surface colours. The outputs are reset to transparent first, so an early exit or
        ''' an unhandled state leaves the caller with no fill. Higher strength lowers the surface
        ''' share: Hovered at strength 1 uses 0.10 at the top and 0.08 at the bottom, and at
        ''' strength 0 uses 0.18 and 0.14. Pressed alone mixes with the mid and bottom surfaces
        ''' instead of the top and mid.
        ''' </summary>
        Private Shared Sub ResolveMenuRowBodyFill(
            itemSurface As MenuItemSurfaceTheme,
            appTheme As IAppTheme,
            state As MelneZaState,
            fillColor As SKColor,
            fillStrength As Single,
            ByRef fillTop As SKColor,
            ByRef fillBottom As SKColor
        )

            fillTop = SKColors.Transparent
            fillBottom = SKColors.Transparent

            If appTheme Is Nothing Then Exit Sub
            If fillColor.Alpha = 0 Then Exit Sub

            Dim surfaceTop As SKColor = appTheme.Surface.SurfaceTop
            Dim surfaceMid As SKColor = appTheme.Surface.SurfaceMid
            Dim surfaceBot As SKColor = appTheme.Surface.SurfaceBot

            Select Case state

                Case MelneZaState.Hovered
                    fillTop = ColorMath.Mix(fillColor, surfaceTop, Clamp01(0.18F - (fillStrength * 0.08F)))
                    fillBottom = ColorMath.Mix(fillColor, surfaceMid, Clamp01(0.14F - (fillStrength * 0.06F)))

                Case MelneZaState.Selected
                    fillTop = ColorMath.Mix(fillColor, surfaceTop, Clamp01(0.12F - (fillStrength * 0.06F)))
                    fillBottom = ColorMath.Mix(fillColor, surfaceMid, Clamp01(0.1F - (fillStrength * 0.05F)))

                Case MelneZaState.Pressed
                    fillTop = ColorMath.Mix(fillColor, surfaceMid, Clamp01(0.2F - (fillStrength * 0.05F)))
                    fillBottom = ColorMath.Mix(fillColor, surfaceBot, Clamp01(0.18F - (fillStrength * 0.05F)))

                Case MelneZaState.Focused
                    fillTop = ColorMath.Mix(fillColor, surfaceTop, Clamp01(0.16F - (fillStrength * 0.07F)))
                    fillBottom = ColorMath.Mix(fillColor, surfaceMid, Clamp01(0.13F - (fillStrength * 0.05F)))

                Case MelneZaState.Disabled
                    fillTop = ColorMath.Mix(fillColor, surfaceTop, Clamp01(0.28F - (fillStrength * 0.06F)))
                    fillBottom = ColorMath.Mix(fillColor, surfaceMid, Clamp01(0.24F - (fillStrength * 0.05F)))

                Case Else

            End Select

        End Sub

        ''' <summary>
        ''' Collects the theme fill and ring for a state, each only when its Enabled flag is set;
        ''' otherwise that member stays transparent, which the callers treat as nothing to draw. For
        ''' Disabled the ring is the disabled semantic colour with no flag check. None and any other
        ''' state return both transparent.
        ''' </summary>
        Private Shared Function ResolveMenuInteractionColors(
            st As MelneZaState,
            theme As IAppTheme
        ) As MenuInteractionColors

            Dim c As New MenuInteractionColors() With {
                .Fill = SKColors.Transparent,
                .Ring = SKColors.Transparent
            }

            If theme Is Nothing OrElse theme.Interaction Is Nothing Then Return c

            Select Case st

                Case MelneZaState.Hovered
                    If theme.Interaction.Hover.Fill.Enabled Then c.Fill = theme.Interaction.Hover.Fill.Color
                    If theme.Interaction.Hover.Ring.Enabled Then c.Ring = theme.Interaction.Hover.Ring.Color

                Case MelneZaState.Pressed
                    If theme.Interaction.Pressed.Fill.Enabled Then c.Fill = theme.Interaction.Pressed.Fill.Color
                    If theme.Interaction.Pressed.Ring.Enabled Then c.Ring = theme.Interaction.Pressed.Ring.Color

                Case MelneZaState.Selected
                    If theme.Interaction.Selected.Fill.Enabled Then c.Fill = theme.Interaction.Selected.Fill.Color
                    If theme.Interaction.Selected.Ring.Enabled Then c.Ring = theme.Interaction.Selected.Ring.Color

                Case MelneZaState.Focused
                    If theme.Interaction.Focused.Fill.Enabled Then c.Fill = theme.Interaction.Focused.Fill.Color
                    If theme.Interaction.Focused.Ring.Enabled Then c.Ring = theme.Interaction.Focused.Ring.Color

                Case MelneZaState.Disabled
                    If theme.Interaction.DisabledFill.Enabled Then c.Fill = theme.Interaction.DisabledFill.Color
                    c.Ring = theme.Semantics.Disabled

                Case Else

            End Select

            Return c

        End Function

        ''' <summary>
        ''' Both strengths come from the shared InteractionStateVisuals table keyed by the Menu
        ''' control kind.
        ''' </summary>
        Private Shared Function ResolveFillStrength(st As MelneZaState) As Single
            Return General.InteractionStateVisuals.ResolveFillStrength(CommonEnums.ControlKind.Menu, st)
        End Function

        Private Shared Function ResolveRingStrength(st As MelneZaState) As Single
            Return General.InteractionStateVisuals.ResolveRingStrength(CommonEnums.ControlKind.Menu, st)
        End Function

        ''' <summary>
        ''' NaN and both infinities map to 0, not 1, so a bad value turns an effect off instead of
        ''' saturating it.
        ''' </summary>
        Private Shared Function Clamp01(v As Single) As Single

            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0F
            If v < 0F Then Return 0F
            If v > 1F Then Return 1F
            Return v

        End Function

        ''' <summary>
        ''' Keeps the alpha products within 0..255 before CByte, which raises an overflow outside
        ''' that range.
        ''' </summary>
        Private Shared Function ClampByte(v As Integer) As Byte
            If v < 0 Then Return 0
            If v > 255 Then Return 255
            Return CByte(v)
        End Function

        ''' <summary>
        ''' Fill and ring colours for one state; a transparent member means that part is not drawn.
        ''' </summary>
        Private Structure MenuInteractionColors

            Dim Fill As SKColor
            Dim Ring As SKColor

        End Structure

    End Class

End Namespace
