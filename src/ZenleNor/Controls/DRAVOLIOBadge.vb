' Draws a small rounded status chip, or a plain dot when DotOnly is set, filled with a color that
' the badge policy derives from the tone and the enabled state. Layout asks for sizes through
' GetPreferredLayoutSize and GetMinLayoutSize. Both run MeasureIntrinsicSize, which measures the
' rendered text and hands the result to the size resolver; dot mode skips the text and returns a
' fixed square. Render then paints the base, the effects, the border and the centered text in that
' order. It takes text content and style from the same policy calls the measurement uses. Setters
' compare before storing, and only size-affecting changes request a relayout.
Imports ZenleNor
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.Controls.Governance
Imports SkiaSharp

Namespace ZenleNor.Controls

Public NotInheritable Class DRAVOLIOBadge
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract

    ''' <summary>
    ''' Resolved once per type on first use; if no contract is registered, ResolveContractOrThrow
    ''' throws and the type fails to initialize. Render reads it to pick the corner radius.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOBadge))
    ''' <summary>
    ''' Owned by this instance and released in Dispose; Render uses it for the chip base and the
    ''' gloss effects.
    ''' </summary>
    Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()

    ''' <summary>
    ''' Holds the policy-normalized text, since both Create and the Text setter pass input through
    ''' NormalizeText before storing it.
    ''' </summary>
    Private _text As String = String.Empty
    Private _tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Neutral
    Private _dotOnly As Boolean
    ''' <summary>
    ''' Lets Dispose run its cleanup at most once, however many times it is called.
    ''' </summary>
    Private _disposedLocal As Boolean

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Writes the fields directly instead of going through the properties, so the initial values
    ''' raise no text-changed event, relayout request or invalidation.
    ''' </summary>
    Public Shared Function Create(Optional text As String = Nothing, Optional tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Neutral) As DRAVOLIOBadge
        Return New DRAVOLIOBadge() With {
            ._text = DRAVOLIOBadgeVisualPolicy.NormalizeText(text),
            ._tone = tone
        }
    End Function

    Public Property Text As String
        Get
            Return _text
        End Get
        Set(value As String)
            Dim normalized = DRAVOLIOBadgeVisualPolicy.NormalizeText(value)
            ' The comparison uses the normalized value, so assigning text that normalizes to the
            ' current value changes nothing and notifies no one.
            If String.Equals(_text, normalized, StringComparison.Ordinal) Then Return
            _text = normalized
            RaiseTextChanged()
            ' Text width drives the measured size, so layout must measure again before the
            ' repaint.
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOBadge.Text")
            InvalidateVisual()
        End Set
    End Property

    Public Property Tone As DRAVOLIOToastTone
        Get
            Return _tone
        End Get
        Set(value As DRAVOLIOToastTone)
            ' Tone only affects colors, so unlike Text and DotOnly it requests a repaint but no
            ' relayout.
            If _tone = value Then Return
            _tone = value
            InvalidateVisual()
        End Set
    End Property

    Public Property DotOnly As Boolean
        Get
            Return _dotOnly
        End Get
        Set(value As Boolean)
            If _dotOnly = value Then Return
            _dotOnly = value
            ' Switching modes swaps between the fixed dot square and the text-based chip size, so
            ' layout must measure again.
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOBadge.DotOnly")
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' The fluent helpers go through the properties, so they get the same change checks and
    ''' notifications as direct assignment.
    ''' </summary>
    Public Function WithText(value As String) As DRAVOLIOBadge
        Text = value
        Return Me
    End Function

    Public Function WithTone(value As DRAVOLIOToastTone) As DRAVOLIOBadge
        Tone = value
        Return Me
    End Function

    Public Function WithDotOnly(Optional value As Boolean = True) As DRAVOLIOBadge
        DotOnly = value
        Return Me
    End Function

    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOBadge
        SetSize(sizeIntent)
        Return Me
    End Function

    ''' <summary>
    ''' Both layout queries measure afresh with the current SizeIntent; nothing is cached between
    ''' the preferred and minimum calls.
    ''' </summary>
    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim ctx = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        ' Dot mode passes the same DotMinSizeDip square as the desired, minimum and maximum size,
        ' with empty insets, and never measures text.
        If _dotOnly Then
            Dim dot = New SKSize(BadgeTokens.DotMinSizeDip, BadgeTokens.DotMinSizeDip)
            Return DRAVOLIOSizeResolver.FromMeasured(
                dot,
                dot,
                dot,
                intent,
                ctx,
                False,
                False,
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End If

        Dim textSize = MeasureText(ctx)
        ' _dotOnly is False at this point because dot mode returned above; the policy still
        ' receives it as an argument.
        Dim measured = DRAVOLIOBadgeVisualPolicy.ResolveDesiredSize(textSize, _dotOnly)
        Dim minimum = DRAVOLIOBadgeVisualPolicy.ResolveMinimumSize(textSize, _dotOnly)
        ' The horizontal token is used on both sides and the vertical token on top and bottom.
        Dim padding = New DRAVOLIOLayoutInset(BadgeTokens.PaddingHorizontalDip, BadgeTokens.PaddingVerticalDip, BadgeTokens.PaddingHorizontalDip, BadgeTokens.PaddingVerticalDip)
        ' The maximum is unbounded in both axes, so the badge can grow with its text.
        Return DRAVOLIOSizeResolver.FromMeasured(
            measured,
            minimum,
            New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
            intent,
            ctx,
            False,
            False,
            padding,
            DRAVOLIOLayoutInset.Empty,
            DRAVOLIOLayoutInset.Empty,
            False)
    End Function

    Private Function MeasureText(context As DRAVOLIOSizeContext) As SKSize
        ' Measures with no width limit and wrapping off, so the badge text stays on one line; it
        ' uses the same render text and style that DrawText paints.
        Return DRAVOLIOLayoutTextMeasureGateway.Measure(context?.IntegrationContext, ResolveRenderText(), DRAVOLIOBadgeVisualPolicy.ResolveTextStyle(), Single.PositiveInfinity, False).Size
    End Function

    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        ' A missing layout context falls back to the default size context instead of failing.
        If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        Return context.ToSizeContext()
    End Function

    Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
        ' Nothing is drawn without a canvas or context, or when the area is one pixel or less in
        ' either direction.
        If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

        Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
        ' The fill depends on Enabled as well as on tone, so the dot, the border and the text
        ' color all follow the disabled look.
        Dim fill = DRAVOLIOBadgeVisualPolicy.ResolveEffectiveFillColor(ctx, _tone, Enabled)

        ' Dot mode hands the unsnapped bounds to BuildDotRect and skips every chip step below.
        If _dotOnly Then
            DrawDot(canvas, pixelBounds, fill, dpi)
            Return
        End If

        ' Snapping to device pixels can shrink the rect, so the size check is repeated on the
        ' snapped result.
        Dim bounds = PixelSnap.SnapRect(pixelBounds, dpi)
        If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

        Dim radius = DRAVOLIOVisualPrimitivesPainter.ResolveSurfaceRadiusPx(_contract, bounds, dpi)
        radius = PixelSnap.SafeRadius(radius)

        ' A lighter and a darker mix of the same fill give the top and bottom colors of the chip
        ' base.
        Dim top = ColorMath.Mix(fill, SKColors.White, BadgeTokens.TopLiftMix)
        Dim bottom = ColorMath.Mix(fill, SKColors.Black, BadgeTokens.BottomDepthMix)
        Dim baseSpec = DRAVOLIOVisualPrimitivesPainter.BuildChipBaseSpec(top, bottom, 0.55F, 214, 196, 218)
        Dim fxSpec As New DRAVOLIOVisualPrimitivesPainter.ChipFxSpec() With {
            .WashColor = fill,
            .WashAlpha = 42,
            .InnerGlossColor = SKColors.White,
            .InnerGlossAlpha = 58,
            .InnerGlossFadeT = 0.44F,
            .InnerInsetMul = 0.09F,
            .InnerRadMul = 0.72F
        }

        ' Order matters: the effects draw over the base, and the border and text come last so they
        ' stay on top.
        _primitives.DrawChipBaseNoShadow(canvas, bounds, radius, dpi, baseSpec)
        _primitives.DrawChipFx(canvas, bounds, radius, dpi, baseSpec, fxSpec)
        DrawBorder(canvas, bounds, radius, fill, dpi)
        DrawText(canvas, ctx, bounds, ResolveTextColor(ctx, fill), dpi)
    End Sub

    Private Sub DrawDot(canvas As SKCanvas, bounds As SKRect, color As SKColor, dpi As Single)
        Dim dotBounds = DRAVOLIOBadgeVisualPolicy.BuildDotRect(bounds, dpi)
        If dotBounds.IsEmpty Then Return

        Using fill As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = color.WithAlpha(218)
        }
            canvas.DrawOval(dotBounds, fill)
        End Using

        ' The stroke is at least one pixel wide and grows with dpi; the border is a lightened mix
        ' of the fill color.
        Using border As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, dpi),
            .Color = ColorMath.Mix(color, SKColors.White, 0.28F).WithAlpha(BadgeTokens.BorderAlpha)
        }
            canvas.DrawOval(dotBounds, border)
        End Using
    End Sub

    Private Shared Sub DrawBorder(canvas As SKCanvas, bounds As SKRect, radius As Single, color As SKColor, dpi As Single)
        Using paint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, dpi),
            .Color = ColorMath.Mix(color, SKColors.White, 0.22F).WithAlpha(BadgeTokens.BorderAlpha)
        }
            canvas.DrawRoundRect(bounds, radius, radius, paint)
        End Using
    End Sub

    Private Sub DrawText(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, color As SKColor, dpi As Single)
        ' The text is centered in the policy's content rect and is skipped when that rect is one
        ' pixel or less in either direction.
        Dim textBounds = DRAVOLIOBadgeVisualPolicy.BuildContentRect(bounds, dpi)
        If textBounds.Width <= 1.0F OrElse textBounds.Height <= 1.0F Then Return

        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            ResolveRenderText(),
            textBounds,
            dpi,
            DRAVOLIOBadgeVisualPolicy.ResolveTextStyle(),
            color.WithAlpha(BadgeTokens.TextAlpha),
            TypographyTextPrimitives.TextAlign.Center)
    End Sub

    Private Function ResolveRenderText() As String
        Return DRAVOLIOBadgeVisualPolicy.ResolveRenderText(_text)
    End Function

    Private Shared Function ResolveToneColor(ctx As JalriRexContext, tone As DRAVOLIOToastTone) As SKColor
        Return DRAVOLIOBadgeVisualPolicy.ResolveToneColor(ctx, tone)
    End Function

    Private Shared Function ResolveTextColor(ctx As JalriRexContext, fillColor As SKColor) As SKColor
        Return DRAVOLIOBadgeVisualPolicy.ResolveTextColor(ctx, fillColor)
    End Function

    Private Shared Function IsLight(color As SKColor) As Boolean
        Return CSng(0.2126 * color.Red + 0.7152 * color.Green + 0.0722 * color.Blue) >= 156.0F
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If _disposedLocal Then Return
        _disposedLocal = True

        If disposing Then
            ' An exception while releasing the painter goes to the silencer, so MyBase.Dispose
            ' still runs.
            Try
                _primitives.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try
        End If

        MyBase.Dispose(disposing)
    End Sub

    Private Shared Function NormalizeText(value As String) As String
        Return DRAVOLIOBadgeVisualPolicy.NormalizeText(value)
    End Function

End Class

End Namespace
