' Turns an ordered list of media-toolbar button specs into pixel rectangles, then colors and
' paints each button surface with SkiaSharp. DRAVOLIOMediaButtonStripLayoutResolver picks the
' largest size profile whose measured strip width fits the lane, and Build places the buttons in
' one row. Each resulting DRAVOLIOMediaButtonModel carries its rect and Compact flag.
' DRAVOLIOMediaButtonLayoutResolver uses them to derive a corner radius and the icon/label
' placement. DRAVOLIOMediaButtonPaletteResolver turns a visual style plus interaction state into
' colors. DRAVOLIOMediaButtonSurfacePainter draws the surface layers in a fixed back-to-front
' order using that palette.
Imports SkiaSharp
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports ZenleNor.Rendering
Imports ZenleNor.Values

Namespace ZenleNor.Components

    ''' <summary>
    ''' Structured layout spec for one media-toolbar button before geometry is resolved.
    ''' </summary>
    Friend Structure DRAVOLIOMediaButtonSpec
        ''' <summary>
        ''' Opaque identifier copied unchanged into the resolved model so callers can map a rect
        ''' back to its action.
        ''' </summary>
        Friend ActionId As Integer
        Friend Text As String
        ''' <summary>
        ''' Adjacent specs with equal GroupIndex are separated by the profile's Gap, and any change
        ''' uses GroupGap. Only the immediately preceding spec is compared, so groups 0,1,0 produce
        ''' two group gaps.
        ''' </summary>
        Friend GroupIndex As Integer
        Friend GlyphKind As DRAVOLIOMediaButtonGlyphKind

        Friend Sub New(actionId As Integer,
                        text As String,
                        groupIndex As Integer,
                        glyphKind As DRAVOLIOMediaButtonGlyphKind)
            Me.ActionId = actionId
            ' A Nothing text is stored as an empty string, so consumers never see Nothing in Text.
            Me.Text = If(text, String.Empty)
            Me.GroupIndex = groupIndex
            Me.GlyphKind = glyphKind
        End Sub
    End Structure

    ''' <summary>
    ''' Width/height/gap tuple used by toolbar button layout and measurement.
    ''' </summary>
    Friend Structure DRAVOLIOMediaButtonStripLayoutProfile
        ''' <summary>
        ''' Width and Height are per-button sizes in pixels, already multiplied by the
        ''' dpi-and-chrome unit.
        ''' </summary>
        Friend Width As Single
        Friend Height As Single
        ''' <summary>
        ''' Gap separates buttons in the same group, and GroupGap separates the last button of one
        ''' group from the first of the next.
        ''' </summary>
        Friend Gap As Single
        Friend GroupGap As Single
        ''' <summary>
        ''' True for the square compact, tight and micro profiles. It flows into each model, where
        ''' it selects the compact radius formula and suppresses the docked vertical offset in
        ''' Build.
        ''' </summary>
        Friend Compact As Boolean

        Friend Sub New(width As Single,
                        height As Single,
                        gap As Single,
                        groupGap As Single,
                        compact As Boolean)
            Me.Width = width
            Me.Height = height
            Me.Gap = gap
            Me.GroupGap = groupGap
            Me.Compact = compact
        End Sub
    End Structure

    ''' <summary>
    ''' Resolves pixel rects for the toolbar button strip.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMediaButtonStripLayoutResolver
        ''' <summary>
        ''' Private constructor; the class only exposes shared functions.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' All-or-nothing placement: it returns an empty array unless the whole strip fits, then
        ''' lays the buttons out left to right from one computed start. Spec order is kept left to
        ''' right even when isRtl is set; RTL only changes which lane edge the strip is anchored to.
        ''' </summary>
        Friend Shared Function Build(
            specs() As DRAVOLIOMediaButtonSpec,
            laneRect As SKRect,
            hostRect As SKRect,
            dpi As Single,
            isRtl As Boolean,
            floating As Boolean,
            Optional nonCompactVerticalOffsetPx As Single = 0.0F,
            Optional chromeScale As Single = 1.0F) As DRAVOLIOMediaButtonModel()
            If specs Is Nothing OrElse specs.Length = 0 Then
                Return Array.Empty(Of DRAVOLIOMediaButtonModel)()
            End If

            ' A lane of one pixel or less in either direction cannot hold a button, so nothing is
            ' laid out.
            If laneRect.Width <= 1.0F OrElse laneRect.Height <= 1.0F Then
                Return Array.Empty(Of DRAVOLIOMediaButtonModel)()
            End If

            ' A degenerate host rect falls back to the lane, so centering below still has a
            ' meaningful midpoint.
            If hostRect.Width <= 1.0F OrElse hostRect.Height <= 1.0F Then
                hostRect = laneRect
            End If

            dpi = PixelSnap.SafeDpi(dpi)
            Dim profile As DRAVOLIOMediaButtonStripLayoutProfile =
                ResolveProfile(specs, laneRect.Width, hostRect.Height, dpi, floating, chromeScale)
            Dim totalWidth As Single = Measure(specs, profile)
            If totalWidth <= 1.0F Then
                Return Array.Empty(Of DRAVOLIOMediaButtonModel)()
            End If

            ' ResolveProfile returns the micro profile even when it does not fit. This check turns
            ' that case into an empty result instead of a clipped strip. The 0.5 px tolerance
            ' matches CanFitAll.
            If totalWidth > laneRect.Width + 0.5F Then
                Return Array.Empty(Of DRAVOLIOMediaButtonModel)()
            End If

            ' Buttons are vertically centered on the host rect, not the lane.
            Dim top As Single = hostRect.MidY - profile.Height / 2.0F
            If Not floating AndAlso Not profile.Compact Then
                ' Only docked, non-compact strips take the extra downward offset, and negative
                ' offsets are clamped to zero, so this never moves buttons up.
                top += Math.Max(0.0F, nonCompactVerticalOffsetPx)
            End If

            Dim left As Single
            If floating Then
                ' Floating strips are centered on the host, then pushed back inside the lane. The
                ' right-edge clamp runs second and wins. Example: lane 0..200, host mid 20, strip
                ' width 100 gives left -30, which is clamped to 0.
                left = hostRect.MidX - totalWidth / 2.0F
                If left < laneRect.Left Then
                    left = laneRect.Left
                End If
                If left + totalWidth > laneRect.Right Then
                    left = laneRect.Right - totalWidth
                End If
            Else
                If isRtl Then
                    left = laneRect.Left
                Else
                    ' Docked left-to-right strips are right-aligned in the lane. Docked RTL strips
                    ' start at the lane's left edge.
                    left = laneRect.Right - totalWidth
                End If
            End If

            ' After the overflow check above, left can sit at most 0.5 px before the lane, so this
            ' final clamp keeps the strip's start inside the lane in every branch.
            If left < laneRect.Left Then
                left = laneRect.Left
            End If

            Dim items As New List(Of DRAVOLIOMediaButtonModel)()
            ' Sentinel for "no previous group". The i > 0 test below already ensures the first
            ' button gets no leading gap.
            Dim previousGroupIndex As Integer = Integer.MinValue
            For i As Integer = 0 To specs.Length - 1
                Dim spec As DRAVOLIOMediaButtonSpec = specs(i)
                If i > 0 Then
                    ' Spacing is the same rule Measure uses, so the placed positions add up to
                    ' totalWidth.
                    left += If(spec.GroupIndex = previousGroupIndex,
                               profile.Gap,
                               profile.GroupGap)
                End If

                Dim rect As New SKRect(
                    left,
                    top,
                    left + profile.Width,
                    top + profile.Height)
                ' Guard against float drift past the lane edge. Iteration stops and the buttons
                ' already placed are kept.
                If rect.Right > laneRect.Right + 0.5F Then
                    Exit For
                End If

                items.Add(New DRAVOLIOMediaButtonModel(
                    spec.ActionId,
                    spec.Text,
                    rect,
                    profile.Compact,
                    spec.GroupIndex,
                    spec.GlyphKind))
                ' The next button starts at this rect's right edge plus the gap added at the top
                ' of the next iteration.
                left = rect.Right
                previousGroupIndex = spec.GroupIndex
            Next

            Return items.ToArray()
        End Function

        ''' <summary>
        ''' Tries profiles from largest to smallest and returns the first whose Measure fits
        ''' availableWidth with no tolerance. The micro profile is returned unconditionally as the
        ''' last resort, so the result can still be too wide. Callers check that with Measure.
        ''' </summary>
        Friend Shared Function ResolveProfile(
            specs() As DRAVOLIOMediaButtonSpec,
            availableWidth As Single,
            hostHeight As Single,
            dpi As Single,
            floating As Boolean,
            Optional chromeScale As Single = 1.0F) As DRAVOLIOMediaButtonStripLayoutProfile
            dpi = PixelSnap.SafeDpi(dpi)

            Dim unit As Single = ResolveChromeUnitPx(dpi, chromeScale)
            ' Floating strips, and hosts no taller than the compact threshold scaled by the unit,
            ' skip the regular and dense tiles and use only the square compact ladder.
            If floating OrElse hostHeight <= MediaButtonTokens.CompactToolbarHeightThresholdDip * unit Then
                Dim compact As DRAVOLIOMediaButtonStripLayoutProfile =
                    CreateCompactProfile(dpi, chromeScale)
                If Measure(specs, compact) <= availableWidth Then
                    Return compact
                End If

                Dim tightCompact As DRAVOLIOMediaButtonStripLayoutProfile =
                    CreateTightCompactProfile(dpi, chromeScale)
                If Measure(specs, tightCompact) <= availableWidth Then
                    Return tightCompact
                End If

                Return CreateMicroCompactProfile(dpi, chromeScale)
            End If

            ' Regular and dense profiles are the only ones with Compact = False, and their widths
            ' and heights come from separate tokens.
            Dim regular As New DRAVOLIOMediaButtonStripLayoutProfile(
                MediaButtonTokens.PreferredTileWidthDip * unit,
                MediaButtonTokens.PreferredTileHeightDip * unit,
                MediaButtonTokens.PreferredTileGapDip * unit,
                MediaButtonTokens.PreferredTileGroupGapDip * unit,
                False)
            If Measure(specs, regular) <= availableWidth Then
                Return regular
            End If

            Dim narrow As New DRAVOLIOMediaButtonStripLayoutProfile(
                MediaButtonTokens.DenseTileWidthDip * unit,
                MediaButtonTokens.DenseTileHeightDip * unit,
                MediaButtonTokens.DenseTileGapDip * unit,
                MediaButtonTokens.DenseTileGroupGapDip * unit,
                False)
            If Measure(specs, narrow) <= availableWidth Then
                Return narrow
            End If

            ' When neither wide tile fits, the docked path falls through to the same compact,
            ' tight and micro sequence as the floating path.
            Dim fallbackCompact As DRAVOLIOMediaButtonStripLayoutProfile =
                CreateCompactProfile(dpi, chromeScale)
            If Measure(specs, fallbackCompact) <= availableWidth Then
                Return fallbackCompact
            End If

            Dim tightestCompact As DRAVOLIOMediaButtonStripLayoutProfile =
                CreateTightCompactProfile(dpi, chromeScale)
            If Measure(specs, tightestCompact) <= availableWidth Then
                Return tightestCompact
            End If

            Return CreateMicroCompactProfile(dpi, chromeScale)
        End Function

        ''' <summary>
        ''' Strip width is the buttons' widths plus one gap between each adjacent pair. Example with
        ''' width 40, gap 4, group gap 12 and groups 0,0,1: 40 + 4 + 40 + 12 + 40 = 136. Nothing or
        ''' empty gives 0, which Build treats as nothing to lay out.
        ''' </summary>
        Friend Shared Function Measure(
            specs() As DRAVOLIOMediaButtonSpec,
            profile As DRAVOLIOMediaButtonStripLayoutProfile) As Single
            If specs Is Nothing OrElse specs.Length = 0 Then
                Return 0.0F
            End If

            Dim total As Single = 0.0F
            Dim previousGroupIndex As Integer = Integer.MinValue
            For i As Integer = 0 To specs.Length - 1
                If i > 0 Then
                    total += If(specs(i).GroupIndex = previousGroupIndex,
                                profile.Gap,
                                profile.GroupGap)
                End If
                total += profile.Width
                previousGroupIndex = specs(i).GroupIndex
            Next

            Return total
        End Function

        ''' <summary>
        ''' Counts positions where a spec's group differs from its predecessor. Example: groups
        ''' 0,0,1,1,0 give 2. Fewer than two specs give 0.
        ''' </summary>
        Friend Shared Function CountGroupBreaks(specs() As DRAVOLIOMediaButtonSpec) As Integer
            If specs Is Nothing OrElse specs.Length < 2 Then
                Return 0
            End If

            Dim breaks As Integer = 0
            Dim previousGroupIndex As Integer = specs(0).GroupIndex
            For i As Integer = 1 To specs.Length - 1
                If specs(i).GroupIndex <> previousGroupIndex Then
                    breaks += 1
                End If
                previousGroupIndex = specs(i).GroupIndex
            Next

            Return breaks
        End Function

        ''' <summary>
        ''' Square compact profile: width and height both come from CompactSizeDip times the unit.
        ''' </summary>
        Friend Shared Function CreateCompactProfile(
            dpi As Single,
            Optional chromeScale As Single = 1.0F) As DRAVOLIOMediaButtonStripLayoutProfile
            dpi = PixelSnap.SafeDpi(dpi)
            Dim unit As Single = ResolveChromeUnitPx(dpi, chromeScale)
            Return New DRAVOLIOMediaButtonStripLayoutProfile(
                MediaButtonTokens.CompactSizeDip * unit,
                MediaButtonTokens.CompactSizeDip * unit,
                MediaButtonTokens.CompactGapDip * unit,
                MediaButtonTokens.CompactGroupGapDip * unit,
                True)
        End Function

        ''' <summary>
        ''' Predicts whether Build would place anything, using the same profile choice and 0.5 px
        ''' tolerance. It returns False for no specs or a width or height of one pixel or less.
        ''' </summary>
        Friend Shared Function CanFitAll(
            specs() As DRAVOLIOMediaButtonSpec,
            availableWidth As Single,
            hostHeight As Single,
            dpi As Single,
            floating As Boolean,
            Optional chromeScale As Single = 1.0F) As Boolean
            If specs Is Nothing OrElse specs.Length = 0 Then
                Return False
            End If
            If availableWidth <= 1.0F OrElse hostHeight <= 1.0F Then
                Return False
            End If

            Dim profile As DRAVOLIOMediaButtonStripLayoutProfile =
                ResolveProfile(specs, availableWidth, hostHeight, dpi, floating, chromeScale)
            Return Measure(specs, profile) <= availableWidth + 0.5F
        End Function

        ''' <summary>
        ''' Square profile one step smaller than compact, built the same way from the TightCompact
        ''' tokens.
        ''' </summary>
        Friend Shared Function CreateTightCompactProfile(
            dpi As Single,
            Optional chromeScale As Single = 1.0F) As DRAVOLIOMediaButtonStripLayoutProfile
            dpi = PixelSnap.SafeDpi(dpi)
            Dim unit As Single = ResolveChromeUnitPx(dpi, chromeScale)
            Return New DRAVOLIOMediaButtonStripLayoutProfile(
                MediaButtonTokens.TightCompactSizeDip * unit,
                MediaButtonTokens.TightCompactSizeDip * unit,
                MediaButtonTokens.TightCompactGapDip * unit,
                MediaButtonTokens.TightCompactGroupGapDip * unit,
                True)
        End Function

        ''' <summary>
        ''' Smallest square profile. ResolveProfile returns it when nothing larger fits, whether or
        ''' not it fits itself.
        ''' </summary>
        Friend Shared Function CreateMicroCompactProfile(
            dpi As Single,
            Optional chromeScale As Single = 1.0F) As DRAVOLIOMediaButtonStripLayoutProfile
            dpi = PixelSnap.SafeDpi(dpi)
            Dim unit As Single = ResolveChromeUnitPx(dpi, chromeScale)
            Return New DRAVOLIOMediaButtonStripLayoutProfile(
                MediaButtonTokens.MicroCompactSizeDip * unit,
                MediaButtonTokens.MicroCompactSizeDip * unit,
                MediaButtonTokens.MicroCompactGapDip * unit,
                MediaButtonTokens.MicroCompactGroupGapDip * unit,
                True)
        End Function

        ''' <summary>
        ''' Pixels per design unit: the dpi value from PixelSnap.SafeDpi times the clamped chrome
        ''' scale. Every token in this class is multiplied by this value.
        ''' </summary>
        Private Shared Function ResolveChromeUnitPx(
            dpi As Single,
            chromeScale As Single) As Single
            Return PixelSnap.SafeDpi(dpi) * SanitizeChromeScale(chromeScale)
        End Function

        ''' <summary>
        ''' NaN, infinite, zero or negative scales fall back to 1. Other values are clamped to
        ''' 0.72..1.24, for example 1.5 becomes 1.24 and 0.5 becomes 0.72.
        ''' </summary>
        Private Shared Function SanitizeChromeScale(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                Return 1.0F
            End If
            Return Math.Min(1.24F, Math.Max(0.72F, value))
        End Function

    End Class

    ''' <summary>
    ''' Fully resolved layout model for one media-toolbar button.
    ''' </summary>
    Friend Structure DRAVOLIOMediaButtonModel
        ''' <summary>
        ''' Copied from the spec, together with Text, GroupIndex and GlyphKind. Only Rect and
        ''' Compact come from layout.
        ''' </summary>
        Friend ActionId As Integer
        Friend Text As String
        ''' <summary>
        ''' Absolute pixel rect in the same space as the lane and host rects passed to Build.
        ''' </summary>
        Friend Rect As SKRect
        Friend Compact As Boolean
        Friend GroupIndex As Integer
        Friend GlyphKind As DRAVOLIOMediaButtonGlyphKind

        Friend Sub New(actionId As Integer,
                        text As String,
                        rect As SKRect,
                        compact As Boolean,
                        groupIndex As Integer,
                        glyphKind As DRAVOLIOMediaButtonGlyphKind)
            Me.ActionId = actionId
            ' A Nothing text becomes an empty string, matching the spec constructor.
            Me.Text = If(text, String.Empty)
            Me.Rect = rect
            Me.Compact = compact
            Me.GroupIndex = groupIndex
            Me.GlyphKind = glyphKind
        End Sub
    End Structure

    ''' <summary>
    ''' Interaction state for one media-toolbar button.
    ''' </summary>
    Friend Structure DRAVOLIOMediaButtonState
        ''' <summary>
        ''' The palette resolver applies the flags in the order Selected, Hovered, Pressed, then not
        ''' Enabled, so a disabled button looks disabled whatever its other flags say.
        ''' </summary>
        Friend Enabled As Boolean
        Friend Hovered As Boolean
        Friend Pressed As Boolean
        Friend Selected As Boolean

        Friend Sub New(enabled As Boolean,
                        hovered As Boolean,
                        pressed As Boolean,
                        selected As Boolean)
            Me.Enabled = enabled
            Me.Hovered = hovered
            Me.Pressed = pressed
            Me.Selected = selected
        End Sub
    End Structure

    ''' <summary>
    ''' Shared geometry helpers that size a button's corners and place its icon and label inside a
    ''' resolved rect.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMediaButtonLayoutResolver
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Compact buttons get at least 12 units or 36% of the height, for a pill-like look.
        ''' Regular tiles get at most 15.5 units or 21.5% of the height. Both are capped at half the
        ''' shorter side. Example with unit 1: compact height 40 gives max(12, 14.4) = 14.4. Regular
        ''' height 80 gives min(15.5, 17.2) = 15.5.
        ''' </summary>
        Friend Shared Function ResolveRadius(rect As SKRect,
                                              dpi As Single,
                                              compact As Boolean) As Single
            Dim unit As Single = PixelSnap.SafeDpi(dpi)
            Dim radius As Single
            If compact Then
                radius = Math.Max(12.0F * unit, rect.Height * 0.36F)
            Else
                radius = Math.Min(15.5F * unit, rect.Height * 0.215F)
            End If
            Return PixelSnap.SafeRadius(Math.Min(radius, Math.Min(rect.Width, rect.Height) * 0.5F))
        End Function

        ''' <summary>
        ''' Stacks an icon above a label block and centers the pair vertically with a small downward
        ''' nudge. It then shifts the whole stack to respect a 9-unit top margin and an 8-unit
        ''' bottom margin. The bottom rule is applied last, so it wins when both cannot hold.
        ''' </summary>
        Friend Shared Function ResolveContentProfile(rect As SKRect,
                                                      dpi As Single) As DRAVOLIOMediaButtonContentProfile
            Dim unit As Single = PixelSnap.SafeDpi(dpi)
            Dim iconSize As Single = Math.Min(26.5F * unit,
                                              Math.Min(rect.Width * 0.34F,
                                                       rect.Height * 0.315F))
            ' The 23.5-unit floor is applied after the proportional cap, so on small rects the
            ' floor wins and the icon can exceed 34% of the width.
            iconSize = Math.Max(23.5F * unit, iconSize)
            Dim labelTextSize As Single = Math.Max(
                13.2F * unit,
                Math.Min(14.0F * unit, rect.Height * 0.168F))
            ' The label block is at least 19 units, or 1.52 times the text size, to leave line
            ' height around the glyphs.
            Dim labelBlockHeight As Single = Math.Max(19.0F * unit, labelTextSize * 1.52F)
            Dim labelGap As Single = Math.Max(5.2F * unit, rect.Height * 0.066F)
            Dim blockHeight As Single = iconSize + labelGap + labelBlockHeight
            ' Example with unit 1 and a 96 px tall, 80 px wide rect: icon 26.5, gap 6.336, label
            ' block 21.28, block 54.116. iconTop is then Top + 20.942 + 0.768, about Top + 21.71.
            Dim iconTop As Single = rect.Top + (rect.Height - blockHeight) * 0.5F +
                                    Math.Max(0.4F * unit, rect.Height * 0.008F)
            Dim labelTop As Single = iconTop + iconSize + labelGap
            Dim labelBottom As Single = labelTop + labelBlockHeight

            Dim minIconTop As Single = rect.Top + 9.0F * unit
            If iconTop < minIconTop Then
                ' The icon and both label edges move by the same offset, so the stack keeps its
                ' internal spacing.
                Dim offsetY As Single = minIconTop - iconTop
                iconTop += offsetY
                labelTop += offsetY
                labelBottom += offsetY
            End If

            Dim maxLabelBottom As Single = rect.Bottom - 8.0F * unit
            If labelBottom > maxLabelBottom Then
                Dim offsetY As Single = labelBottom - maxLabelBottom
                iconTop -= offsetY
                labelTop -= offsetY
                labelBottom -= offsetY
            End If

            Return New DRAVOLIOMediaButtonContentProfile() With {
                .IconSize = iconSize,
                .IconTop = iconTop,
                .LabelTop = labelTop,
                .LabelBottom = labelBottom,
                .LabelSideInset = Math.Max(5.0F * unit, rect.Width * 0.09F),
                .LabelTextSize = labelTextSize,
                .OpticalOffsetY = 0.0F
            }
        End Function

        ''' <summary>
        ''' Translates a rect by (dx, dy) without changing its size.
        ''' </summary>
        Friend Shared Function OffsetRect(rect As SKRect,
                                           dx As Single,
                                           dy As Single) As SKRect
            Return New SKRect(rect.Left + dx, rect.Top + dy,
                              rect.Right + dx, rect.Bottom + dy)
        End Function
    End Class

    ''' <summary>
    ''' Maps a style and an interaction state to the full set of colors the surface painter and
    ''' content drawing need.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMediaButtonPaletteResolver
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A Nothing style gives Nothing. Otherwise the toolbar, control and text themes of the
        ''' style are read directly.
        ''' </summary>
        Friend Shared Function Resolve(style As DRAVOLIOMediaVisualStyle,
                                        state As DRAVOLIOMediaButtonState) As DRAVOLIOMediaButtonPalette
            If style Is Nothing Then
                Return Nothing
            End If

            Dim toolbar As DRAVOLIOMediaRegionTheme = style.Toolbar
            Dim control As DRAVOLIOMediaControlTheme = style.Control
            Dim text As DRAVOLIOMediaTextTheme = style.Text
            Dim accent As SKColor = toolbar.Accent
            ' Base colors blend toolbar surface, border and sheen colors with the control fill,
            ' accent and text colors at fixed weights. Fill and stroke alphas are applied only at
            ' the end, so state changes can adjust colors and alphas independently.
            Dim topFill As SKColor = ColorMath.Mix(toolbar.SurfaceTop, control.Fill, 0.36F)
            Dim bottomFill As SKColor = ColorMath.Mix(toolbar.SurfaceMid, control.Fill, 0.3F)
            Dim stroke As SKColor = ColorMath.Mix(toolbar.BorderOuter, accent, 0.16F)
            Dim innerStroke As SKColor = ColorMath.Mix(toolbar.BorderInner, toolbar.Sheen, 0.48F)
            Dim icon As SKColor = ColorMath.Mix(text.Secondary, accent, 0.42F)
            Dim label As SKColor = ColorMath.Mix(text.Primary, text.Secondary, 0.3F)
            Dim topAlpha As Byte = 226
            Dim bottomAlpha As Byte = 206
            Dim borderAlpha As Byte = 96
            Dim insetAlpha As Byte = 54
            Dim shadowAlpha As Byte = 10
            Dim iconAlpha As Byte = 208
            Dim labelAlpha As Byte = 214

            ' The state blocks run in sequence, and each one either blends from or replaces the
            ' values left by the previous block. Hover blends onto selected colors, but its alphas
            ' overwrite the selected ones.
            If state.Selected Then
                topFill = ColorMath.Mix(topFill, accent, 0.035F)
                bottomFill = ColorMath.Mix(bottomFill, accent, 0.045F)
                stroke = ColorMath.Mix(stroke, accent, 0.18F)
                topAlpha = 236
                bottomAlpha = 216
                borderAlpha = 116
            End If

            If state.Hovered Then
                topFill = ColorMath.Mix(topFill, accent, 0.05F)
                bottomFill = ColorMath.Mix(bottomFill, accent, 0.06F)
                stroke = ColorMath.Mix(stroke, accent, 0.24F)
                icon = ColorMath.Mix(icon, accent, 0.08F)
                topAlpha = 244
                bottomAlpha = 226
                borderAlpha = 126
                insetAlpha = 68
                shadowAlpha = 12
                iconAlpha = 226
                labelAlpha = 226
            End If

            If state.Pressed Then
                ' Pressed rebuilds both fills from the toolbar surfaces, discarding any selected
                ' or hover tint. The stroke still compounds on the earlier blends.
                topFill = ColorMath.Mix(toolbar.SurfaceMid, accent, 0.04F)
                bottomFill = ColorMath.Mix(toolbar.SurfaceBottom, accent, 0.06F)
                stroke = ColorMath.Mix(stroke, accent, 0.26F)
                topAlpha = 204
                bottomAlpha = 188
                borderAlpha = 104
                insetAlpha = 48
                ' A zero shadow alpha makes the painter skip the elevation layer, so pressed
                ' buttons appear flat.
                shadowAlpha = 0
            End If

            ' Disabled is evaluated last and replaces every fill, stroke, icon and label value, so
            ' hover, pressed and selected have no visible effect on a disabled button.
            If Not state.Enabled Then
                topFill = ColorMath.Mix(toolbar.SurfaceTop, toolbar.SurfaceMid, 0.55F)
                bottomFill = ColorMath.Mix(toolbar.SurfaceMid, toolbar.SurfaceBottom, 0.45F)
                stroke = toolbar.BorderOuter
                innerStroke = toolbar.BorderInner
                icon = ColorMath.Mix(text.Disabled, accent, 0.16F)
                label = text.Disabled
                topAlpha = 148
                bottomAlpha = 132
                borderAlpha = 54
                insetAlpha = 28
                shadowAlpha = 0
                iconAlpha = 146
                labelAlpha = 150
            End If

            ' The highlight, bottom-shade and side-rim alphas depend only on Enabled. The icon and
            ' label shadows are always created fully transparent.
            Return New DRAVOLIOMediaButtonPalette() With {
                .TopFill = ColorMath.WithAlpha(topFill, topAlpha),
                .BottomFill = ColorMath.WithAlpha(bottomFill, bottomAlpha),
                .Stroke = ColorMath.WithAlpha(stroke, borderAlpha),
                .InnerStroke = ColorMath.WithAlpha(innerStroke, insetAlpha),
                .Highlight = ColorMath.WithAlpha(toolbar.Sheen, If(state.Enabled, CByte(62), CByte(24))),
                .Shadow = ColorMath.WithAlpha(toolbar.Shadow, shadowAlpha),
                .BottomShade = ColorMath.WithAlpha(toolbar.Shadow, If(state.Enabled, CByte(12), CByte(0))),
                .SideRim = ColorMath.WithAlpha(toolbar.Sheen, If(state.Enabled, CByte(20), CByte(8))),
                .IconShadow = ColorMath.WithAlpha(toolbar.Shadow, CByte(0)),
                .LabelShadow = ColorMath.WithAlpha(toolbar.Shadow, CByte(0)),
                .Icon = ColorMath.WithAlpha(icon, iconAlpha),
                .Label = ColorMath.WithAlpha(label, labelAlpha)
            }
        End Function
    End Class

    ''' <summary>
    ''' Paints a button surface as stacked rounded-rect layers, all using the same rect and radius.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMediaButtonSurfacePainter
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The draw order matters: each later layer paints over the earlier ones. Elevation goes
        ''' behind the body, and the border and top highlight go on top. Rects of one pixel or less,
        ''' or a Nothing canvas, draw nothing.
        ''' </summary>
        Friend Shared Sub Draw(canvas As SKCanvas,
                                rect As SKRect,
                                radius As Single,
                                dpi As Single,
                                palette As DRAVOLIOMediaButtonPalette)
            If canvas Is Nothing OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then
                Return
            End If

            ' The resolved dpi value is passed to every helper as the scale for offsets, blur and
            ' stroke widths.
            Dim unit As Single = PixelSnap.SafeDpi(dpi)
            DrawSoftElevation(canvas, rect, radius, unit, palette)
            DrawBody(canvas, rect, radius, palette)
            DrawBottomShade(canvas, rect, radius, unit, palette)
            DrawSideRim(canvas, rect, radius, unit, palette)
            DrawBorder(canvas, rect, radius, unit, palette)
            DrawTopHighlight(canvas, rect, radius, unit, palette)
        End Sub

        Private Shared Sub DrawSoftElevation(canvas As SKCanvas,
                                              rect As SKRect,
                                              radius As Single,
                                              dpi As Single,
                                              palette As DRAVOLIOMediaButtonPalette)
            ' Skipped when the palette's shadow is transparent, which is the case for pressed and
            ' disabled buttons.
            If palette.Shadow.Alpha = 0 Then
                Return
            End If

            ' The shadow rect keeps the button's width but moves down 1.1 units at the top and 2.2
            ' units at the bottom, so the blur shows mainly below the button.
            Dim shadowRect As New SKRect(rect.Left, rect.Top + 1.1F * dpi,
                                         rect.Right, rect.Bottom + 2.2F * dpi)
            DRAVOLIOShadowPainter.DrawImmediateBlurredRoundRectShadow(canvas, shadowRect, radius,
                                                                  3.6F * dpi, palette.Shadow)
        End Sub

        Private Shared Sub DrawBody(canvas As SKCanvas,
                                     rect As SKRect,
                                     radius As Single,
                                     palette As DRAVOLIOMediaButtonPalette)
            ' Vertical gradient from TopFill at the top edge to BottomFill at the bottom edge.
            ' Clamp keeps the end colors outside that span.
            Using shader As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(rect.MidX, rect.Top),
                New SKPoint(rect.MidX, rect.Bottom),
                New SKColor() {palette.TopFill, palette.BottomFill},
                New Single() {0.0F, 1.0F},
                SKShaderTileMode.Clamp)
                Using paint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = shader
                }
                    canvas.DrawRoundRect(rect, radius, radius, paint)
                End Using
            End Using
        End Sub

        Private Shared Sub DrawBottomShade(canvas As SKCanvas,
                                            rect As SKRect,
                                            radius As Single,
                                            dpi As Single,
                                            palette As DRAVOLIOMediaButtonPalette)
            ' Disabled palettes have a transparent bottom shade, so this layer only appears on
            ' enabled buttons.
            If palette.BottomShade.Alpha = 0 Then
                Return
            End If

            ' The shade covers roughly the lower 38% of the button, inset 1.5 units on each side
            ' and 1 unit from the bottom.
            Dim shadeRect As New SKRect(rect.Left + 1.5F * dpi,
                                        rect.Top + rect.Height * 0.62F,
                                        rect.Right - 1.5F * dpi,
                                        rect.Bottom - 1.0F * dpi)
            If shadeRect.Width <= 1.0F OrElse shadeRect.Height <= 1.0F Then
                Return
            End If

            Using clip As New SKPath()
                clip.AddRoundRect(rect, radius, radius)
                ' Save and Restore bracket the antialiased clip to the button outline, so the
                ' shade cannot spill past rounded corners and later layers draw unclipped.
                canvas.Save()
                canvas.ClipPath(clip, SKClipOperation.Intersect, True)
                Using shader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(shadeRect.MidX, shadeRect.Top),
                    New SKPoint(shadeRect.MidX, shadeRect.Bottom),
                    New SKColor() {ColorMath.WithAlpha(palette.BottomShade, 0.0F), palette.BottomShade},
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)
                    Using paint As New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = shader
                    }
                        canvas.DrawRoundRect(shadeRect,
                                              Math.Max(1.0F, radius - 2.0F * dpi),
                                              Math.Max(1.0F, radius - 2.0F * dpi),
                                              paint)
                    End Using
                End Using
                canvas.Restore()
            End Using
        End Sub

        Private Shared Sub DrawSideRim(canvas As SKCanvas,
                                        rect As SKRect,
                                        radius As Single,
                                        dpi As Single,
                                        palette As DRAVOLIOMediaButtonPalette)
            If palette.SideRim.Alpha = 0 Then
                Return
            End If

            ' The rim sits 1.2 units inside the edge, between the outer border and the inner
            ' stroke drawn later.
            Dim rimRect As SKRect = PixelSnap.InsetAll(rect, 1.2F * dpi)
            If rimRect.Width <= 1.0F OrElse rimRect.Height <= 1.0F Then
                Return
            End If

            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(0.5F, 0.64F * dpi),
                .Color = palette.SideRim
            }
                canvas.DrawRoundRect(rimRect,
                                      Math.Max(1.0F, radius - 1.2F * dpi),
                                      Math.Max(1.0F, radius - 1.2F * dpi),
                                      paint)
            End Using
        End Sub

        Private Shared Sub DrawBorder(canvas As SKCanvas,
                                       rect As SKRect,
                                       radius As Single,
                                       dpi As Single,
                                       palette As DRAVOLIOMediaButtonPalette)
            ' The outer stroke is centered on a rect inset by 0.5 units. Its half-width of at most
            ' 0.44 units keeps it inside the button bounds, except where the 0.65 px minimum
            ' applies.
            Dim borderRect As SKRect = PixelSnap.InsetAll(rect, 0.5F * dpi)
            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(0.65F, 0.88F * dpi),
                .Color = palette.Stroke
            }
                canvas.DrawRoundRect(borderRect,
                                      Math.Max(1.0F, radius - 0.5F * dpi),
                                      Math.Max(1.0F, radius - 0.5F * dpi),
                                      paint)
            End Using

            ' A second, thinner stroke 1.35 units in uses InnerStroke to draw an inner edge line
            ' just inside the border.
            Dim insetRect As SKRect = PixelSnap.InsetAll(rect, 1.35F * dpi)
            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(0.5F, 0.64F * dpi),
                .Color = palette.InnerStroke
            }
                canvas.DrawRoundRect(insetRect,
                                      Math.Max(1.0F, radius - 1.35F * dpi),
                                      Math.Max(1.0F, radius - 1.35F * dpi),
                                      paint)
            End Using
        End Sub

        Private Shared Sub DrawTopHighlight(canvas As SKCanvas,
                                             rect As SKRect,
                                             radius As Single,
                                             dpi As Single,
                                             palette As DRAVOLIOMediaButtonPalette)
            If palette.Highlight.Alpha = 0 Then
                Return
            End If

            ' The highlight band starts 3.8 units below the top, is inset 4.8 units on each side,
            ' and reaches down to the larger of 11 units or 34% of the height. A very short button
            ' can make it degenerate, and then it is skipped.
            Dim highlightRect As New SKRect(rect.Left + 4.8F * dpi,
                                            rect.Top + 3.8F * dpi,
                                            rect.Right - 4.8F * dpi,
                                            rect.Top + Math.Max(11.0F * dpi,
                                                                rect.Height * 0.34F))
            If highlightRect.Width <= 1.0F OrElse highlightRect.Height <= 1.0F Then
                Return
            End If

            Using clip As New SKPath()
                clip.AddRoundRect(rect, radius, radius)
                canvas.Save()
                ' The highlight is clipped to the button outline, like the bottom shade, and fades
                ' from the Highlight color to transparent going down.
                canvas.ClipPath(clip, SKClipOperation.Intersect, True)
                Using shader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(highlightRect.MidX, highlightRect.Top),
                    New SKPoint(highlightRect.MidX, highlightRect.Bottom),
                    New SKColor() {palette.Highlight, ColorMath.WithAlpha(palette.Highlight, 0.0F)},
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)
                    Using paint As New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = shader
                    }
                        canvas.DrawRoundRect(highlightRect,
                                              Math.Max(1.0F, radius - 3.0F * dpi),
                                              Math.Max(1.0F, radius - 3.0F * dpi),
                                              paint)
                    End Using
                End Using
                canvas.Restore()
            End Using
        End Sub

    End Class

End Namespace
