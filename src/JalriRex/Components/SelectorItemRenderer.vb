' Paints a scrollable list of selectable chips, one per entry in the owner's Items, onto a
' SkiaSharp canvas, and answers hit tests by deferring to SelectorItemLayout. RenderList gathers
' the theme values into one render environment, draws every chip's shadow first, then clips to the
' list rectangle and draws each chip. Each chip is drawn as its surface, then a right-anchored
' count badge with a divider, then an outlined icon, then a centred label, all clipped to the
' chip's rounded rectangle. Selection, press and hover indexes on the owner pick a single state
' per chip, and that state tunes the alpha and colour mix of every layer.
Option Strict On
Option Explicit On

Imports System.Runtime.CompilerServices
Imports SkiaSharp
Imports JalriRex
Imports JalriRex.Rendering
Imports JalriRex.TextRendering
Imports JalriRex.Values
Imports JalriRex.Values.Typography
Imports JalriRex.Icons
Imports JalriRex.General
Imports JalriRex.Theming
Imports JalriRex.Diagnostics
Imports JalriRex.Architecture

Namespace JalriRex.Components

''' <summary>
''' Holds its own paints and shadow painter, so the owner must call Dispose; after that every entry
''' point returns early and draws nothing.
''' </summary>
Friend NotInheritable Class SelectorItemRenderer
    Implements IDisposable

#Region "ContractScope"
    ' Layer responsibility:
    '   Surface and separator.  Shadow delegated to SurfaceShadowPainter.
    '   Badge (count box).
    '   Icon (outline).
    '   Text (centered with clip).
    ' Fingerprint / cache participation:
    '   No local cache.
#End Region

#Region "Fields"
    ''' <summary>
    ''' Shared primitives painter supplied by the caller; it is also passed to the state renderer so
    ''' both draw through the same painter.
    ''' </summary>
    Private ReadOnly _p As SurfacePrimitivesPainter
    ''' <summary>
    ''' Owned here and handed to _chipState as well, so chip state drawing and the shadow pass use
    ''' one shadow painter instance.
    ''' </summary>
    Private ReadOnly _shadow As New SurfaceShadowPainter()
    ''' <summary>
    ''' Resolves per-state surface, text, icon and badge-text colours and draws the chip surface; it
    ''' is built once in the constructor from _p and _shadow.
    ''' </summary>
    Private ReadOnly _chipState As SelectorItemStateRenderer
    Private _disposed As Boolean

    Private ReadOnly _glyphFill As New SKPaint() With {
    .IsAntialias = True,
    .IsDither = True,
    .Style = SKPaintStyle.Fill
}
    ''' <summary>
    ''' Reused for the final stroke pass of every icon, so DrawIcon sets its colour, width, caps and
    ''' shader on each call before drawing.
    ''' </summary>
    Private ReadOnly _glyphStroke As New SKPaint() With {
    .IsAntialias = True,
    .IsDither = True,
    .Style = SKPaintStyle.Stroke
}

    ''' <summary>
    ''' Resolved once for the type and shared by all instances; it feeds both the shadow call and
    ''' the chip corner radius.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(JalriRex.Controls.SelectorItemControl))
    ''' <summary>
    ''' Render scope created once per type and listing the five layers that RenderList checks for
    ''' before drawing.
    ''' </summary>
    Private Shared ReadOnly _scope As DRAVOLIOContractRenderScope = DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of Controls.SelectorItemControl)(
        "SelectorItemRenderer",
        _contract,
        DRAVOLIORenderLayer.Surface,
        DRAVOLIORenderLayer.Shadow,
        DRAVOLIORenderLayer.Text,
        DRAVOLIORenderLayer.Hover,
        DRAVOLIORenderLayer.Pressed)
#End Region

#Region "Badge Constants"

    ''' <summary>
    ''' Badge width floor in unscaled pixels; DrawBadge multiplies it by the DPI scale.
    ''' </summary>
    Private Const BadgeMinWidthPx As Single = 48.0!
    Private Const BadgeWidthFactor As Single = 1.1!
    Private Const BadgeDividerInsetFactor As Single = 0.18!

    Private Const IconFillAlpha As Byte = 235
    Private Const IconStrokeAlpha As Byte = 90
    Private Const IconStrokeWidthFactor As Single = 0.095!
    Private Const IconStrokeMinPx As Single = 1.0!

#End Region

    ''' <summary>
    ''' Throws on a null painter so that later drawing can use _p and _chipState without null
    ''' checks.
    ''' </summary>
    Public Sub New(primitives As SurfacePrimitivesPainter)
        If primitives Is Nothing Then
            Throw New ArgumentNullException(NameOf(primitives))
        End If

        _p = primitives
        _chipState = New SelectorItemStateRenderer(_p, _shadow)
    End Sub

#Region "Lifetime"

    ''' <summary>
    ''' The flag is set first so a second call returns at once. Each paint is disposed in its own
    ''' Try, so a failure on one still lets the others be released.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        Try : _shadow.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex) : End Try
        Try : _glyphFill.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex) : End Try
        Try : _glyphStroke.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex) : End Try
    End Sub

#End Region

#Region "Public Rendering Entry"

    ''' <summary>
    ''' Entry point for one frame of the list. It exits without drawing on disposal, null inputs, an
    ''' empty list rectangle, an empty item collection or an incomplete theme.
    ''' </summary>
    Friend Sub RenderList(canvas As SKCanvas,
                          ctx As ThemeContext,
                          lay As SelectorItemLayout.Metrics,
                          owner As SelectorItem,
                          scrollOffset As Single,
                          contentShiftX As Single,
                          needScroll As Boolean)

        If _disposed Then Return
        If canvas Is Nothing OrElse ctx Is Nothing OrElse owner Is Nothing Then Return
        If lay.ListR.IsEmpty Then Return
        _scope.RequireAnyLayer(
            DRAVOLIORenderLayer.Surface,
            DRAVOLIORenderLayer.Shadow,
            DRAVOLIORenderLayer.Text,
            DRAVOLIORenderLayer.Hover,
            DRAVOLIORenderLayer.Pressed)

        Dim count As Integer = owner.Items.Count
        If count <= 0 Then Return

        Dim env As New SelectorItemRenderEnv()
        If Not TryBuildEnv(ctx, env) Then Return

        ' Shadows are drawn before the clip is set and before any chip, so they are limited only
        ' by the canvas's existing clip, and later chips paint over neighbouring shadows.
        DrawItemShadows(canvas, lay, owner, count, scrollOffset, contentShiftX, needScroll, env)

        ' Save and RestoreToCount in Finally drop the list clip even when item drawing throws, so
        ' the caller's canvas state is left as it was.
        Dim save = canvas.Save()
        Try
            canvas.ClipRect(lay.ListR, SKClipOperation.Intersect, True)
            DrawItems(canvas, ctx, lay, owner, count, scrollOffset, contentShiftX, needScroll, env)
        Finally
            canvas.RestoreToCount(save)
        End Try
    End Sub

#End Region

#Region "Parts API"

    ''' <summary>
    ''' Returns the item index under a point, or -1 once disposed; the geometry comes from the same
    ''' layout helper that positions chips when drawing.
    ''' </summary>
    Friend Function HitIndex(lay As SelectorItemLayout.Metrics,
                             ptPx As SKPoint,
                             scrollOffset As Single,
                             count As Integer,
                             needScroll As Boolean) As Integer

        If _disposed Then Return -1
        Return SelectorItemLayout.HitCategoryIndex(lay, ptPx, scrollOffset, count, needScroll)
    End Function

#End Region

#Region "Environment"

    ''' <summary>
    ''' Fills env with the scaled DPI, ring metrics and the SelectorItem and Surface theme sections.
    ''' It returns False when the theme, its SelectorItem section or its Surface is missing, and
    ''' RenderList then draws nothing.
    ''' </summary>
    Private Function TryBuildEnv(ctx As ThemeContext,
                                 ByRef env As SelectorItemRenderEnv) As Boolean

        Dim th = ctx.Theme
        If th Is Nothing Then Return False

        Dim selI = th.SelectorItem
        If selI Is Nothing Then Return False
        If th.Surface Is Nothing Then Return False

        ' SafeDpi sanitises the context DPI before it scales every pixel constant below.
        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        Dim it = selI

        env.Dpi = dpi
        env.RingMetrics = SurfaceRing.GetMetrics(dpi)
        env.Core = it.Core
        env.Chip = it.Chip
        env.Badge = it.Badge
        env.Surface = th.Surface
        env.AppTheme = th

        Return True
    End Function

#End Region

#Region "Draw Items (Per Item)"

    ''' <summary>
    ''' Uses the same raw-rect and snapped-rect rules as DrawSingleItem, so each shadow matches its
    ''' chip's final bounds.
    ''' </summary>
    Private Sub DrawItemShadows(canvas As SKCanvas,
                                lay As SelectorItemLayout.Metrics,
                                owner As SelectorItem,
                                count As Integer,
                                scrollOffset As Single,
                                contentShiftX As Single,
                                needScroll As Boolean,
                                env As SelectorItemRenderEnv)

        For i As Integer = 0 To count - 1
            ' A Nothing entry has no chip surface, so it gets no shadow either.
            If owner.Items(i) Is Nothing Then Continue For
            ' An empty raw rect means the layout placed no chip at this index.
            Dim rawR = GetItemRawRect(lay, i, scrollOffset, contentShiftX, needScroll)
            If rawR.IsEmpty Then Continue For

            Dim baseR = SurfaceRing.SnapBaseRect(rawR, env.RingMetrics)
            ' Rectangles one pixel or less on either side are skipped rather than drawn as
            ' slivers.
            If baseR.Width <= 1 OrElse baseR.Height <= 1 Then Continue For
            _shadow.DrawLayeredShadow(canvas, baseR, _contract, env.Dpi, env.Surface)
        Next
    End Sub

    ''' <summary>
    ''' Null entries are skipped, so a gap in Items leaves an empty slot at that index instead of
    ''' shifting later chips.
    ''' </summary>
    Private Sub DrawItems(canvas As SKCanvas,
                           ctx As ThemeContext,
                           lay As SelectorItemLayout.Metrics,
                           owner As SelectorItem,
                           count As Integer,
                           scrollOffset As Single,
                           contentShiftX As Single,
                           needScroll As Boolean,
                           env As SelectorItemRenderEnv)

        For i As Integer = 0 To count - 1
            Dim it = owner.Items(i)
            If it Is Nothing Then Continue For

            DrawSingleItem(canvas, ctx, lay, owner, it, i, scrollOffset, contentShiftX, needScroll, env)
        Next
    End Sub

    ''' <summary>
    ''' Draws one chip in a fixed order: surface, then badge, icon and label inside a rounded clip.
    ''' The badge comes first because the label rectangle needs both the badge and icon rectangles.
    ''' </summary>
    Private Sub DrawSingleItem(canvas As SKCanvas,
                                ctx As ThemeContext,
                                lay As SelectorItemLayout.Metrics,
                                owner As SelectorItem,
                                it As SelectorItem.NavItem,
                                index As Integer,
                                scrollOffset As Single,
                                contentShiftX As Single,
                                needScroll As Boolean,
                                env As SelectorItemRenderEnv)

        Dim rawR As SKRect = GetItemRawRect(lay, index, scrollOffset, contentShiftX, needScroll)

        If rawR.IsEmpty Then Return
        Dim baseR As SKRect = SurfaceRing.SnapBaseRect(rawR, env.RingMetrics)
        If baseR.Width <= 1 OrElse baseR.Height <= 1 Then Return
        Dim radiusPx As Single = ResolveChipRadius(baseR, env.Dpi)

        Dim st As MelneZaState = ResolveItemState(owner, index)

        DrawChipSurface(canvas, lay, baseR, radiusPx, st, env)

        SurfacePrimitivesPainter.WithClipRoundRect(canvas, baseR, radiusPx, Sub()
                                                                                Dim lblCol As SKColor = _chipState.ResolveItemTextColor(st, env)
                                                                                Dim iconCol As SKColor = _chipState.ResolveItemIconColor(st, env)

                                                                                Dim badgeR As SKRect = DrawBadge(canvas, ctx, lay, baseR, it, st, env)
                                                                                ' An empty badge rect, for example when no
                                                                                ' typography paint is available, ends the chip here,
                                                                                ' so neither icon nor label is drawn.
                                                                                If badgeR.IsEmpty Then Return

                                                                                Dim iconR As SKRect = DrawIcon(canvas, lay, baseR, it, iconCol, st, env)
                                                                                ' A degenerate icon rect likewise skips the label,
                                                                                ' whose centring depends on the icon's right edge.
                                                                                If iconR.IsEmpty Then Return

                                                                                DrawLabel(canvas, ctx, lay, baseR, iconR, badgeR, it.Label, lblCol, st, env)
                                                                            End Sub)
    End Sub

    ''' <summary>
    ''' Single source of chip geometry for both the shadow pass and the item pass.
    ''' </summary>
    Private Function GetItemRawRect(lay As SelectorItemLayout.Metrics,
                                    index As Integer,
                                    scrollOffset As Single,
                                    contentShiftX As Single,
                                    needScroll As Boolean) As SKRect

        Return SelectorItemLayout.ComputeCategoryRawRect(lay, index, scrollOffset, contentShiftX, needScroll)
    End Function

#End Region

#Region "Geometry Resolution"

    ''' <summary>
    ''' The contract radius for this rectangle and DPI is passed through PixelSnap.SafeRadius before
    ''' use.
    ''' </summary>
    Private Shared Function ResolveChipRadius(baseR As SKRect, dpi As Single) As Single
        Return PixelSnap.SafeRadius(DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, baseR, dpi))
    End Function

#End Region

#Region "State Resolution"

    ''' <summary>
    ''' Priority is Selected, then Pressed, then Hovered. If the selected index is also hovered, the
    ''' chip reports Selected, so hover never overrides selection.
    ''' </summary>
    Private Shared Function ResolveItemState(owner As SelectorItem, index As Integer) As MelneZaState
        Dim isSel As Boolean = (index = owner.SelectedIndex)
        Dim isHov As Boolean = (index = owner.HoverIndex)
        Dim isPr As Boolean = (index = owner.PressedIndex)

        If isSel Then Return MelneZaState.Selected
        If isPr Then Return MelneZaState.Pressed
        If isHov Then Return MelneZaState.Hovered
        Return MelneZaState.None
    End Function

#End Region

#Region "Chip Surface"

    Private Sub DrawChipSurface(canvas As SKCanvas,
                                 lay As SelectorItemLayout.Metrics,
                                 baseR As SKRect,
                                 radiusPx As Single,
                                 st As MelneZaState,
                                 env As SelectorItemRenderEnv)

        _chipState.DrawSurface(canvas, lay, baseR, radiusPx, st, env)
    End Sub

#End Region

#Region "Badge"

    ''' <summary>
    ''' Measures the count with the Body style, sizes the badge, draws its back and divider, and
    ''' then draws the count text. It returns the badge rect, or Empty when no paint or no usable
    ''' rect is available.
    ''' </summary>
    Private Function DrawBadge(canvas As SKCanvas,
                                ctx As ThemeContext,
                                lay As SelectorItemLayout.Metrics,
                                baseR As SKRect,
                                it As SelectorItem.NavItem,
                                st As MelneZaState,
                                env As SelectorItemRenderEnv) As SKRect

        ' Negative counts are clamped, so they show as "0".
        Dim countText As String = Math.Max(0, it.Count).ToString()
        Dim payW As SKPaint = ctx.Typography?.GetPaint(JalriRex.Values.Typography.TextStyle.Body, env.Badge.TextColor)
        If payW Is Nothing Then Return SKRect.Empty
        Dim countW As Single = JalriRex.TextRendering.DRAVOLIOShapedText.MeasureWidth(countText, payW)
        Dim frameExtra As Single = 12.0F * env.Dpi
        ' Example: at DPI 1 with a text width of 20, (20 + 12) * 1.1 = 35.2, below the 48 floor,
        ' so the width is 48. At DPI 2 with a text width of 60, (60 + 24) * 1.1 = 92.4, which
        ' still loses to 96.
        Dim badgeW As Single = Math.Max(BadgeMinWidthPx * env.Dpi, (countW + frameExtra) * BadgeWidthFactor)
        badgeW = PixelSnap.SnapHalf(badgeW)

        ' The badge spans the chip's full height and is anchored to its right edge.
        Dim badgeR As New SKRect(
            baseR.Right - badgeW,
            baseR.Top,
            baseR.Right,
            baseR.Bottom)
        badgeR = SurfaceRing.SnapBaseRect(badgeR, env.RingMetrics)
        If badgeR.Width <= 1 OrElse badgeR.Height <= 1 Then Return SKRect.Empty

        DrawBadgeBack(canvas, badgeR, baseR, st, env)

        DrawBadgeDivider(canvas, lay, baseR, badgeR, st, env)

        Dim badgeTextCol As SKColor = _chipState.ResolveBadgeTextColor(st, env)

        ' Only a selected chip gets an extra halo pass, drawn under the main count text.
        If st = MelneZaState.Selected Then
            Dim halo As SKColor = ColorMath.WithAlpha(SKColor.Parse("#F4F8FD"), 72.0F)
            TypographyTextPrimitives.DrawSingleLineText(
                canvas, ctx, countText, badgeR, env.Dpi, TextStyle.Body, halo, TypographyTextPrimitives.TextAlign.Center,
                True, halo, 0.0F, halo.Alpha, 0, 0.75F, Nothing, Nothing)
        End If

        TypographyTextPrimitives.DrawSingleLineText(
            canvas, ctx, countText, badgeR, env.Dpi, TextStyle.Body, badgeTextCol, TypographyTextPrimitives.TextAlign.Center,
            False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)

        Return badgeR
    End Function

    ''' <summary>
    ''' Tints the badge background toward a brand or surface colour by state, then fills an inset
    ''' rounded rect at a low state-dependent alpha.
    ''' </summary>
    Private Sub DrawBadgeBack(canvas As SKCanvas, badgeR As SKRect, baseR As SKRect, st As MelneZaState, env As SelectorItemRenderEnv)

        Dim bg As SKColor = env.Badge.BackColor

        Select Case st
            Case MelneZaState.Hovered
                bg = ColorMath.Mix(bg, env.AppTheme.Brand.BrandHighlight, 0.1F)
            Case MelneZaState.Selected
                bg = ColorMath.Mix(bg, env.AppTheme.Brand.BrandPrimarySoft, BadgeDividerInsetFactor)
            Case MelneZaState.Pressed
                bg = ColorMath.Mix(bg, env.Surface.SurfaceBot, 0.1F)
        End Select

        Dim alpha As Byte = 0

        Select Case st
            Case MelneZaState.None
                alpha = 14
            Case MelneZaState.Hovered
                alpha = 24
            Case MelneZaState.Pressed
                alpha = 18
            Case MelneZaState.Selected
                alpha = 34
        End Select

        ' A state outside the four listed leaves alpha at zero, and no fill is drawn.
        If alpha = 0 Then Return

        ' The inset is two pixels scaled by DPI, but never less than two device pixels.
        Dim insetX As Single = Math.Max(2.0F * env.Dpi, 2.0F)
        Dim insetY As Single = Math.Max(2.0F * env.Dpi, 2.0F)
        Dim fillR As SKRect = badgeR
        fillR.Inflate(-insetX, -insetY)
        If fillR.Width <= 2 OrElse fillR.Height <= 2 Then Return

        ' Example: with a 40-pixel chip and 2-pixel insets, the fill is 36 high, so the radius is
        ' min(18, 12.8) = 12.8.
        Dim rr As Single = Math.Max(0.0F, Math.Min(fillR.Height / 2.0F, baseR.Height * 0.32F))

        Using p = New SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Fill,
        .Color = ColorMath.WithAlpha(bg, alpha)
    }
            canvas.DrawRoundRect(fillR, rr, rr, p)
        End Using
    End Sub

#End Region

#Region "Badge Divider"


    ''' <summary>
    ''' Draws a short vertical hairline at the badge's left edge, with an alpha that rises from 30
    ''' at rest to 58 when selected.
    ''' </summary>
    Private Sub DrawBadgeDivider(canvas As SKCanvas,
                                 lay As SelectorItemLayout.Metrics,
                                 baseR As SKRect,
                                 badgeR As SKRect,
                                 st As MelneZaState,
                                 env As SelectorItemRenderEnv)

        ' A layout hairline thinner than one pixel is raised to one pixel.
        Dim dividerWidthPx As Single = Math.Max(1.0F, lay.HairW)

        Dim dvColBase As SKColor = ColorMath.Mix(env.Core.Hairline,
                                                 env.AppTheme.Brand.BrandHighlight,
                                                 0.22F)

        Dim alpha As Byte

        Select Case st
            Case MelneZaState.Hovered
                alpha = 42
            Case MelneZaState.Selected
                alpha = 58
            Case MelneZaState.Pressed
                alpha = 36
            Case Else
                alpha = 30
        End Select

        ' Antialiasing is off, and the X position is snapped via SnapHalf, keeping the hairline
        ' crisp.
        Using divPaint = New SKPaint() With {
        .IsAntialias = False,
        .IsDither = False,
        .Style = SKPaintStyle.Stroke,
        .StrokeCap = SKStrokeCap.Butt,
        .StrokeJoin = SKStrokeJoin.Miter,
        .StrokeWidth = dividerWidthPx,
        .Shader = Nothing,
        .Color = dvColBase.WithAlpha(alpha)
    }
            Dim lineX As Single = PixelSnap.SnapHalf(badgeR.Left)
            Dim inset As Single = baseR.Height * BadgeDividerInsetFactor
            inset = Math.Max(inset, 6.0F * env.Dpi)
            ' Example: for a 40-pixel chip at DPI 1, 7.2 beats the 6 floor and stays under the 9.6
            ' cap. For a 20-pixel chip, 3.6 rises to 6, then the 0.24 cap lowers it to 4.8, so the
            ' cap wins over the floor.
            inset = Math.Min(inset, baseR.Height * 0.24F)
            canvas.DrawLine(
            lineX,
            PixelSnap.SnapHalf(baseR.Top + inset),
            lineX,
            PixelSnap.SnapHalf(baseR.Bottom - inset),
            divPaint)
        End Using
    End Sub

#End Region

#Region "Icon"

    ''' <summary>
    ''' Any glyph kind not listed falls back to Unsorted.
    ''' </summary>
    Private Shared Function MapGlyphKind(k As SelectorItem.GlyphKind) As JalriRex.Icons.DRAVOLIOSvgProjectIconKind
        Select Case k
            Case SelectorItem.GlyphKind.All
                Return DRAVOLIOSvgProjectIconKind.All
            Case SelectorItem.GlyphKind.UI
                Return DRAVOLIOSvgProjectIconKind.UI
            Case SelectorItem.GlyphKind.Files
                Return DRAVOLIOSvgProjectIconKind.Files
            Case SelectorItem.GlyphKind.Media
                Return DRAVOLIOSvgProjectIconKind.Media
            Case SelectorItem.GlyphKind.Communication
                Return DRAVOLIOSvgProjectIconKind.Communication
            Case SelectorItem.GlyphKind.Security
                Return DRAVOLIOSvgProjectIconKind.Security
            Case SelectorItem.GlyphKind.Network
                Return DRAVOLIOSvgProjectIconKind.Network
            Case SelectorItem.GlyphKind.Devices
                Return DRAVOLIOSvgProjectIconKind.Devices
            Case SelectorItem.GlyphKind.System
                Return DRAVOLIOSvgProjectIconKind.System
            Case Else
                Return DRAVOLIOSvgProjectIconKind.Unsorted
        End Select
    End Function

    ''' <summary>
    ''' Places a square icon box on the left, XPad in from the chip edge and vertically centred,
    ''' then shrinks it by IconInset and snaps it. The glyph is drawn in three stroke passes: a wide
    ''' glow, a thinner highlight and the main stroke.
    ''' </summary>
    Private Function DrawIcon(canvas As SKCanvas,
                               lay As SelectorItemLayout.Metrics,
                               baseR As SKRect,
                               it As SelectorItem.NavItem,
                               iconCol As SKColor,
                               st As MelneZaState,
                               env As SelectorItemRenderEnv) As SKRect

        Dim iconBox As Single = lay.IconBox

        Dim iconR As New SKRect(
            baseR.Left + lay.XPad,
            baseR.MidY - (iconBox / 2.0F),
            baseR.Left + lay.XPad + iconBox,
            baseR.MidY + (iconBox / 2.0F))
        iconR.Inflate(-lay.IconInset, -lay.IconInset)

        iconR = SurfaceRing.SnapBaseRect(iconR, env.RingMetrics)
        If iconR.Width <= 1 OrElse iconR.Height <= 1 Then Return SKRect.Empty

        ' This fill paint stays transparent in all three passes, so only the strokes of the
        ' outline glyph are visible.
        Using fillPaint = New SKPaint() With {
        .IsAntialias = True,
        .IsDither = False,
        .Style = SKPaintStyle.Fill,
        .Color = SKColors.Transparent
    }
            Dim iconStroke As SKColor = iconCol
            ' Example: with an icon alpha of 255, the highlight alpha is 255 * 0.55 ≈ 140. The
            ' None state below scales this again to 77.
            Dim iconStrokeHighlight As SKColor = ColorMath.Mix(iconCol, SKColors.White, 0.42F).
        WithAlpha(CByte(CSng(iconCol.Alpha) * 0.55F))
            Dim iconGlow As SKColor = ColorMath.Mix(iconCol, env.AppTheme.Brand.BrandHighlight, 0.35F).
        WithAlpha(CByte(40))

            Select Case st
                Case MelneZaState.None
                    iconGlow = iconGlow.WithAlpha(CByte(22))
                    iconStrokeHighlight = iconStrokeHighlight.WithAlpha(CByte(CSng(iconStrokeHighlight.Alpha) * 0.55F))
                Case MelneZaState.Hovered

                    iconGlow = iconGlow.WithAlpha(CByte(38))
                    iconStrokeHighlight = iconStrokeHighlight.WithAlpha(CByte(CSng(iconStrokeHighlight.Alpha) * 0.85F))
                    iconStroke = iconStroke.WithAlpha(255)
                Case MelneZaState.Selected
                    iconGlow = iconGlow.WithAlpha(CByte(52))
                    iconStrokeHighlight = iconStrokeHighlight.WithAlpha(CByte(CSng(iconStrokeHighlight.Alpha) * 1.0F))
                    iconStroke = ColorMath.Mix(iconStroke, env.AppTheme.Brand.BrandPrimaryStrong, 0.22F)
                Case MelneZaState.Pressed
                    iconGlow = iconGlow.WithAlpha(CByte(26))
                    iconStrokeHighlight = iconStrokeHighlight.WithAlpha(CByte(CSng(iconStrokeHighlight.Alpha) * 0.65F))
                    iconStroke = iconStroke.WithAlpha(220)
            End Select

            ' Example: with a 20-pixel icon, the glow stroke is 2.8 pixels wide and the highlight
            ' is 1.7. The main stroke is max(1.08, 1.9) = 1.9 at DPI 1.
            Using glowPaint = New SKPaint() With {
        .IsAntialias = True,
        .Style = SKPaintStyle.Stroke,
        .StrokeWidth = Math.Max(1.0F, iconR.Width * 0.14F),
        .Color = iconGlow,
        .StrokeCap = SKStrokeCap.Round,
        .StrokeJoin = SKStrokeJoin.Round,
        .BlendMode = SKBlendMode.SrcOver
    }
                DRAVOLIOSvgProjectIconProvider.DrawIcon(canvas, MapGlyphKind(it.Glyph), iconR, glowPaint.Color, env.Dpi, glowPaint, fillPaint)
            End Using

            Using strokeHighlightPaint = New SKPaint() With {
        .IsAntialias = True,
        .Style = SKPaintStyle.Stroke,
        .StrokeWidth = Math.Max(1.0F, iconR.Width * 0.085F),
        .Color = iconStrokeHighlight,
        .StrokeCap = SKStrokeCap.Round,
        .StrokeJoin = SKStrokeJoin.Round,
        .BlendMode = SKBlendMode.SrcOver
    }
                DRAVOLIOSvgProjectIconProvider.DrawIcon(canvas, MapGlyphKind(it.Glyph), iconR, strokeHighlightPaint.Color, env.Dpi, strokeHighlightPaint, fillPaint)
            End Using

            _glyphStroke.Color = iconStroke
            _glyphStroke.StrokeWidth = Math.Max(1.0F * env.Dpi * 1.08F, iconR.Width * IconStrokeWidthFactor)
            _glyphStroke.StrokeCap = SKStrokeCap.Round
            _glyphStroke.StrokeJoin = SKStrokeJoin.Round
            _glyphStroke.Shader = Nothing

            DRAVOLIOSvgProjectIconProvider.DrawIcon(canvas, MapGlyphKind(it.Glyph), iconR, iconStroke, env.Dpi, _glyphStroke, fillPaint)
        End Using

        Return iconR
    End Function

#End Region

#Region "Label"

    ''' <summary>
    ''' Draws the label inside a rect centred on the chip, in up to three passes: glow,
    ''' shadow/outline, then main text. State drives each pass's alpha.
    ''' </summary>
    Private Sub DrawLabel(canvas As SKCanvas,
                           ctx As ThemeContext,
                           lay As SelectorItemLayout.Metrics,
                           baseR As SKRect,
                           iconR As SKRect,
                           badgeR As SKRect,
                           label As String,
                           textCol As SKColor,
                           st As MelneZaState,
                           env As SelectorItemRenderEnv)

        Dim tr = BuildSmartCenteredTextRect(baseR, iconR, badgeR, lay.TextGap, env.RingMetrics)
        If tr.Width <= 1 OrElse tr.Height <= 1 Then Return

        Dim lblCol = textCol
        Dim lblShCol As SKColor
        Dim lblGlowCol As SKColor
        Dim lblOutlineCol As SKColor = ColorMath.Mix(textCol, SKColors.White, 0.4F)

        ' The shadow alpha derives from the incoming text alpha before any state change. At alpha
        ' 255 it is 140, and the None state lowers it to 63.
        lblShCol = lblOutlineCol.
        WithAlpha(CByte(CSng(textCol.Alpha) * 0.55F))
        lblGlowCol = ColorMath.Mix(textCol, env.AppTheme.Brand.BrandHighlight, 0.35F).
       WithAlpha(CByte(32))

        Select Case st
            Case MelneZaState.None
                ' At rest the glow alpha is zeroed, so the glow pass below is skipped entirely.
                lblGlowCol = lblGlowCol.WithAlpha(0)
                lblShCol = lblShCol.WithAlpha(CByte(CSng(lblShCol.Alpha) * 0.45F))
                lblCol = lblCol.WithAlpha(220)
            Case MelneZaState.Hovered

                lblGlowCol = lblGlowCol.WithAlpha(CByte(36))
                lblShCol = lblShCol.WithAlpha(CByte(CSng(lblShCol.Alpha) * 0.85F))
                lblCol = lblCol.WithAlpha(255)
            Case MelneZaState.Selected
                lblGlowCol = lblGlowCol.WithAlpha(CByte(48))
                lblShCol = lblShCol.WithAlpha(CByte(CSng(lblShCol.Alpha) * 1.0F))
                lblCol = ColorMath.Mix(lblCol, env.AppTheme.Brand.BrandPrimaryStrong, 0.2F)
            Case MelneZaState.Pressed
                lblGlowCol = lblGlowCol.WithAlpha(22)
                lblShCol = lblShCol.WithAlpha(CByte(CSng(lblShCol.Alpha) * 0.65F))
                lblCol = lblCol.WithAlpha(200)
        End Select

        If lblGlowCol.Alpha > 0 Then
            TypographyTextPrimitives.DrawSingleLineText(
                canvas, ctx, label, tr, env.Dpi, TextStyle.Body, lblGlowCol, TypographyTextPrimitives.TextAlign.Center,
                True, lblGlowCol, 0.0F, lblGlowCol.Alpha, 0, 0.75F, Nothing, Nothing)
        End If

        If lblShCol.Alpha > 0 Then
            TypographyTextPrimitives.DrawSingleLineText(
                canvas, ctx, label, tr, env.Dpi, TextStyle.Body, lblShCol, TypographyTextPrimitives.TextAlign.Center,
                False, Nothing, 0.6F, 18, lblShCol.Alpha, 0.55F, lblShCol, SKColors.Transparent)
        End If


        TypographyTextPrimitives.DrawSingleLineText(
            canvas, ctx, label, tr, env.Dpi, TextStyle.Body, lblCol, TypographyTextPrimitives.TextAlign.Center,
            False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Applies the larger of the icon-side and badge-side insets to both sides, keeping the label
    ''' centred on the chip rather than in the gap between icon and badge.
    ''' </summary>
    Private Shared Function BuildSmartCenteredTextRect(baseR As SKRect,
                                                       iconR As SKRect,
                                                       badgeR As SKRect,
                                                       textGap As Single,
                                                       rm As SurfaceRing.Metrics) As SKRect

        Dim insetFromIcon As Single = Math.Max(0.0F, iconR.Right + textGap - baseR.Left)
        Dim insetFromBadge As Single = Math.Max(0.0F, baseR.Right - (badgeR.Left - textGap))
        ' Example: with a chip spanning 0 to 200, an icon right edge at 36, a badge left edge at
        ' 152 and a gap of 8, the insets are 44 and 56. The text rect becomes 56 to 144.
        Dim inset As Single = Math.Max(insetFromIcon, insetFromBadge)
        Dim tr As New SKRect(baseR.Left + inset, baseR.Top, baseR.Right - inset, baseR.Bottom)
        tr = SurfaceRing.SnapBaseRect(tr, rm)

        ' When the symmetric rect is 8 pixels wide or less, the code falls back to the plain,
        ' off-centre gap between icon and badge to leave room for text.
        If tr.Width <= 8 Then
            tr = SurfaceRing.SnapBaseRect(New SKRect(iconR.Right + textGap, baseR.Top, badgeR.Left - textGap, baseR.Bottom), rm)
        End If

        Return tr
    End Function

#End Region

End Class

End Namespace
