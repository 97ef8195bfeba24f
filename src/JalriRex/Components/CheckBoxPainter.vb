' Paints one checkbox onto a SkiaSharp canvas: a square box placed at the left edge and centred
' vertically, an optional selected-state fill and inner ring, a shared hover/pressed/focus
' overlay, a check glyph, and a single-line label to the right of the box. Draw is the only entry
' point. It computes the layout once, then draws back to front, so each step sits above the ones
' before it. The paint objects and helper painters are owned by the instance and reused on every
' call. The caller must dispose the painter, and Draw does nothing after that.
Option Strict On
Option Explicit On

Imports JalriRex.Rendering
Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.General
Imports JalriRex.Values

Namespace JalriRex.Components

''' <summary>
''' Each call to Draw reconfigures the shared SKPaint fields just before use, so one instance should
''' not be drawn from two threads at once.
''' </summary>
Friend NotInheritable Class CheckBoxPainter
    Implements IDisposable

    ''' <summary>
    ''' Pixel-space rectangles produced by BuildLayout for a single Draw call; Host keeps the bounds
    ''' they were derived from.
    ''' </summary>
    Private Structure LayoutInfo
        Public Host As SKRect
        Public BoxRect As SKRect
        Public TextRect As SKRect
    End Structure

    Private _disposed As Boolean

    Private ReadOnly _surface As New SurfacePrimitivesPainter()
    Private ReadOnly _shadow As New SurfaceShadowPainter()

    ''' <summary>
    ''' Stroke paint for the check mark, with round caps and joins; its colour and width are set on
    ''' every glyph draw.
    ''' </summary>
    Private ReadOnly _glyph As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Stroke,
        .StrokeCap = SKStrokeCap.Round,
        .StrokeJoin = SKStrokeJoin.Round
    }

    ''' <summary>
    ''' Fill paint for the selected-value block; its colour is reassigned on every DrawValueBase
    ''' call.
    ''' </summary>
    Private ReadOnly _fill As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Fill
    }

    ''' <summary>
    ''' _disposed is set before anything is released, so a second call returns at once. Each
    ''' resource sits in its own Try, so one failing Dispose still lets the others run; caught
    ''' exceptions go to DRAVOLIOExceptionSilencer.Swallow and are not rethrown.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True

        Try : _surface.Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex) : End Try
        Try : _shadow.Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex) : End Try

        Try : _glyph.Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex) : End Try
        Try : _fill.Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex) : End Try
    End Sub

    Public Sub Draw(canvas As SKCanvas,
                    ctx As Theming.ThemeContext,
                    boundsPx As SKRect,
                    text As String,
                    dpi As Single,
                    isHover As Boolean,
                    isPressed As Boolean,
                    hasFocus As Boolean,
                    isEnabled As Boolean,
                    isChecked As Boolean,
                    contract As DRAVOLIOResolvedComponentContract)

        ' A missing canvas or theme context makes the call draw nothing, while a missing contract
        ' throws, because every helper below needs the contract.
        If _disposed Then Return
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
        ' Bounds of one pixel or less on either axis are skipped before any render scope is
        ' created.
        If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

        ' Registers this paint with the architecture runtime for the six layers the painter draws
        ' into; RequireAnyLayer is then given the same six layers.
        Dim renderScope = DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOCheckBox)(
            NameOf(CheckBoxPainter),
            contract,
            DRAVOLIORenderLayer.Surface,
            DRAVOLIORenderLayer.Shadow,
            DRAVOLIORenderLayer.Text,
            DRAVOLIORenderLayer.Hover,
            DRAVOLIORenderLayer.Pressed,
            DRAVOLIORenderLayer.Focus)
        renderScope.RequireAnyLayer(
            DRAVOLIORenderLayer.Surface,
            DRAVOLIORenderLayer.Shadow,
            DRAVOLIORenderLayer.Text,
            DRAVOLIORenderLayer.Hover,
            DRAVOLIORenderLayer.Pressed,
            DRAVOLIORenderLayer.Focus)

        ' SafeDpi runs before BuildLayout so that every size derived from dpi uses the adjusted
        ' value.
        dpi = PixelSnap.SafeDpi(dpi)

        ' dpi works as a multiplier here; at 1.0 the box is 18 px square.
        Dim layout = BuildLayout(boundsPx, dpi)

        ' This checks the box after pixel snapping, so bounds that are wide but have a tiny box
        ' still produce no drawing.
        If layout.BoxRect.Width <= 1.0F OrElse layout.BoxRect.Height <= 1.0F Then Return

        Dim theme = ctx.Theme
        Dim cb = ctx.CheckBoxTheme
        ' The theme pieces are checked before the first draw call, so an incomplete theme produces
        ' nothing at all rather than a partial checkbox.
        If theme Is Nothing OrElse cb Is Nothing OrElse cb.Text Is Nothing OrElse cb.Selection Is Nothing Then Return

        Dim at = theme.Surface

        ' ---------------------------------------------------------------------
        ' 1) ACRYLIC SURFACE
        ' ---------------------------------------------------------------------
        _surface.DrawAcrylicSurface(canvas, ctx, layout.BoxRect, dpi, contract)

        ' ---------------------------------------------------------------------
        ' 2) SELECTED VALUE BASE
        ' ---------------------------------------------------------------------
        ' The selected value block paints before the shared interaction
        ' surface, so hover/pressed/focus overlays sit on top.
        If isChecked Then
            ' Drawn only when checked, and before the overlay, so hover or press tint shows over
            ' the selected fill.
            DrawValueBase(canvas, layout.BoxRect, contract, dpi, cb, isEnabled)
        End If

        ' ---------------------------------------------------------------------
        ' 3) INTERACTION  (DRAVOLIO surface-like shared overlay + ring)
        ' ---------------------------------------------------------------------
        ResolveCheckBoxInteractionState(isEnabled, isHover, isPressed, hasFocus, isChecked)

        ' Precedence is Disabled, Pressed, Focused, Hovered, Checked, then Enabled. For example,
        ' an enabled, hovered and checked box resolves to Hovered, so the checked state then shows
        ' only through the value base and glyph.
        Dim interactionState = ResolveCheckBoxMelneZaState(isEnabled, isHover, isPressed, hasFocus, isChecked)
        ' MelneZaResolver.Build turns the contract, state and theme into the overlay spec whose
        ' FillEnabled and RingEnabled flags gate the next step.
        Dim io = MelneZaResolver.Build(contract,
                                              interactionState,
                                              theme,
                                              General.InteractionIntent.Normal)

        If io.FillEnabled OrElse io.RingEnabled Then
            ' Skipped entirely when the resolved spec enables neither fill nor ring.
            SurfaceRing.DrawOverlay(canvas, layout.BoxRect, contract, io, dpi, -1.0F, -1.0F, -1.0F, -1.0F)
        End If

        ' ---------------------------------------------------------------------
        ' 4) GLYPH
        ' ---------------------------------------------------------------------
        If isChecked Then
            ' The glyph is drawn after the overlay so the interaction tint never covers the check
            ' mark.
            DrawCheckGlyph(canvas, layout.BoxRect, dpi, cb, isEnabled)
        End If

        ' ---------------------------------------------------------------------
        ' 5) TEXT
        ' ---------------------------------------------------------------------
        DrawLabel(canvas, ctx, layout.TextRect, dpi, text, cb, isEnabled)

    End Sub

    ''' <summary>
    ''' Checks run top to bottom and the first true flag wins, so Disabled overrides every other
    ''' flag and Checked applies only when no interaction flag is set.
    ''' </summary>
    Private Shared Function ResolveCheckBoxMelneZaState(isEnabled As Boolean,
                                                               isHover As Boolean,
                                                               isPressed As Boolean,
                                                               hasFocus As Boolean,
                                                               isChecked As Boolean) As MelneZaState
        If Not isEnabled Then Return MelneZaState.Disabled
        If isPressed Then Return MelneZaState.Pressed
        If hasFocus Then Return MelneZaState.Focused
        If isHover Then Return MelneZaState.Hovered
        If isChecked Then Return MelneZaState.Checked
        Return MelneZaState.Enabled
    End Function

    ''' <summary>
    ''' The box is placed at the left edge and centred vertically; the text takes the rest of the
    ''' width. At dpi 1.5 with bounds (10, 0, 200, 40), boxSize is 27, so y0 = 20 - 13.5 = 6.5 and
    ''' the box is about (10, 6.5, 37, 33.5) before snapping. The text rect then starts 12 px after
    ''' the box's right edge and ends at 194.
    ''' </summary>
    Private Function BuildLayout(boundsPx As SKRect, dpi As Single) As LayoutInfo
        Dim l As New LayoutInfo()
        l.Host = boundsPx
        l.BoxRect = SKRect.Empty
        l.TextRect = SKRect.Empty

        Dim boxSize As Single = 18.0F * dpi
        Dim gap As Single = 8.0F * dpi
        Dim pad As Single = 4.0F * dpi

        Dim x0 As Single = boundsPx.Left
        Dim y0 As Single = boundsPx.MidY - (boxSize * 0.5F)

        Dim box As New SKRect(x0, y0, x0 + boxSize, y0 + boxSize)
        ' Snapping happens before the text rect is derived, so the gap is measured from the
        ' snapped right edge.
        box = PixelSnap.SnapRectHalf(box)

        ' The text rect spans the full host height rather than the box height, leaving vertical
        ' placement to the text primitive.
        Dim text As New SKRect(
            box.Right + gap,
            boundsPx.Top,
            boundsPx.Right - pad,
            boundsPx.Bottom)

        l.BoxRect = box
        l.TextRect = text
        Return l
    End Function

    ''' <summary>
    ''' Paints the checked background: a translucent rounded fill inset inside the box, followed by
    ''' a ring drawn through SurfaceRing.
    ''' </summary>
    Private Sub DrawValueBase(canvas As SKCanvas,
                              boxRect As SKRect,
                              contract As DRAVOLIOResolvedComponentContract,
                              dpi As Single,
                              cbTheme As Theming.ICheckBoxTheme,
                              isEnabled As Boolean)

        If canvas Is Nothing Then Return
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
        If cbTheme Is Nothing OrElse cbTheme.Selection Is Nothing Then Return
        If boxRect.Width <= 1.0F OrElse boxRect.Height <= 1.0F Then Return

        ' Opens its own render scope for the Surface layer, separate from the scope created in
        ' Draw.
        DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOCheckBox)(
            NameOf(CheckBoxPainter),
            contract,
            DRAVOLIORenderLayer.Surface).RequireAnyLayer(DRAVOLIORenderLayer.Surface)

        ' Lightens the theme's selection fill 16% toward white before alpha is applied.
        Dim selectionFill = ColorMath.Mix(cbTheme.Selection.FillBase, SKColors.White, 0.16F)

        Const baseA As Byte = 54
        Dim a As Byte = baseA
        ' Disabled drops alpha by 20 with a floor of 40: 54 becomes max(40, 34) = 40.
        If Not isEnabled Then a = CByte(Math.Max(40, CInt(a) - 20))

        Dim inset As Single = 1.25F * dpi
        Dim r = PixelSnap.SnapRectHalf(PixelSnap.InsetAll(boxRect, inset))
        If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
        ' The radius starts from the surface radius of the full box and is adjusted by
        ' ResolveInsetRadiusPx for the 1.25*dpi inset.
        Dim radius = General.CornerRadii.ResolveInsetRadiusPx(DRAVOLIORadiusResolver.ResolveSurfacePx(contract, boxRect, dpi), inset)

        _fill.Color = selectionFill.WithAlpha(a)
        canvas.DrawRoundRect(r, radius, radius, _fill)

        ' Selection ring stays inside the checked dot only.
        ' It must never bleed onto the content host/card edge.
        Dim ringTint = ColorMath.Mix(cbTheme.Selection.RingBase, SKColors.White, 0.08F)

        ' Ring-only spec: fill is off and transparent, and the ring is inset an extra 1*dpi from
        ' boxRect.
        Dim ringIo As New InteractionOverlaySpec()
        ringIo.FillEnabled = False
        ringIo.RingEnabled = True
        ringIo.Fill = SKColors.Transparent
        ringIo.Ring = ringTint.WithAlpha(92)
        ringIo.FillBlendMode = SKBlendMode.SrcOver
        ringIo.ExtraFillInsetPx = 0.0F
        ringIo.ExtraRingInsetPx = 1.0F * dpi
        ringIo.Shape = InteractionOverlayShape.Closed
        If ringIo.RingEnabled Then
            SurfaceRing.DrawOverlay(canvas, boxRect, contract, ringIo, dpi, 0.0F, 0.0F, 1.0F, 1.0F)
        End If
    End Sub

    ''' <summary>
    ''' Draws a three-point polyline inside the box inset by 4*dpi. At dpi 1 an 18 px box gives a 10
    ''' px square, and the points fall about 0.8, 4 and 9.4 px from its left edge.
    ''' </summary>
    Private Sub DrawCheckGlyph(canvas As SKCanvas,
                               boxRect As SKRect,
                               dpi As Single,
                               cbTheme As Theming.ICheckBoxTheme,
                               isEnabled As Boolean)
        If canvas Is Nothing OrElse cbTheme Is Nothing OrElse cbTheme.Selection Is Nothing Then Return

        Dim gc = cbTheme.Selection.GlyphColor
        ' When disabled, the glyph colour's alpha is replaced with 120 rather than scaled from the
        ' theme value.
        If Not isEnabled Then gc = gc.WithAlpha(120)

        _glyph.Color = gc
        ' The width is floored at 1 px; at dpi 0.4, 2*dpi = 0.8 is raised to 1.
        _glyph.StrokeWidth = Math.Max(1.0F, 2.0F * dpi)

        Dim pad = 4.0F * dpi
        Dim r = PixelSnap.InsetAll(boxRect, pad)

        Dim p1 As New SKPoint(r.Left + r.Width * 0.08F, r.MidY + r.Height * 0.1F)
        Dim p2 As New SKPoint(r.Left + r.Width * 0.4F, r.Bottom - r.Height * 0.1F)
        Dim p3 As New SKPoint(r.Right - r.Width * 0.06F, r.Top + r.Height * 0.14F)

        Using path As New SKPath()
            path.MoveTo(p1)
            path.LineTo(p2)
            path.LineTo(p3)
            canvas.DrawPath(path, _glyph)
        End Using
    End Sub

    Private Sub DrawLabel(canvas As SKCanvas,
                          ctx As Theming.ThemeContext,
                          textRect As SKRect,
                          dpi As Single,
                          text As String,
                          cbTheme As Theming.ICheckBoxTheme,
                          isEnabled As Boolean)

        ' Returns without drawing for a missing context, a text rect of one pixel or less, empty
        ' or Nothing text, or a theme with no text colours.
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        If textRect.Width <= 1.0F OrElse textRect.Height <= 1.0F Then Return
        If String.IsNullOrEmpty(text) Then Return
        If cbTheme Is Nothing OrElse cbTheme.Text Is Nothing Then Return

        ' Only two colours are used: Normal when enabled and Disabled otherwise; hover and press
        ' do not change the label.
        Dim c = If(isEnabled, cbTheme.Text.Normal, cbTheme.Text.Disabled)

        Values.TypographyTextPrimitives.DrawSingleLineText(
            canvas, ctx, text, textRect, dpi,
            Values.Typography.TextStyle.Body,
            c,
            Values.TypographyTextPrimitives.TextAlign.Left,
            False,
            Nothing,
            0.6F,
            18,
            0,
            0.75F,
            Nothing,
            Nothing)
    End Sub

    ''' <summary>
    ''' Uses the same precedence as ResolveCheckBoxMelneZaState but maps to
    ''' General.InteractionState, with Hover for hovered and Selected for checked.
    ''' </summary>
    Private Shared Function ResolveCheckBoxInteractionState(isEnabled As Boolean,
                                                            isHover As Boolean,
                                                            isPressed As Boolean,
                                                            hasFocus As Boolean,
                                                            isChecked As Boolean) As General.InteractionState
        If Not isEnabled Then Return General.InteractionState.Disabled
        If isPressed Then Return General.InteractionState.Pressed
        If hasFocus Then Return General.InteractionState.Focused
        If isHover Then Return General.InteractionState.Hover
        If isChecked Then Return General.InteractionState.Selected
        Return General.InteractionState.Normal
    End Function

End Class

End Namespace
