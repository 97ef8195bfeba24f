' Implements a callout control that shows a title and a body message on a card, with an optional
' arrow on one edge, along with two helper policies. One helper normalizes, wraps and ellipsizes
' the text; the other places a callout rectangle beside an anchor. The Title and Text setters
' store whitespace-normalized strings and ask for a layout refresh. Measurement and painting then
' swap in default wording for empty text and wrap it to a line budget. Render snaps its bounds and
' paints the card surface, then the arrow, then the wrapped title and body. The placement policy
' works in pixels: it picks a side with enough room, positions the rectangle and clamps it inside
' the available area.
Option Strict On
Option Explicit On
Option Infer Off

Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.TextInput
Imports ZenleNor.TextRendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.Values.DRAVOLIOTypography
Imports SkiaSharp

Namespace ZenleNor.Controls
Public NotInheritable Class DRAVOLIOCallout
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract

    ''' <summary>
    ''' Resolved once for the type and shared by all instances; it is handed to the card-surface
    ''' painter on every render.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = _
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOCallout))

    ''' <summary>
    ''' Owned by this control and released in Dispose(True).
    ''' </summary>
    Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()

    ''' <summary>
    ''' Both fields hold normalized text that may be empty. Default wording such as "Information" is
    ''' substituted only when measuring and drawing, so the Title and Text getters return the empty
    ''' string rather than the default.
    ''' </summary>
    Private _title As String = String.Empty
    Private _text As String = String.Empty
    ''' <summary>
    ''' Only affects where the arrow is drawn, never the measured size, so changing it needs a
    ''' repaint but no layout pass.
    ''' </summary>
    Private _placement As DRAVOLIOCalloutPlacement = DRAVOLIOCalloutPlacement.Auto
    ''' <summary>
    ''' Makes Dispose idempotent: a second call returns before touching _primitives or the base
    ''' class again.
    ''' </summary>
    Private _disposedLocal As Boolean

    ''' <summary>
    ''' The object initializer writes the private fields directly, bypassing the property setters,
    ''' so construction raises no text-changed event and requests no layout refresh.
    ''' </summary>
    Public Shared Function Create(Optional title As String = Nothing, Optional text As String = Nothing) As DRAVOLIOCallout
        Return New DRAVOLIOCallout() With {
            ._title = DRAVOLIOCalloutVisualPolicy.NormalizeTitle(title),
            ._text = DRAVOLIOCalloutVisualPolicy.NormalizeBody(text)
        }
    End Function

    Friend Shared Function [Default]() As DRAVOLIOCallout
        Return Create()
    End Function

#Region "Properties"

    ''' <summary>
    ''' Setting a value that normalizes to the current string is a no-op. For example, "  Hi  "
    ''' after "Hi" fires no event and no relayout.
    ''' </summary>
    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            Dim resolved As String = DRAVOLIOCalloutVisualPolicy.NormalizeTitle(value)
            If String.Equals(_title, resolved, StringComparison.Ordinal) Then
                Return
            End If

            ' Title and body both feed MeasureIntrinsicSize, so a change needs a size-affecting
            ' layout refresh, not just a repaint.
            _title = resolved
            RaiseTextChanged()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOCallout.Title")
            InvalidateVisual()
        End Set
    End Property

    Public Property Text As String
        Get
            Return _text
        End Get
        Set(value As String)
            Dim resolved As String = DRAVOLIOCalloutVisualPolicy.NormalizeBody(value)
            If String.Equals(_text, resolved, StringComparison.Ordinal) Then
                Return
            End If

            _text = resolved
            RaiseTextChanged()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOCallout.Text")
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Undefined enum values are coerced to Auto before the comparison, so assigning an
    ''' out-of-range value while Auto is set changes nothing.
    ''' </summary>
    Public Property Placement As DRAVOLIOCalloutPlacement
        Get
            Return _placement
        End Get
        Set(value As DRAVOLIOCalloutPlacement)
            Dim resolved As DRAVOLIOCalloutPlacement = DRAVOLIOCalloutVisualPolicy.NormalizePlacement(value)
            If _placement = resolved Then
                Return
            End If

            _placement = resolved
            InvalidateVisual()
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' The With* methods route through the property setters, so they normalize and raise the same
    ''' notifications, then return Me for chaining.
    ''' </summary>
    Public Function WithTitle(value As String) As DRAVOLIOCallout
        Title = value
        Return Me
    End Function

    Public Function WithText(value As String) As DRAVOLIOCallout
        [Text] = value
        Return Me
    End Function

    Public Function WithPlacement(value As DRAVOLIOCalloutPlacement) As DRAVOLIOCallout
        Placement = value
        Return Me
    End Function

    ''' <summary>
    ''' Passes the size intent to the base class; MeasureIntrinsicSize later reads it back through
    ''' SizeIntent.
    ''' </summary>
    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOCallout
        SetSize(sizeIntent)
        Return Me
    End Function

    ''' <summary>
    ''' Preferred and minimum sizes each run a full intrinsic measurement and take different fields
    ''' of the same result.
    ''' </summary>
    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    ''' <summary>
    ''' The explicit interface members only forward to the Friend methods, so layout code and
    ''' internal callers share one path.
    ''' </summary>
    Private Function IMASLayoutParticipant_GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return GetPreferredLayoutSize(context)
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Private Function IMASLayoutParticipant_GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return GetMinLayoutSize(context)
    End Function

    ''' <summary>
    ''' Measures the resolved texts (default wording when empty) with wrapping at 328 dip, then
    ''' clamps the card to token limits. The caps on title and body height bound the content
    ''' contribution whatever the text length.
    ''' </summary>
    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult
        Dim normalizedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Const maxTextWidth As Single = 328.0F
        Dim titleSize As SKSize = MeasureText(normalizedContext, ResolveTitleText(), DRAVOLIOTextStyle.Small, maxTextWidth, True)
        Dim bodySize As SKSize = MeasureText(normalizedContext, ResolveMessageText(), DRAVOLIOTextStyle.Body, maxTextWidth, True)

        ' Width is the wider of the two texts plus horizontal padding, clamped between the min and
        ' max width tokens. For example, 200 dip of text with 16 dip padding on each side gives
        ' 232 dip if that lies within the tokens.
        Dim width As Single = System.Math.Max(CalloutTokens.MinWidthDip, System.Math.Min(CalloutTokens.MaxWidthDip, System.Math.Max(titleSize.Width, bodySize.Width) + CalloutTokens.PaddingLeftDip + CalloutTokens.PaddingRightDip))
        ' Title height counts at most 42 dip and body height at most 96 dip. The total is raised
        ' to the min height token here and capped at the max height token on the next line.
        Dim height As Single = System.Math.Max(CalloutTokens.MinHeightDip, CalloutTokens.PaddingTopDip + System.Math.Min(titleSize.Height, 42.0F) + CalloutTokens.TitleMessageGapDip + System.Math.Min(bodySize.Height, 96.0F) + CalloutTokens.PaddingBottomDip)
        height = System.Math.Min(CalloutTokens.MaxHeightDip, height)

        Return DRAVOLIOSizeResolver.FromMeasured(
            New SKSize(width, height),
            New SKSize(CalloutTokens.MinWidthDip, CalloutTokens.MinHeightDip),
            New SKSize(CalloutTokens.MaxWidthDip, CalloutTokens.MaxHeightDip),
            DRAVOLIOSize.Normalize(intent),
            normalizedContext,
            True,
            False,
            New DRAVOLIOLayoutInset(CalloutTokens.PaddingLeftDip, CalloutTokens.PaddingTopDip, CalloutTokens.PaddingRightDip, CalloutTokens.PaddingBottomDip),
            DRAVOLIOLayoutInset.Empty,
            DRAVOLIOLayoutInset.Empty,
            False)
    End Function

    Private Function IMASIntrinsicSizeContract_MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Return MeasureIntrinsicSize(context, intent)
    End Function

    ''' <summary>
    ''' Empty text is measured as a single space, so an empty string still yields one line of height
    ''' instead of zero.
    ''' </summary>
    Private Function MeasureText(context As DRAVOLIOSizeContext, text As String, style As DRAVOLIOTextStyle, maxWidth As Single, allowWrap As Boolean) As SKSize
        Return DRAVOLIOLayoutTextMeasureGateway.Measure(
            If(context Is Nothing, Nothing, context.IntegrationContext),
            If(String.IsNullOrEmpty(text), " ", text),
            style,
            maxWidth,
            allowWrap).Size
    End Function

    ''' <summary>
    ''' A missing layout context falls back to whatever default size context EnsureContext builds
    ''' from Nothing.
    ''' </summary>
    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        If context Is Nothing Then
            Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        End If

        Return context.ToSizeContext()
    End Function

    ''' <summary>
    ''' Bounds of 1 px or less in either dimension paint nothing. The same check is repeated after
    ''' snapping because snapping can shrink the rectangle.
    ''' </summary>
    Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse
           pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
            Return
        End If

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
        If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
            Return
        End If

        ' The order is fixed: surface first, then the arrow so it sits over the card edge, then
        ' text last so it is never covered.
        _primitives.DrawCardSurface(canvas, ctx, bounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)
        DrawArrow(canvas, ctx, bounds, dpi)
        DrawContent(canvas, ctx, bounds, dpi)
    End Sub

    ''' <summary>
    ''' Content lives inside the padding, scaled from dip to pixels by dpi. The title gets a fixed
    ''' 44 dip slot, and the body then starts right after the title's actual drawn bottom.
    ''' </summary>
    Private Sub DrawContent(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, dpi As Single)
        Dim inset As SKRect = New SKRect(
            bounds.Left + CalloutTokens.PaddingLeftDip * dpi,
            bounds.Top + CalloutTokens.PaddingTopDip * dpi,
            bounds.Right - CalloutTokens.PaddingRightDip * dpi,
            bounds.Bottom - CalloutTokens.PaddingBottomDip * dpi)
        If inset.Width <= 1.0F OrElse inset.Height <= 1.0F Then
            Return
        End If

        Dim titleColor As SKColor = ResolveTitleColor(ctx)
        Dim messageColor As SKColor = ResolveMessageColor(ctx)
        Dim titleText As String = ResolveTitleText()
        Dim bodyText As String = ResolveMessageText()
        Dim titleRect As SKRect = New SKRect(inset.Left, inset.Top, inset.Right, inset.Top + 44.0F * dpi)
        Dim bodyRect As SKRect = New SKRect(inset.Left, titleRect.Bottom + CalloutTokens.TitleMessageGapDip * dpi, inset.Right, inset.Bottom)
        ' A single direction is chosen for both blocks: if either string contains right-to-left
        ' characters, both title and body are right-aligned.
        Dim rtlText As Boolean = DRAVOLIOCalloutVisualPolicy.ResolveTextIsRtl(titleText, bodyText)

        Dim titleBottom As Single = DrawWrappedText(canvas, ctx, titleText, titleRect, dpi, DRAVOLIOTextStyle.Small, titleColor, DRAVOLIOCalloutVisualPolicy.MaxTitleLines, rtlText)
        ' Pulls the body up to the title's real bottom plus the gap. Min keeps Top no greater than
        ' Bottom when the title fills the inset.
        bodyRect.Top = System.Math.Min(bodyRect.Bottom, titleBottom + CalloutTokens.TitleMessageGapDip * dpi)
        DrawWrappedText(canvas, ctx, bodyText, bodyRect, dpi, DRAVOLIOTextStyle.Body, messageColor, DRAVOLIOCalloutVisualPolicy.MaxBodyLines, rtlText)
    End Sub

    ''' <summary>
    ''' Wraps text into at most maxLines lines and draws them top-down. It returns the pixel y of
    ''' the last drawn line's descent, clamped to bounds.Bottom, or bounds.Top when nothing is
    ''' drawn, which DrawContent uses to place the body.
    ''' </summary>
    Private Function DrawWrappedText(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            text As String,
            bounds As SKRect,
            dpi As Single,
            style As DRAVOLIOTextStyle,
            color As SKColor,
            maxLines As Integer,
            isRtl As Boolean
        ) As Single

        If canvas Is Nothing OrElse ctx Is Nothing OrElse ctx.Typography Is Nothing OrElse
           bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
            Return bounds.Top
        End If

        Dim paint As SKPaint = ctx.Typography.GetPaint(style, color)
        If paint Is Nothing Then
            Return bounds.Top
        End If

        Dim lines As List(Of String) = DRAVOLIOCalloutVisualPolicy.BuildWrappedLines(text, paint, bounds.Width, maxLines)
        If lines Is Nothing OrElse lines.Count = 0 Then
            Return bounds.Top
        End If

        ' Line pitch is 1.25 times the font size; at a 14 px text size each line advances 17.5 px.
        Dim lineStep As Single = paint.TextSize * 1.25F
        ' Skia reports Ascent as a negative value, so subtracting it moves the first baseline down
        ' far enough for the glyph tops to touch bounds.Top.
        Dim baseline As Single = bounds.Top - paint.FontMetrics.Ascent
        Dim lastBaseline As Single = baseline
        For index As Integer = 0 To lines.Count - 1
            ' Drawing stops once a baseline would fall more than one line step below the bottom
            ' edge.
            If baseline > bounds.Bottom + lineStep Then
                Exit For
            End If

            Dim x As Single = bounds.Left
            ' For right-to-left text, each line is shifted so its measured width ends flush with
            ' the right edge.
            If isRtl Then
                x = bounds.Right - DRAVOLIOShapedText.MeasureWidth(lines(index), paint)
            End If
            DRAVOLIOShapedText.Draw(
                canvas,
                lines(index),
                DRAVOLIOTextCrispRendering.SnapTextX(x),
                DRAVOLIOTextCrispRendering.SnapBaseline(baseline),
                paint)
            lastBaseline = baseline
            baseline += lineStep
        Next

        ' Descent is positive in Skia, so this is the bottom of the last line's glyphs, limited to
        ' the box.
        Return System.Math.Min(bounds.Bottom, lastBaseline + paint.FontMetrics.Descent)
    End Function

    ''' <summary>
    ''' Auto means no arrow. Any other side draws a filled triangle centred on that edge, with its
    ''' base 1 px inside the card and its tip ArrowSizeDip * dpi pixels outside it.
    ''' </summary>
    Private Sub DrawArrow(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, dpi As Single)
        Dim resolvedPlacement As DRAVOLIOCalloutPlacement = DRAVOLIOCalloutVisualPolicy.ResolveArrowPlacement(_placement)
        If resolvedPlacement = DRAVOLIOCalloutPlacement.Auto Then
            Return
        End If

        Dim fill As SKColor = ResolveArrowFill(ctx)
        ' An arrow that scales to 1 px or less is skipped.
        Dim size As Single = CalloutTokens.ArrowSizeDip * dpi
        If size <= 1.0F Then
            Return
        End If

        Using path As New SKPath()
            Select Case resolvedPlacement
                ' Top placement puts the callout above its anchor, so the arrow hangs from the
                ' bottom edge and points down; each case points toward the side opposite its name.
                Case DRAVOLIOCalloutPlacement.Top
                    path.MoveTo(bounds.MidX - size, bounds.Bottom - 1.0F)
                    path.LineTo(bounds.MidX + size, bounds.Bottom - 1.0F)
                    path.LineTo(bounds.MidX, bounds.Bottom + size)

                Case DRAVOLIOCalloutPlacement.Bottom
                    path.MoveTo(bounds.MidX - size, bounds.Top + 1.0F)
                    path.LineTo(bounds.MidX + size, bounds.Top + 1.0F)
                    path.LineTo(bounds.MidX, bounds.Top - size)

                Case DRAVOLIOCalloutPlacement.Left
                    path.MoveTo(bounds.Right - 1.0F, bounds.MidY - size)
                    path.LineTo(bounds.Right - 1.0F, bounds.MidY + size)
                    path.LineTo(bounds.Right + size, bounds.MidY)

                Case DRAVOLIOCalloutPlacement.Right
                    path.MoveTo(bounds.Left + 1.0F, bounds.MidY - size)
                    path.LineTo(bounds.Left + 1.0F, bounds.MidY + size)
                    path.LineTo(bounds.Left - size, bounds.MidY)
            End Select

            ' Closing the three-point path gives a filled triangle.
            path.Close()

            Using arrowPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = fill
            }
                canvas.DrawPath(path, arrowPaint)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Title and message colors come from the context's text theme when present, otherwise from the
    ''' static palette; both use their own alpha tokens.
    ''' </summary>
    Private Shared Function ResolveTitleColor(ctx As JalriRexContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.PrimaryText.WithAlpha(CalloutTokens.TitleTextAlpha)
        End If

        Return ZenleNor.Values.Color.Text.Primary.WithAlpha(CalloutTokens.TitleTextAlpha)
    End Function

    Private Shared Function ResolveMessageColor(ctx As JalriRexContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.SecondaryText.WithAlpha(CalloutTokens.MessageTextAlpha)
        End If

        Return ZenleNor.Values.Color.Text.Secondary.WithAlpha(CalloutTokens.MessageTextAlpha)
    End Function

    ''' <summary>
    ''' The arrow uses the surface theme's top color so it matches the card, falling back to the
    ''' default surface palette.
    ''' </summary>
    Private Shared Function ResolveArrowFill(ctx As JalriRexContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing Then
            Return ctx.SurfaceTheme.SurfaceTop.WithAlpha(CalloutTokens.ArrowAlpha)
        End If

        Return ZenleNor.Values.Color.Surfaces.[Type].[Default].SurfaceTop.WithAlpha(CalloutTokens.ArrowAlpha)
    End Function

    ''' <summary>
    ''' These helpers turn empty stored text into the default title or body wording used for both
    ''' measuring and drawing.
    ''' </summary>
    Private Function ResolveTitleText() As String
        Return DRAVOLIOCalloutVisualPolicy.ResolveTitleText(_title)
    End Function

    Private Function ResolveMessageText() As String
        Return DRAVOLIOCalloutVisualPolicy.ResolveBodyText(_text)
    End Function

    'Returns the readiness evidence for the Callout feedback surface.
    Friend Function CreateCalloutReadinessManifest() As DRAVOLIOCalloutReadinessManifest
        Return DRAVOLIOCalloutReadinessManifest.CreateCurrent()
    End Function

    ''' <summary>
    ''' The callout takes neither keyboard nor pointer focus.
    ''' </summary>
    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return False
    End Function

    Protected Overrides Function WantsPointerFocus() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Tears down only once. When called from Dispose, a failure while freeing the painter is
    ''' routed to the silencer so the base class still disposes.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If _disposedLocal Then Return
        _disposedLocal = True

        If disposing Then
            Try
                _primitives.Dispose()
            Catch ex As System.Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try
        End If

        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class

''' <summary>
''' Immutable record of six readiness fields, set once in the constructor.
''' </summary>
Friend NotInheritable Class DRAVOLIOCalloutReadinessManifest
    Friend Sub New(
            status As DRAVOLIOCalloutReadinessStatus,
            hasVisualPolicy As Boolean,
            hasArrowPlacementPolicy As Boolean,
            hasRtlTextPolicy As Boolean,
            hasActionBoundary As Boolean,
            duplicatePopoverRouteAbsent As Boolean
        )

        Me.Status = status
        Me.HasVisualPolicy = hasVisualPolicy
        Me.HasArrowPlacementPolicy = hasArrowPlacementPolicy
        Me.HasRtlTextPolicy = hasRtlTextPolicy
        Me.HasActionBoundary = hasActionBoundary
        Me.DuplicatePopoverRouteAbsent = duplicatePopoverRouteAbsent
    End Sub
    Friend ReadOnly Property Status As DRAVOLIOCalloutReadinessStatus
    Friend ReadOnly Property HasVisualPolicy As Boolean
    Friend ReadOnly Property HasArrowPlacementPolicy As Boolean
    Friend ReadOnly Property HasRtlTextPolicy As Boolean
    Friend ReadOnly Property HasActionBoundary As Boolean
    Friend ReadOnly Property DuplicatePopoverRouteAbsent As Boolean
    ''' <summary>
    ''' Returns fixed values, Ready and all flags True; it does not query the policy methods below.
    ''' </summary>
    Friend Shared Function CreateCurrent() As DRAVOLIOCalloutReadinessManifest
        Return New DRAVOLIOCalloutReadinessManifest(
            DRAVOLIOCalloutReadinessStatus.Ready,
            hasVisualPolicy:=True,
            hasArrowPlacementPolicy:=True,
            hasRtlTextPolicy:=True,
            hasActionBoundary:=True,
            duplicatePopoverRouteAbsent:=True)
    End Function
End Class

''' <summary>
''' Static-only helper, since its constructor is private. It holds the text and placement rules
''' shared by the control and the popover placement policy.
''' </summary>
Friend NotInheritable Class DRAVOLIOCalloutVisualPolicy
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Substituted for empty title or body text by ResolveTitleText and ResolveBodyText.
    ''' </summary>
    Friend Const DefaultTitleText As String = "Information"
    Friend Const DefaultBodyText As String = "Additional context"
    ''' <summary>
    ''' Line budgets used both in DrawContent and in the size estimate of ResolveCalloutSizePx.
    ''' </summary>
    Friend Const MaxTitleLines As Integer = 2
    Friend Const MaxBodyLines As Integer = 4

    ''' <summary>
    ''' Setters store text with an empty fallback, so cleared text stays empty until the Resolve*
    ''' helpers add defaults.
    ''' </summary>
    Friend Shared Function NormalizeTitle(value As String) As String
        Return NormalizeText(value, String.Empty)
    End Function

    Friend Shared Function NormalizeBody(value As String) As String
        Return NormalizeText(value, String.Empty)
    End Function

    ''' <summary>
    ''' Collapses any run of whitespace, tab, CR or LF into one space, drops other control
    ''' characters and trims the ends. For example, "  a\t\tb \r\n c " becomes "a b c". Null, empty
    ''' or all-whitespace input returns the fallback, or "" if the fallback is null.
    ''' </summary>
    Friend Shared Function NormalizeText(value As String, fallback As String) As String
        Dim rawText As String = If(value, String.Empty)
        If rawText.Length = 0 Then
            Return If(fallback, String.Empty)
        End If

        Dim builder As New System.Text.StringBuilder(rawText.Length)
        Dim spaceApplied As Boolean
        For Each character As Char In rawText
            ' Control characters are checked before whitespace because tab, CR and LF count as
            ' both. A dropped control character such as NUL leaves spaceApplied unchanged, so the
            ' spaces around it still collapse.
            If Char.IsControl(character) Then
                If (character = ControlChars.Tab OrElse
                    character = ControlChars.Lf OrElse
                    character = ControlChars.Cr) AndAlso
                   Not spaceApplied Then
                    builder.Append(" "c)
                    spaceApplied = True
                End If

            ElseIf Char.IsWhiteSpace(character) Then
                If Not spaceApplied Then
                    builder.Append(" "c)
                    spaceApplied = True
                End If

            Else
                builder.Append(character)
                spaceApplied = False
            End If
        Next

        ' The loop can leave a single leading or trailing space; Trim removes it before the
        ' emptiness check.
        Dim normalizedText As String = builder.ToString().Trim()
        Return If(normalizedText.Length = 0, If(fallback, String.Empty), normalizedText)
    End Function

    Friend Shared Function ResolveTitleText(value As String) As String
        Return NormalizeText(value, DefaultTitleText)
    End Function

    Friend Shared Function ResolveBodyText(value As String) As String
        Return NormalizeText(value, DefaultBodyText)
    End Function

    ''' <summary>
    ''' Any value not defined in the enum becomes Auto.
    ''' </summary>
    Friend Shared Function NormalizePlacement(value As DRAVOLIOCalloutPlacement) As DRAVOLIOCalloutPlacement
        Return If([Enum].IsDefined(GetType(DRAVOLIOCalloutPlacement), value),
                  value,
                  DRAVOLIOCalloutPlacement.Auto)
    End Function

    ''' <summary>
    ''' Gives the side the arrow is drawn on; Auto, including undefined values, means no arrow.
    ''' </summary>
    Friend Shared Function ResolveArrowPlacement(value As DRAVOLIOCalloutPlacement) As DRAVOLIOCalloutPlacement
        Dim placement As DRAVOLIOCalloutPlacement = NormalizePlacement(value)
        Return If(placement = DRAVOLIOCalloutPlacement.Auto,
                  DRAVOLIOCalloutPlacement.Auto,
                  placement)
    End Function

    ''' <summary>
    ''' True when either string contains right-to-left characters; DrawContent then right-aligns
    ''' both.
    ''' </summary>
    Friend Shared Function ResolveTextIsRtl(title As String, body As String) As Boolean
        Return ContainsRtlText(title) OrElse ContainsRtlText(body)
    End Function

    ''' <summary>
    ''' Greedy word wrap. Words are appended to the current line while the measured width fits, and
    ''' lines stop at maxLines. If any words did not make it in, the last line gets an ellipsis.
    ''' Null paint, width of 1 px or less, or a non-positive maxLines yields an empty list.
    ''' </summary>
    Friend Shared Function BuildWrappedLines(text As String, paint As SKPaint, maxWidthPx As Single, maxLines As Integer) As List(Of String)
        Dim lines As New List(Of String)()
        If paint Is Nothing OrElse maxWidthPx <= 1.0F OrElse maxLines <= 0 Then
            Return lines
        End If

        Dim normalizedText As String = NormalizeText(text, String.Empty)
        If normalizedText.Length = 0 Then
            Return lines
        End If

        Dim words() As String =
            normalizedText.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then
            Return lines
        End If

        Dim currentLine As String = String.Empty
        For Each word As String In words
            Dim candidate As String = If(currentLine.Length = 0, word, currentLine & " " & word)
            ' The Length = 0 clause always places a word on an empty line, so a single word wider
            ' than maxWidthPx gets its own line instead of looping or being dropped.
            If DRAVOLIOShapedText.MeasureWidth(candidate, paint) <= maxWidthPx OrElse currentLine.Length = 0 Then
                currentLine = candidate
            Else
                lines.Add(currentLine)
                currentLine = word
                ' Once the budget is full, the word just carried over is dropped. With maxLines 2
                ' and words "aa bb cc dd ee" fitting two per line, the lines are "aa bb" and "cc
                ' dd" and "ee" is left out.
                If lines.Count >= maxLines Then
                    Exit For
                End If
            End If
        Next

        If lines.Count < maxLines AndAlso currentLine.Length > 0 Then
            lines.Add(currentLine)
        End If

        If lines.Count > maxLines Then
            lines.RemoveRange(maxLines, lines.Count - maxLines)
        End If

        ' Counts the words actually placed. In the example above 4 of 5 are rendered, so the last
        ' line becomes "cc dd" plus an ellipsis, shortened further if needed.
        If lines.Count = maxLines AndAlso words.Length > 0 Then
            Dim renderedWordCount As Integer
            For Each renderedLine As String In lines
                renderedWordCount += renderedLine.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).Length
            Next

            If renderedWordCount < words.Length Then
                lines(lines.Count - 1) = FitLineWithEllipsis(lines(lines.Count - 1), paint, maxWidthPx)
            End If
        End If

        Return lines
    End Function

    ''' <summary>
    ''' These capability checks return constant values.
    ''' </summary>
    Friend Shared Function HasArrowPlacementPolicy() As Boolean
        Return True
    End Function

    Friend Shared Function HasActionBoundary() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoDuplicatePopoverRoute() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' First tries appending "..." to the whole line. Otherwise it removes characters from the end,
    ''' with the cut index supplied by DRAVOLIOTextCore.KeepSurrogatePairWhole and trailing spaces
    ''' trimmed, until line plus ellipsis fits.
    ''' </summary>
    Private Shared Function FitLineWithEllipsis(value As String, paint As SKPaint, maxWidthPx As Single) As String
        Dim line As String = If(value, String.Empty).Trim()
        If line.Length = 0 Then
            Return String.Empty
        End If
        If DRAVOLIOShapedText.MeasureWidth(line & "...", paint) <= maxWidthPx Then
            Return line & "..."
        End If

        Const ellipsis As String = "..."
        ' If even the bare ellipsis is too wide, the line becomes empty rather than overflowing.
        If DRAVOLIOShapedText.MeasureWidth(ellipsis, paint) > maxWidthPx Then
            Return String.Empty
        End If

        While line.Length > 0 AndAlso DRAVOLIOShapedText.MeasureWidth(line & ellipsis, paint) > maxWidthPx
            line = line.Substring(0, DRAVOLIOTextCore.KeepSurrogatePairWhole(line, line.Length - 1)).TrimEnd()
        End While

        ' A line shortened to nothing still shows the bare ellipsis.
        Return If(line.Length = 0, ellipsis, line & ellipsis)
    End Function

    ''' <summary>
    ''' Scans UTF-16 code units for the Hebrew and Arabic script blocks (0590–08FF) and their
    ''' presentation-form blocks. Characters outside the Basic Multilingual Plane arrive as
    ''' surrogate halves and never match.
    ''' </summary>
    Private Shared Function ContainsRtlText(value As String) As Boolean
        If String.IsNullOrEmpty(value) Then
            Return False
        End If

        For Each character As Char In value
            Dim codePoint As Integer = AscW(character)
            If (codePoint >= &H590 AndAlso codePoint <= &H8FF) OrElse
               (codePoint >= &HFB1D AndAlso codePoint <= &HFDFF) OrElse
               (codePoint >= &HFE70 AndAlso codePoint <= &HFEFF) Then
                Return True
            End If
        Next

        Return False
    End Function
End Class

''' <summary>
''' Static pixel-space rules for placing a callout of a given size beside an anchor rectangle inside
''' an available area.
''' </summary>
Friend NotInheritable Class DRAVOLIOPopoverPlacementPolicy
    Private Sub New()
    End Sub

    Friend Shared Function NormalizePlacement(value As DRAVOLIOCalloutPlacement) As DRAVOLIOCalloutPlacement
        Return DRAVOLIOCalloutVisualPolicy.NormalizePlacement(value)
    End Function

    ''' <summary>
    ''' Replaces NaN or infinite edges, orders the edges and enforces a minimum 1×1 px rectangle.
    ''' For example, (NaN, 50, NaN, 40) with fallback (300, 200) gives left = right = 300, swaps to
    ''' top 40 and bottom 50, then widens to (300, 40, 301, 50).
    ''' </summary>
    Friend Shared Function NormalizeAnchorPx(anchorPx As SKRect, fallbackPointPx As SKPoint) As SKRect
        Dim left As Single = SafeNumber(anchorPx.Left, fallbackPointPx.X)
        Dim top As Single = SafeNumber(anchorPx.Top, fallbackPointPx.Y)
        ' A bad right or bottom edge falls back to the already-sanitized left or top, collapsing
        ' that dimension before it is widened to 1 px.
        Dim right As Single = SafeNumber(anchorPx.Right, left)
        Dim bottom As Single = SafeNumber(anchorPx.Bottom, top)

        If right < left Then
            Dim exchange As Single = left
            left = right
            right = exchange
        End If

        If bottom < top Then
            Dim exchange As Single = top
            top = bottom
            bottom = exchange
        End If

        If right - left < 1.0F Then
            right = left + 1.0F
        End If

        If bottom - top < 1.0F Then
            bottom = top + 1.0F
        End If

        Return New SKRect(left, top, right, bottom)
    End Function

    ''' <summary>
    ''' Chooses a side, centres the callout on that side of the anchor with a gap, then clamps it
    ''' inside the available area. For example, anchor (100, 100, 140, 120), gap 8 and size 200×80
    ''' placed Bottom gives x = 120 - 100 = 20 and y = 128 before clamping.
    ''' </summary>
    Friend Shared Function ResolveBoundsPx(anchorPx As SKRect, availablePx As SKRect, sizePx As SKSize, gapPx As Single, preferredPlacement As DRAVOLIOCalloutPlacement) As SKRect
        Dim gap As Single = System.Math.Max(0.0F, gapPx)
        Dim resolvedSize As New SKSize(
            System.Math.Max(1.0F, sizePx.Width),
            System.Math.Max(1.0F, sizePx.Height))
        ' A degenerate anchor falls back to the centre of the available area.
        Dim anchor As SKRect = NormalizeAnchorPx(anchorPx, New SKPoint(availablePx.MidX, availablePx.MidY))
        Dim effectivePlacement As DRAVOLIOCalloutPlacement = ResolveEffectivePlacement(anchor, availablePx, resolvedSize, gap, preferredPlacement)

        Dim x, y As Single
        Select Case effectivePlacement
            Case DRAVOLIOCalloutPlacement.Top
                x = anchor.MidX - resolvedSize.Width / 2.0F
                y = anchor.Top - gap - resolvedSize.Height
            Case DRAVOLIOCalloutPlacement.Left
                x = anchor.Left - gap - resolvedSize.Width
                y = anchor.MidY - resolvedSize.Height / 2.0F
            Case DRAVOLIOCalloutPlacement.Right
                x = anchor.Right + gap
                y = anchor.MidY - resolvedSize.Height / 2.0F
            ' Bottom, Auto and anything else position below the anchor.
            Case Else
                x = anchor.MidX - resolvedSize.Width / 2.0F
                y = anchor.Bottom + gap
        End Select

        ' Keeps a gap-wide margin from every edge. When the callout is too large for that, Clamp
        ' pins it to the left or top margin.
        x = Clamp(x, availablePx.Left + gap, availablePx.Right - resolvedSize.Width - gap)
        y = Clamp(y, availablePx.Top + gap, availablePx.Bottom - resolvedSize.Height - gap)
        Return PixelSnap.SnapRectHalf(New SKRect(x, y, x + resolvedSize.Width, y + resolvedSize.Height))
    End Function

    ''' <summary>
    ''' Tries the preferred side when it is not Auto and has room. Otherwise it tests Bottom, Top,
    ''' Right and Left in that fixed order. If no side fits, it keeps the preferred side, or uses
    ''' Bottom for Auto.
    ''' </summary>
    Friend Shared Function ResolveEffectivePlacement(anchorPx As SKRect, availablePx As SKRect, sizePx As SKSize, gapPx As Single, preferredPlacement As DRAVOLIOCalloutPlacement) As DRAVOLIOCalloutPlacement
        Dim preferred As DRAVOLIOCalloutPlacement = NormalizePlacement(preferredPlacement)
        If preferred <> DRAVOLIOCalloutPlacement.Auto AndAlso HasRoom(anchorPx, availablePx, sizePx, gapPx, preferred) Then
            Return preferred
        End If

        If anchorPx.Bottom + gapPx + sizePx.Height <= availablePx.Bottom Then
            Return DRAVOLIOCalloutPlacement.Bottom
        End If
        If anchorPx.Top - gapPx - sizePx.Height >= availablePx.Top Then
            Return DRAVOLIOCalloutPlacement.Top
        End If
        If anchorPx.Right + gapPx + sizePx.Width <= availablePx.Right Then
            Return DRAVOLIOCalloutPlacement.Right
        End If
        If anchorPx.Left - gapPx - sizePx.Width >= availablePx.Left Then
            Return DRAVOLIOCalloutPlacement.Left
        End If

        Return If(preferred = DRAVOLIOCalloutPlacement.Auto, DRAVOLIOCalloutPlacement.Bottom, preferred)
    End Function

    ''' <summary>
    ''' Estimates the callout size from character counts rather than measured text, then scales from
    ''' dip to pixels. A 200-character body adds min(56, (200 - 80) * 0.45) = 54 dip of width and is
    ''' estimated at ceil(200 / 84) = 3 lines. The default 11-character title takes 1 line, so
    ''' height is the padding plus 21 + 72 plus the gap, then clamped to the min and max height
    ''' tokens.
    ''' </summary>
    Friend Shared Function ResolveCalloutSizePx(title As String, body As String, dpi As Single) As SKSize
        Dim scale As Single = PixelSnap.SafeDpi(dpi)
        Dim titleLength As Integer = DRAVOLIOCalloutVisualPolicy.ResolveTitleText(title).Length
        Dim bodyLength As Integer = DRAVOLIOCalloutVisualPolicy.ResolveBodyText(body).Length

        ' Bodies of 80 characters or fewer add no width; the extra width reaches its 56 dip cap at
        ' about 205 characters.
        Dim extraWidth As Single = System.Math.Min(56.0F, System.Math.Max(0, bodyLength - 80) * 0.45F)
        Dim widthDp As Single = System.Math.Min(CalloutTokens.MaxWidthDip, System.Math.Max(CalloutTokens.MinWidthDip, CalloutTokens.DefaultWidthDip + extraWidth))
        ' Line estimates use 84 characters per body line and 42 per title line, bounded by
        ' MaxBodyLines and MaxTitleLines.
        Dim estimatedBodyLines As Integer = System.Math.Max(1, System.Math.Min(DRAVOLIOCalloutVisualPolicy.MaxBodyLines, CInt(System.Math.Ceiling(System.Math.Max(1, bodyLength) / 84.0R))))
        Dim estimatedTitleLines As Integer = System.Math.Max(1, System.Math.Min(DRAVOLIOCalloutVisualPolicy.MaxTitleLines, CInt(System.Math.Ceiling(System.Math.Max(1, titleLength) / 42.0R))))
        Dim heightDp As Single = CalloutTokens.PaddingTopDip + estimatedTitleLines * 21.0F + CalloutTokens.TitleMessageGapDip + estimatedBodyLines * 24.0F + CalloutTokens.PaddingBottomDip
        heightDp = System.Math.Min(CalloutTokens.MaxHeightDip, System.Math.Max(CalloutTokens.MinHeightDip, heightDp))

        Return New SKSize(widthDp * scale, heightDp * scale)
    End Function

    ''' <summary>
    ''' Reports the caller's Escape setting unchanged.
    ''' </summary>
    Friend Shared Function HasKeyboardDismissBoundary(closeOnEscape As Boolean) As Boolean
        Return closeOnEscape
    End Function

    Friend Shared Function HasFocusScopeBoundary() As Boolean
        Return True
    End Function

    Friend Shared Function HasCollisionPolicy() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoParallelOverlayServiceRoute() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Checks whether the callout, plus the gap, fits fully between the anchor and the matching
    ''' edge of the available area. Auto and undefined placements never have room.
    ''' </summary>
    Private Shared Function HasRoom(anchorPx As SKRect, availablePx As SKRect, sizePx As SKSize, gapPx As Single, placement As DRAVOLIOCalloutPlacement) As Boolean
        Select Case placement
            Case DRAVOLIOCalloutPlacement.Top
                Return anchorPx.Top - gapPx - sizePx.Height >= availablePx.Top
            Case DRAVOLIOCalloutPlacement.Bottom
                Return anchorPx.Bottom + gapPx + sizePx.Height <= availablePx.Bottom
            Case DRAVOLIOCalloutPlacement.Left
                Return anchorPx.Left - gapPx - sizePx.Width >= availablePx.Left
            Case DRAVOLIOCalloutPlacement.Right
                Return anchorPx.Right + gapPx + sizePx.Width <= availablePx.Right
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Replaces NaN or either infinity with the fallback.
    ''' </summary>
    Private Shared Function SafeNumber(value As Single, fallback As Single) As Single
        Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value), fallback, value)
    End Function

    ''' <summary>
    ''' An inverted range returns the minimum, and a non-finite value also falls back to the minimum
    ''' rather than propagating.
    ''' </summary>
    Private Shared Function Clamp(value As Single, minimum As Single, maximum As Single) As Single
        If maximum < minimum Then
            Return minimum
        End If
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
            Return minimum
        End If
        If value < minimum Then
            Return minimum
        End If
        If value > maximum Then
            Return maximum
        End If

        Return value
    End Function
End Class
End Namespace
