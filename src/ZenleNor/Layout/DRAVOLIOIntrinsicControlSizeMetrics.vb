' Computes the intrinsic desired, minimum and maximum sizes, content insets, and visual or hit
' overflow insets for the library's controls, all as shared functions with no state, so calls can
' come in any order. Most input lengths first pass through SanitizeLength, ClampLength,
' ResolveAvailableLength or ResolveViewportLength, which turn NaN, infinite, negative or zero
' values into zero, a fallback, a clamp bound or infinity before any arithmetic. The per-control
' methods combine these helpers with theme tokens from Values and
' DRAVOLIOComponentSizeContractTokens. Some build on each other: the data grid methods share
' NormalizeDataGridExtent, and the tabs hit inset starts from the generic touch inset.
Imports ZenleNor.Theming

Namespace ZenleNor.Layout
''' <summary>
''' A container of shared sizing rules that cannot be instantiated or inherited. Each control's
''' measure code calls the matching Resolve or Create methods and gets a fresh SKSize or
''' DRAVOLIOLayoutInset back.
''' </summary>
Friend NotInheritable Class DRAVOLIOIntrinsicControlSizeMetrics

    ''' <summary>
    ''' The visual overflow lengths, applied on every side by the inset properties below. Controls
    ''' with drawn surfaces use the smaller one, and input controls use the larger one.
    ''' </summary>
    Private Const DefaultVisualOverflowDip As Single = 2.0F
    Private Const InputVisualOverflowDip As Single = 4.0F

    ''' <summary>
    ''' The private constructor keeps callers from creating instances, since every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns a non-null context so that callers can read AvailableSize without a null check. A
    ''' missing context becomes one that is unbounded in both axes, with
    ''' DRAVOLIOControlDensity.Default, 1.0F and Nothing as its other arguments.
    ''' ResolveAvailableSize relies on this, so a null context behaves exactly like an infinite
    ''' available size.
    ''' </summary>
    Friend Shared Function EnsureContext(ByVal context As DRAVOLIOSizeContext) As DRAVOLIOSizeContext
        If context IsNot Nothing Then
            Return context
        End If

        Return New DRAVOLIOSizeContext(
            New SkiaSharp.SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
            DRAVOLIOControlDensity.Default,
            1.0F,
            Nothing)
    End Function

    ''' <summary>
    ''' Builds a new inset object on each read instead of caching one, so a caller that mutates the
    ''' result cannot affect other controls.
    ''' </summary>
    Friend Shared ReadOnly Property DefaultVisualOverflowInset As DRAVOLIOLayoutInset
        Get
            Return New DRAVOLIOLayoutInset(DefaultVisualOverflowDip)
        End Get
    End Property

    Friend Shared ReadOnly Property InputVisualOverflowInset As DRAVOLIOLayoutInset
        Get
            Return New DRAVOLIOLayoutInset(InputVisualOverflowDip)
        End Get
    End Property

    ''' <summary>
    ''' Expands the hit area symmetrically until it reaches the density's minimum touch target in
    ''' each axis. If the resolver returns 44 and the desired size is 30 by 20, the horizontal
    ''' overflow is (44 - 30) / 2 = 7 and the vertical overflow is 12. An axis already at or above
    ''' the target gets 0 because of the Math.Max floor. NaN or infinite sizes are sanitized to 0
    ''' first, which gives the full half-target.
    ''' </summary>
    Friend Shared Function CreateTouchHitOverflowInset(ByVal desiredSize As SkiaSharp.SKSize, ByVal density As DRAVOLIOControlDensity) As DRAVOLIOLayoutInset
        Dim touchTarget As Single = DRAVOLIOLayoutDensityResolver.ResolveMinimumTouchTarget(density)
        Dim horizontal As Single = Math.Max(0.0F, (touchTarget - SanitizeLength(desiredSize.Width)) * 0.5F)
        Dim vertical As Single = Math.Max(0.0F, (touchTarget - SanitizeLength(desiredSize.Height)) * 0.5F)
        Return New DRAVOLIOLayoutInset(horizontal, vertical, horizontal, vertical)
    End Function

    ''' <summary>
    ''' Same arithmetic as CreateTouchHitOverflowInset, applied to the height only. Left and right
    ''' stay 0, so the hit area never widens beyond the control.
    ''' </summary>
    Friend Shared Function CreateVerticalTouchHitOverflowInset(ByVal desiredSize As SkiaSharp.SKSize, ByVal density As DRAVOLIOControlDensity) As DRAVOLIOLayoutInset
        Dim touchTarget As Single = DRAVOLIOLayoutDensityResolver.ResolveMinimumTouchTarget(density)
        Dim vertical As Single = Math.Max(0.0F, (touchTarget - SanitizeLength(desiredSize.Height)) * 0.5F)
        Return New DRAVOLIOLayoutInset(0.0F, vertical, 0.0F, vertical)
    End Function

    ''' <summary>
    ''' Resolves each axis of the context's available size on its own against the matching fallback
    ''' axis, keeping infinity allowed. For example, an unbounded context width with a fallback
    ''' width of 200 yields 200, because a finite positive fallback beats an infinite value in
    ''' ResolveAvailableLength.
    ''' </summary>
    Friend Shared Function ResolveAvailableSize(ByVal context As DRAVOLIOSizeContext, ByVal fallbackSize As SkiaSharp.SKSize) As SkiaSharp.SKSize
        Dim safeContext As DRAVOLIOSizeContext = EnsureContext(context)
        Dim width As Single = ResolveAvailableLength(safeContext.AvailableSize.Width, fallbackSize.Width)
        Dim height As Single = ResolveAvailableLength(safeContext.AvailableSize.Height, fallbackSize.Height)
        Return New SkiaSharp.SKSize(width, height)
    End Function

    ''' <summary>
    ''' Picks the first usable length in order: a finite positive value, then a finite positive
    ''' fallback, then infinity when allowInfinity is True, and otherwise 0. Value 300 returns 300.
    ''' Value 0 with fallback 120 returns 120. Value +Infinity with fallback 120 also returns 120,
    ''' not infinity. When neither is finite and positive, the result is +Infinity if infinity is
    ''' allowed, whatever the inputs were (NaN included), and 0 if it is not.
    ''' ResolveTextInputDesiredSize passes False and treats the 0 as a signal.
    ''' </summary>
    Friend Shared Function ResolveAvailableLength(ByVal value As Single, ByVal fallback As Single, Optional ByVal allowInfinity As Boolean = True) As Single
        Dim valueIsInfinite As Boolean = (Not Single.IsNaN(value) AndAlso Single.IsPositiveInfinity(value))
        Dim fallbackIsInfinite As Boolean = (Not Single.IsNaN(fallback) AndAlso Single.IsPositiveInfinity(fallback))

        If Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value) AndAlso value > 0.0F Then
            Return value
        End If

        If Not Single.IsNaN(fallback) AndAlso Not Single.IsInfinity(fallback) AndAlso fallback > 0.0F Then
            Return fallback
        End If

        If allowInfinity AndAlso (valueIsInfinite OrElse fallbackIsInfinite) Then
            Return Single.PositiveInfinity
        End If

        If allowInfinity Then
            Return Single.PositiveInfinity
        End If

        Return 0.0F
    End Function

    ''' <summary>
    ''' Yields a bounded viewport length even when layout offers an unbounded width. An invalid or
    ''' non-positive available value is replaced by the fallback, or by the sanitized minimum when
    ''' the fallback is also unusable, and ClampLength then applies the bounds. Available 1000 with
    ''' bounds 200..600 gives 600. Available +Infinity with fallback 360 gives 360 clamped to the
    ''' same bounds.
    ''' </summary>
    Friend Shared Function ResolveViewportLength(ByVal available As Single, ByVal fallback As Single, ByVal minValue As Single, ByVal maxValue As Single) As Single
        Dim safeFallback As Single = SanitizeLength(fallback)

        If safeFallback <= 0.0F Then
            safeFallback = SanitizeLength(minValue)
        End If

        Dim approved As Single = available
        If Single.IsNaN(approved) OrElse Single.IsInfinity(approved) OrElse approved <= 0.0F Then
            approved = safeFallback
        End If

        Return ClampLength(approved, minValue, maxValue)
    End Function

    ''' <summary>
    ''' Sanitizing first means a NaN or negative overflow produces a zero inset rather than a
    ''' negative one. The Math.Max repeats the floor that SanitizeLength already guarantees.
    ''' </summary>
    Friend Shared Function CreateCollectionVisualOverflowInset(ByVal overflowDip As Single) As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(Math.Max(0.0F, SanitizeLength(overflowDip)))
    End Function

    ''' <summary>
    ''' The shared guard for lengths. NaN, both infinities and negatives all become 0, so callers
    ''' that sanitize an unbounded available width get 0, not infinity. That is why several methods
    ''' check for finiteness themselves before clamping against an available size.
    ''' </summary>
    Friend Shared Function SanitizeLength(ByVal value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
            Return 0.0F
        End If

        Return value
    End Function

    ''' <summary>
    ''' Bounds are sanitized too, and a maximum below the minimum is raised to it, so the minimum
    ''' always wins. With min 100 and max 50 every value returns 100. A NaN or negative value is
    ''' sanitized to 0 and then lifted to the minimum.
    ''' </summary>
    Friend Shared Function ClampLength(ByVal value As Single, ByVal minValue As Single, ByVal maxValue As Single) As Single
        Dim safeMinimum As Single = SanitizeLength(minValue)
        Dim safeMaximum As Single = SanitizeLength(maxValue)
        If safeMaximum < safeMinimum Then
            safeMaximum = safeMinimum
        End If

        Dim approvedValue As Single = SanitizeLength(value)
        If approvedValue < safeMinimum Then Return safeMinimum
        If approvedValue > safeMaximum Then Return safeMaximum
        Return approvedValue
    End Function

    Friend Shared Function ResolveTextInputDesiredSize(ByVal availableSize As SkiaSharp.SKSize, ByVal multiline As Boolean) As SkiaSharp.SKSize
        Dim preferredWidth As Single = If(multiline, Values.InputTokens.MultilineDefaultWidth, DRAVOLIOComponentSizeContractTokens.TextInputDefaultWidth)
        Dim preferredHeight As Single = If(multiline, Values.InputTokens.MultilineDefaultHeight, DRAVOLIOComponentSizeContractTokens.TextInputHeight)
        Dim availableWidth As Single = ResolveAvailableLength(availableSize.Width, preferredWidth, False)
        If availableWidth <= 0.0F Then availableWidth = preferredWidth
        availableWidth = Math.Min(preferredWidth, availableWidth)
        Return New SkiaSharp.SKSize(availableWidth, preferredHeight)
    End Function

    ''' <summary>
    ''' Multiline inputs take their own minimum tokens. A single-line input keeps TextInputHeight
    ''' here as well, so its minimum and desired heights are the same.
    ''' </summary>
    Friend Shared Function ResolveTextInputMinimumSize(ByVal multiline As Boolean) As SkiaSharp.SKSize
        If multiline Then
            Return New SkiaSharp.SKSize(Values.InputTokens.MultilineMinWidth, Values.InputTokens.MultilineMinHeight)
        End If
        Return New SkiaSharp.SKSize(DRAVOLIOComponentSizeContractTokens.TextInputMinWidth, DRAVOLIOComponentSizeContractTokens.TextInputHeight)
    End Function

    ''' <summary>
    ''' Left and right start from the horizontal padding token. Another 28 is added on the left when
    ''' hasLeftIcon is True, and the caller's reserved width is added on the right. A reserved width
    ''' of 20 makes the right inset PaddingX + 20, while a negative or NaN reservation adds nothing.
    ''' </summary>
    Friend Shared Function CreateTextInputContentInset(ByVal hasLeftIcon As Boolean, ByVal rightReservedWidthDip As Single) As DRAVOLIOLayoutInset
        Dim leftInset As Single = Values.InputTokens.PaddingX
        If hasLeftIcon Then leftInset += 28.0F
        Dim rightInset As Single = Values.InputTokens.PaddingX + SanitizeLength(rightReservedWidthDip)
        Return New DRAVOLIOLayoutInset(leftInset, Values.InputTokens.PaddingY, rightInset, Values.InputTokens.PaddingY)
    End Function

    ''' <summary>
    ''' Returns +Infinity when the width is unbounded or unusable, so text can be measured without
    ''' wrapping. Otherwise it subtracts the glyph, the gap and the right pad: 200 - 20 - 8 - 4
    ''' leaves 168 for the label. Each subtracted part is sanitized, and the result never goes below
    ''' 0.
    ''' </summary>
    Friend Shared Function ResolveSelectionLabelAvailableWidth(ByVal availableWidth As Single, ByVal glyphWidth As Single, ByVal labelGap As Single, ByVal textPadRight As Single) As Single
        Dim hasFiniteWidth As Boolean = Not Single.IsNaN(availableWidth) AndAlso Not Single.IsInfinity(availableWidth) AndAlso availableWidth > 0.0F
        If Not hasFiniteWidth Then Return Single.PositiveInfinity

        Return Math.Max(0.0F,
            availableWidth - SanitizeLength(glyphWidth) - SanitizeLength(labelGap) - SanitizeLength(textPadRight))
    End Function

    ''' <summary>
    ''' Same pattern for plain labels: infinity for an unbounded width, otherwise the width minus
    ''' both horizontal paddings, floored at 0. ResolveLabelDesiredSize adds the same paddings back
    ''' around the measured text.
    ''' </summary>
    Friend Shared Function ResolveLabelTextMeasureWidth(ByVal availableWidth As Single, ByVal paddingLeft As Single, ByVal paddingRight As Single) As Single
        Dim hasFiniteWidth As Boolean = Not Single.IsNaN(availableWidth) AndAlso Not Single.IsInfinity(availableWidth) AndAlso availableWidth > 0.0F
        If Not hasFiniteWidth Then Return Single.PositiveInfinity

        Return Math.Max(0.0F, availableWidth - SanitizeLength(paddingLeft) - SanitizeLength(paddingRight))
    End Function

    ''' <summary>
    ''' Desired size is the sanitized measured text plus each padding. Text measured at 80 by 16
    ''' with padding 4 on every side gives 88 by 24.
    ''' </summary>
    Friend Shared Function ResolveLabelDesiredSize(ByVal textSize As SkiaSharp.SKSize, ByVal paddingLeft As Single, ByVal paddingTop As Single, ByVal paddingRight As Single, ByVal paddingBottom As Single) As SkiaSharp.SKSize
        Dim desiredWidth As Single = SanitizeLength(textSize.Width) + SanitizeLength(paddingLeft) + SanitizeLength(paddingRight)
        Dim desiredHeight As Single = SanitizeLength(textSize.Height) + SanitizeLength(paddingTop) + SanitizeLength(paddingBottom)
        Return New SkiaSharp.SKSize(desiredWidth, desiredHeight)
    End Function

    ''' <summary>
    ''' The divider flag selects both the extra height and the minimum height tokens. Width is the
    ''' text plus TextWidthExtra, raised to DesiredMinWidth, and height is the text plus the
    ''' selected extra, raised to the selected minimum.
    ''' </summary>
    Friend Shared Function ResolveTitleDesiredSize(ByVal textSize As SkiaSharp.SKSize, ByVal drawDivider As Boolean) As SkiaSharp.SKSize
        Dim textWidth As Single = SanitizeLength(textSize.Width)
        Dim textHeight As Single = SanitizeLength(textSize.Height)
        Dim verticalPadding As Single = If(drawDivider, Values.TitleTokens.DesiredDividerExtraHeight, Values.TitleTokens.DesiredNoDividerExtraHeight)
        Dim minimumHeight As Single = If(drawDivider, Values.TitleTokens.DesiredMinHeight, Values.TitleTokens.DesiredNoDividerMinHeight)
        Return New SkiaSharp.SKSize(
            Math.Max(Values.TitleTokens.DesiredMinWidth, textWidth + Values.TitleTokens.TextWidthExtra),
            Math.Max(minimumHeight, textHeight + verticalPadding))
    End Function

    ''' <summary>
    ''' The minimum width is a fixed token that ignores text width, so a long title can shrink below
    ''' its text. The minimum height still follows the text height plus a smaller extra chosen by
    ''' the divider flag.
    ''' </summary>
    Friend Shared Function ResolveTitleMinimumSize(ByVal textSize As SkiaSharp.SKSize, ByVal drawDivider As Boolean) As SkiaSharp.SKSize
        Dim textHeight As Single = SanitizeLength(textSize.Height)
        Dim minimumVerticalInset As Single = If(drawDivider, Values.TitleTokens.MinimumDividerExtraHeight, Values.TitleTokens.MinimumNoDividerExtraHeight)
        Return New SkiaSharp.SKSize(Values.TitleTokens.MinimumWidth, Math.Max(Values.TitleTokens.MinimumHeight, textHeight + minimumVerticalInset))
    End Function

    ''' <summary>
    ''' Only the bottom inset depends on the divider: ContentDividerBottomInset when drawn and 0
    ''' otherwise. Left and right are always ContentInsetX.
    ''' </summary>
    Friend Shared Function CreateTitleContentInset(ByVal drawDivider As Boolean) As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(Values.TitleTokens.ContentInsetX, 0.0F, Values.TitleTokens.ContentInsetX, If(drawDivider, Values.TitleTokens.ContentDividerBottomInset, 0.0F))
    End Function

    ''' <summary>
    ''' Width is the text plus 20, at least 46, capped at 320, and then capped by a finite positive
    ''' available width without going below 46. Text 400 wide gives 420, cut to 320, and an
    ''' available width of 200 cuts it to 200. An available width of 30 still yields 46. Height is
    ''' the text plus 12, at least 24, and is never limited by availability. The 20 and 12 equal
    ''' twice the 10 and 6 of CreateTooltipContentInset.
    ''' </summary>
    Friend Shared Function ResolveTooltipDesiredSize(ByVal textSize As SkiaSharp.SKSize, ByVal availableSize As SkiaSharp.SKSize) As SkiaSharp.SKSize
        Dim desiredWidth As Single = Math.Max(46.0F, SanitizeLength(textSize.Width) + 20.0F)
        Dim desiredHeight As Single = Math.Max(24.0F, SanitizeLength(textSize.Height) + 12.0F)
        desiredWidth = Math.Min(desiredWidth, 320.0F)
        If availableSize.Width > 0.0F AndAlso Not Single.IsInfinity(availableSize.Width) Then
            desiredWidth = Math.Min(desiredWidth, Math.Max(46.0F, availableSize.Width))
        End If

        Return New SkiaSharp.SKSize(desiredWidth, desiredHeight)
    End Function

    ''' <summary>
    ''' Matches the 46 and 24 floors used by ResolveTooltipDesiredSize, so the desired size never
    ''' drops below this minimum.
    ''' </summary>
    Friend Shared Function ResolveTooltipMinimumSize() As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(46.0F, 24.0F)
    End Function

    Friend Shared Function CreateTooltipContentInset() As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(10.0F, 6.0F, 10.0F, 6.0F)
    End Function

    ''' <summary>
    ''' Shared by check-box style controls: a glyph followed by an optional label. Without text,
    ''' width is just the glyph and the gap, label and pad are left out. Height is the largest of
    ''' minHeight, the glyph height and, when there is text, the text height plus the safety pad.
    ''' Glyph 18, gap 8, text 100 and pad 4 give 130 wide. The width then goes through
    ''' ResolveChoiceControlAvailableWidth with the glyph width as its floor.
    ''' </summary>
    Friend Shared Function ResolveChoiceControlDesiredSize(ByVal glyphWidth As Single,
                                                           ByVal glyphHeight As Single,
                                                           ByVal minHeight As Single,
                                                           ByVal labelGap As Single,
                                                           ByVal textPadRight As Single,
                                                           ByVal verticalTextSafetyPad As Single,
                                                           ByVal measuredTextSize As SkiaSharp.SKSize,
                                                           ByVal hasText As Boolean,
                                                           ByVal availableWidth As Single) As SkiaSharp.SKSize
        Dim safeGlyphWidth As Single = SanitizeLength(glyphWidth)
        Dim safeGlyphHeight As Single = SanitizeLength(glyphHeight)
        Dim safeTextWidth As Single = If(hasText, SanitizeLength(measuredTextSize.Width), 0.0F)
        Dim safeTextHeight As Single = If(hasText, SanitizeLength(measuredTextSize.Height), 0.0F)
        Dim desiredWidth As Single = safeGlyphWidth

        If hasText Then
            desiredWidth += SanitizeLength(labelGap) + safeTextWidth + SanitizeLength(textPadRight)
        End If

        Dim desiredHeight As Single = Math.Max(SanitizeLength(minHeight), safeGlyphHeight)
        If hasText Then
            desiredHeight = Math.Max(desiredHeight, safeTextHeight + SanitizeLength(verticalTextSafetyPad))
        End If

        desiredWidth = ResolveChoiceControlAvailableWidth(desiredWidth, safeGlyphWidth, availableWidth)
        Return New SkiaSharp.SKSize(desiredWidth, desiredHeight)
    End Function

    ''' <summary>
    ''' Unlike the desired size, the width uses minLabelWidth in place of the measured text width,
    ''' so a long label can be truncated down to that width. The height still uses the measured text
    ''' height, so the text never gets clipped vertically. No available-width clamp is applied here.
    ''' </summary>
    Friend Shared Function ResolveChoiceControlMinimumSize(ByVal glyphWidth As Single,
                                                           ByVal glyphHeight As Single,
                                                           ByVal minHeight As Single,
                                                           ByVal labelGap As Single,
                                                           ByVal textPadRight As Single,
                                                           ByVal minLabelWidth As Single,
                                                           ByVal verticalTextSafetyPad As Single,
                                                           ByVal measuredTextSize As SkiaSharp.SKSize,
                                                           ByVal hasText As Boolean) As SkiaSharp.SKSize
        Dim safeGlyphWidth As Single = SanitizeLength(glyphWidth)
        Dim safeGlyphHeight As Single = SanitizeLength(glyphHeight)
        Dim desiredWidth As Single = safeGlyphWidth
        If hasText Then
            desiredWidth += SanitizeLength(labelGap) + SanitizeLength(minLabelWidth) + SanitizeLength(textPadRight)
        End If

        Dim desiredHeight As Single = Math.Max(SanitizeLength(minHeight), safeGlyphHeight)
        If hasText Then
            desiredHeight = Math.Max(desiredHeight, SanitizeLength(measuredTextSize.Height) + SanitizeLength(verticalTextSafetyPad))
        End If

        Return New SkiaSharp.SKSize(desiredWidth, desiredHeight)
    End Function

    ''' <summary>
    ''' Caps the width at a finite positive available width, but never below minWidth, which is the
    ''' glyph width for choice controls. With a desired 130 and a glyph 18, an available 60 gives 60
    ''' and an available 10 gives 18. When the available width is unbounded, only the floor applies.
    ''' </summary>
    Private Shared Function ResolveChoiceControlAvailableWidth(ByVal width As Single, ByVal minWidth As Single, ByVal availableWidth As Single) As Single
        Dim desiredWidth As Single = SanitizeLength(width)
        Dim safeMinWidth As Single = SanitizeLength(minWidth)
        Dim hasFiniteWidth As Boolean = Not Single.IsNaN(availableWidth) AndAlso Not Single.IsInfinity(availableWidth) AndAlso availableWidth > 0.0F
        If Not hasFiniteWidth Then Return Math.Max(safeMinWidth, desiredWidth)

        Return Math.Max(safeMinWidth, Math.Min(desiredWidth, availableWidth))
    End Function

    ''' <summary>
    ''' Each axis is resolved on its own: a positive preferred value wins, otherwise the sanitized
    ''' fallback, otherwise the default button token. The result is then raised to the larger of the
    ''' ButtonMin token and the caller's minimum. A preferred width of 0 with a preferred height of
    ''' 40 yields the standard width and a height of 40.
    ''' </summary>
    Friend Shared Function ResolveButtonPreferredSize(ByVal preferredWidth As Single,
                                                      ByVal preferredHeight As Single,
                                                      ByVal fallbackWidth As Single,
                                                      ByVal fallbackHeight As Single,
                                                      ByVal minimumWidth As Single,
                                                      ByVal minimumHeight As Single) As SkiaSharp.SKSize
        Dim standardWidth As Single = SanitizeLength(fallbackWidth)
        Dim standardHeight As Single = SanitizeLength(fallbackHeight)
        If standardWidth <= 0.0F Then standardWidth = DRAVOLIOComponentSizeContractTokens.ButtonDefaultWidth
        If standardHeight <= 0.0F Then standardHeight = DRAVOLIOComponentSizeContractTokens.ButtonDefaultHeight

        Dim desiredWidth As Single = If(SanitizeLength(preferredWidth) > 0.0F, SanitizeLength(preferredWidth), standardWidth)
        Dim desiredHeight As Single = If(SanitizeLength(preferredHeight) > 0.0F, SanitizeLength(preferredHeight), standardHeight)
        Return New SkiaSharp.SKSize(
            Math.Max(desiredWidth, Math.Max(DRAVOLIOComponentSizeContractTokens.ButtonMinWidth, SanitizeLength(minimumWidth))),
            Math.Max(desiredHeight, Math.Max(DRAVOLIOComponentSizeContractTokens.ButtonMinHeight, SanitizeLength(minimumHeight))))
    End Function

    ''' <summary>
    ''' Any positive preferred width or height switches to ResolveButtonPreferredSize and ignores
    ''' the measured text entirely. Otherwise the content is the text, plus a 17 icon and a 9 gap
    ''' when an icon is present. A horizontal icon adds to the width and a vertical icon adds to the
    ''' height. With no icon, hasText is not consulted and the measured text is used as given.
    ''' </summary>
    Friend Shared Function ResolveButtonDesiredSize(ByVal measuredTextSize As SkiaSharp.SKSize,
                                                    ByVal hasText As Boolean,
                                                    ByVal hasIcon As Boolean,
                                                    ByVal iconIsHorizontal As Boolean,
                                                    ByVal preferredWidth As Single,
                                                    ByVal preferredHeight As Single,
                                                    ByVal minimumWidth As Single,
                                                    ByVal minimumHeight As Single) As SkiaSharp.SKSize
        If SanitizeLength(preferredWidth) > 0.0F OrElse SanitizeLength(preferredHeight) > 0.0F Then
            Return ResolveButtonPreferredSize(preferredWidth, preferredHeight, DRAVOLIOComponentSizeContractTokens.ButtonDefaultWidth, DRAVOLIOComponentSizeContractTokens.ButtonDefaultHeight, minimumWidth, minimumHeight)
        End If

        Dim textWidth As Single = SanitizeLength(measuredTextSize.Width)
        Dim textHeight As Single = SanitizeLength(measuredTextSize.Height)
        Dim contentWidth As Single = textWidth
        Dim contentHeight As Single = textHeight

        If hasIcon Then
            If iconIsHorizontal Then
                ' Text 60 by 16 with a horizontal icon gives a content width of 17 + 9 + 60 = 86
                ' and a content height of max(17, 16) = 17. An icon without text gives 17 in that
                ' axis.
                contentWidth = 17.0F + If(hasText, 9.0F + textWidth, 0.0F)
                contentHeight = Math.Max(17.0F, textHeight)
            Else
                contentWidth = Math.Max(17.0F, textWidth)
                contentHeight = 17.0F + If(hasText, 9.0F + textHeight, 0.0F)
            End If
        End If

        ' The added 28 equals the 14 + 14 horizontal inset of CreateButtonContentInset. The height
        ' allowance works out to 9.8, so the example above becomes 114 by 26.8 before the
        ' default-size and minimum floors are applied.
        Dim desiredWidth As Single = contentWidth + 28.0F
        Dim desiredHeight As Single = contentHeight + Math.Max(8.0F, 9.8F)
        Return New SkiaSharp.SKSize(
            Math.Max(Math.Max(DRAVOLIOComponentSizeContractTokens.ButtonDefaultWidth, desiredWidth), SanitizeLength(minimumWidth)),
            Math.Max(Math.Max(DRAVOLIOComponentSizeContractTokens.ButtonDefaultHeight, desiredHeight), SanitizeLength(minimumHeight)))
    End Function

    ''' <summary>
    ''' The minimum never drops below the ButtonMin tokens, whatever the caller passes.
    ''' </summary>
    Friend Shared Function ResolveButtonMinimumSize(ByVal minimumWidth As Single, ByVal minimumHeight As Single) As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(
            Math.Max(DRAVOLIOComponentSizeContractTokens.ButtonMinWidth, SanitizeLength(minimumWidth)),
            Math.Max(DRAVOLIOComponentSizeContractTokens.ButtonMinHeight, SanitizeLength(minimumHeight)))
    End Function

    Friend Shared Function CreateButtonContentInset() As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(14.0F, 0.0F, 14.0F, 0.0F)
    End Function

    ''' <summary>
    ''' The toolbar flag selects the side token, and the result is always square and at least
    ''' GlyphMinimumSide.
    ''' </summary>
    Friend Shared Function ResolveGlyphButtonDesiredSize(ByVal isToolbarIntent As Boolean) As SkiaSharp.SKSize
        Dim sideLength As Single = If(isToolbarIntent, Values.ButtonTokens.GlyphToolbarSide, Values.ButtonTokens.GlyphDefaultSide)
        sideLength = Math.Max(Values.ButtonTokens.GlyphMinimumSide, SanitizeLength(sideLength))
        Return New SkiaSharp.SKSize(sideLength, sideLength)
    End Function

    Friend Shared Function ResolveGlyphButtonMinimumSize() As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(Values.ButtonTokens.GlyphMinimumSide, Values.ButtonTokens.GlyphMinimumSide)
    End Function

    Friend Shared Function CreateGlyphButtonContentInset() As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(Values.ButtonTokens.GlyphContentInset)
    End Function

    Friend Shared Function CreateGlyphButtonVisualOverflowInset() As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(1.0F)
    End Function

    ''' <summary>
    ''' Normalizes the profile, then divides the scaled height by HeightScale to get a height
    ''' independent of the profile. A resolved height of 36 with a scale of 1.2 gives 30. If the
    ''' height or the scale is not positive, the division is skipped and DefaultHeight is returned.
    ''' The value is meant as the profileNeutralHeight argument of
    ''' ResolveSegmentedControlDesiredSize.
    ''' </summary>
    Friend Shared Function ResolveSegmentedControlProfileNeutralHeight(ByVal profile As DRAVOLIOSizeProfile) As Single
        Dim safeProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
        Dim resolvedHeight As Single = DRAVOLIOComponentSizeContractTokens.ResolveSegmentedControlHeight(safeProfile)
        If resolvedHeight > 0.0F AndAlso safeProfile.HeightScale > 0.0F Then
            Return resolvedHeight / safeProfile.HeightScale
        End If
        Return Values.SegmentedControlTokens.DefaultHeight
    End Function

    ''' <summary>
    ''' Padding is counted for at least 2 segments, so 0 or 1 segments still reserve two paddings.
    ''' Width is the total label width plus the per-segment padding, at least DefaultWidth. Height
    ''' is the larger of the neutral base height and the tallest label plus HeightTextPadding. A
    ''' non-positive base falls back to DefaultHeight.
    ''' </summary>
    Friend Shared Function ResolveSegmentedControlDesiredSize(ByVal totalLabelWidth As Single,
                                                              ByVal maxLabelHeight As Single,
                                                              ByVal segmentCount As Integer,
                                                              ByVal profileNeutralHeight As Single) As SkiaSharp.SKSize
        Dim segments As Single = Math.Max(2, segmentCount)
        Dim desiredWidth As Single = Math.Max(Values.SegmentedControlTokens.DefaultWidth, SanitizeLength(totalLabelWidth) + (Values.SegmentedControlTokens.SegmentHorizontalPadding * segments))
        Dim baseHeight As Single = SanitizeLength(profileNeutralHeight)
        If baseHeight <= 0.0F Then baseHeight = Values.SegmentedControlTokens.DefaultHeight
        Dim desiredHeight As Single = Math.Max(baseHeight, SanitizeLength(maxLabelHeight) + Values.SegmentedControlTokens.HeightTextPadding)
        Return New SkiaSharp.SKSize(desiredWidth, desiredHeight)
    End Function

    ''' <summary>
    ''' The minimum width is the smaller of the desired width and ContractMinWidth, so a narrow
    ''' desired size also lowers the minimum. The minimum height is always the contract token.
    ''' </summary>
    Friend Shared Function ResolveSegmentedControlMinimumSize(ByVal desiredSize As SkiaSharp.SKSize) As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(
            Math.Min(SanitizeLength(desiredSize.Width), Values.SegmentedControlTokens.ContractMinWidth),
            Values.SegmentedControlTokens.ContractMinHeight)
    End Function

    Friend Shared Function CreateSegmentedControlContentInset() As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(Values.SegmentedControlTokens.ContentInsetX, 0.0F, Values.SegmentedControlTokens.ContentInsetX, 0.0F)
    End Function

    ''' <summary>
    ''' Width is the text plus the 64 constant, at least the ComboBox default width. Height is
    ''' always 34, matching ResolveComboBoxMinimumSize.
    ''' </summary>
    Friend Shared Function ResolveComboBoxDesiredSize(ByVal desiredTextWidth As Single) As SkiaSharp.SKSize
        Dim safeDesiredTextWidth As Single = SanitizeLength(desiredTextWidth)
        Const glyphWidth As Single = 64.0F
        Dim desiredWidth As Single = Math.Max(DRAVOLIOComponentSizeContractTokens.ComboBoxDefaultWidth, safeDesiredTextWidth + glyphWidth)
        Return New SkiaSharp.SKSize(desiredWidth, 34.0F)
    End Function

    Friend Shared Function ResolveComboBoxMinimumSize() As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(DRAVOLIOComponentSizeContractTokens.ComboBoxMinWidth, 34.0F)
    End Function

    ''' <summary>
    ''' The right inset of 36 is larger than the left 14, which keeps text out of the right-hand
    ''' part of the box.
    ''' </summary>
    Friend Shared Function CreateComboBoxContentInset() As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(14.0F, 0.0F, 36.0F, 0.0F)
    End Function

    ''' <summary>
    ''' Works in pixels: every dip constant is multiplied by dpi, which is sanitized and floored at
    ''' 0.01 so a zero or NaN dpi cannot collapse the widths to 0. The 25-wide extra is added only
    ''' for 10 or more items. The result is the largest of the scaled minimum, the anchor width and
    ''' the natural width. At dpi 1.5 with 200 px of text and 12 items, the natural width is 200 +
    ''' 66 + 37.5 = 303.5, which wins over a 250 px anchor unless the scaled minimum is larger.
    ''' </summary>
    Friend Shared Function ResolveComboBoxDropdownPreferredWidthPx(ByVal anchorWidthPx As Single,
                                                                  ByVal measuredItemTextWidthPx As Single,
                                                                  ByVal itemCount As Integer,
                                                                  ByVal dpi As Single) As Single
        Dim safeDpi As Single = Math.Max(0.01F, SanitizeLength(dpi))
        Dim minWidth As Single = Values.ComboBoxTokens.DropMinWidthL * safeDpi
        Dim scrollbarWidth As Single = If(itemCount > 9, 25.0F * safeDpi, 0.0F)
        Dim chromeWidth As Single = 44.0F * safeDpi
        Dim naturalWidth As Single = SanitizeLength(measuredItemTextWidthPx) + chromeWidth + scrollbarWidth
        Return Math.Max(minWidth, Math.Max(SanitizeLength(anchorWidthPx), naturalWidth))
    End Function

    Friend Shared Function ResolveMenuButtonDefaultSize() As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(90.0F, 30.0F)
    End Function

    Friend Shared Function ResolveMenuButtonMinimumSize() As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(28.0F, 24.0F)
    End Function

    Friend Shared Function CreateMenuButtonContentInset() As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(10.0F, 0.0F, 10.0F, 0.0F)
    End Function

    ''' <summary>
    ''' Integer floor against the contract token. Unlike most methods here, no sanitizing is needed
    ''' because an Integer cannot be NaN or infinite, and negatives are lifted by the floor.
    ''' </summary>
    Friend Shared Function ResolveMenuButtonWidth(ByVal value As Integer) As Integer
        Return Math.Max(DRAVOLIOComponentSizeContractTokens.MenuButtonMinimumWidth, value)
    End Function

    Friend Shared Function ResolveMenuButtonHeight(ByVal value As Integer) As Integer
        Return Math.Max(DRAVOLIOComponentSizeContractTokens.MenuButtonMinimumHeight, value)
    End Function

    ''' <summary>
    ''' The item count is raised to at least 1, then to MinVisibleRows, then capped at
    ''' MaxVisibleRows, so the cap wins if the tokens cross. Height is the rows times the row
    ''' height, plus a gap between each pair of rows, plus padding top and bottom. With 3 rows of
    ''' 36, a gap of 4 and a padding of 8, that is 108 + 8 + 16 = 132, raised to DefaultHeight if
    ''' needed.
    ''' </summary>
    Friend Shared Function ResolveSelectorItemDesiredSize(ByVal itemCount As Integer,
                                                          ByVal widestTextWidth As Single,
                                                          ByVal availableWidth As Single,
                                                          ByVal outerPaddingDip As Single,
                                                          ByVal contentPadXDip As Single,
                                                          ByVal chipPreferredRowDip As Single) As SkiaSharp.SKSize
        Dim safeItemCount As Integer = Math.Min(Math.Max(Math.Max(1, itemCount), Values.SelectorItemTokens.MinVisibleRows), Values.SelectorItemTokens.MaxVisibleRows)
        Dim height As Single = (SanitizeLength(chipPreferredRowDip) * safeItemCount) + (Values.SelectorItemTokens.RowGap * Math.Max(0, safeItemCount - 1)) + (SanitizeLength(outerPaddingDip) * 2.0F)
        ' Everything except the text: outer and content padding on both sides plus the leading
        ' glyph slot, the count gap and the count slot. The widest text is added to this, and the
        ' sum is raised to DefaultWidth.
        Dim nonTextWidth As Single = (SanitizeLength(outerPaddingDip) * 2.0F) + (SanitizeLength(contentPadXDip) * 2.0F) + Values.SelectorItemTokens.LeadingGlyphSlotWidth + Values.SelectorItemTokens.CountSlotGap + Values.SelectorItemTokens.CountSlotWidth
        Dim width As Single = Math.Max(Values.SelectorItemTokens.DefaultWidth, nonTextWidth + SanitizeLength(widestTextWidth))
        ' A finite positive available width caps the width, but not below MinWidth. Negative
        ' infinity and NaN fail this test and leave the width uncapped.
        If Not Single.IsPositiveInfinity(availableWidth) AndAlso Not Single.IsNaN(availableWidth) AndAlso availableWidth > 0.0F Then
            width = Math.Min(width, Math.Max(Values.SelectorItemTokens.MinWidth, availableWidth))
        End If

        Return New SkiaSharp.SKSize(width, Math.Max(Values.SelectorItemTokens.DefaultHeight, height))
    End Function

    ''' <summary>
    ''' Two minimum rows plus padding on both sides, never below 96. Rows of 36 with a padding of 8
    ''' give 88, which is raised to 96.
    ''' </summary>
    Friend Shared Function ResolveSelectorItemMinimumSize(ByVal chipMinRowDip As Single, ByVal outerPaddingDip As Single) As SkiaSharp.SKSize
        Dim minHeight As Single = Math.Max(96.0F, SanitizeLength(chipMinRowDip) * 2.0F + SanitizeLength(outerPaddingDip) * 2.0F)
        Return New SkiaSharp.SKSize(Values.SelectorItemTokens.MinWidth, minHeight)
    End Function

    Friend Shared Function CreateSelectorItemContentInset(ByVal outerPaddingDip As Single) As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(SanitizeLength(outerPaddingDip))
    End Function

    ''' <summary>
    ''' A visible surface gets the default 2 overflow on every side. Without one, nothing is drawn
    ''' outside the bounds, so the inset is Empty.
    ''' </summary>
    Friend Shared Function CreateSelectorItemVisualOverflowInset(ByVal surfaceVisible As Boolean) As DRAVOLIOLayoutInset
        If surfaceVisible Then
            Return DefaultVisualOverflowInset
        End If

        Return DRAVOLIOLayoutInset.Empty
    End Function

    Friend Shared Function ResolveTabsEmptyWidth() As Single
        Return Values.TabsTokens.DefaultWidth
    End Function

    Friend Shared Function ResolveTabsHorizontalPaddingWidth() As Single
        Return 12.0F
    End Function

    ''' <summary>
    ''' Each tab is its text plus 24, at least ItemMinWidth. The caller sums these with
    ''' ResolveTabsItemGap to get the totalItemWidth for ResolveTabsDesiredSize.
    ''' </summary>
    Friend Shared Function ResolveTabsItemWidth(ByVal textWidth As Single) As Single
        Return Math.Max(Values.TabsTokens.ItemMinWidth, SanitizeLength(textWidth) + 24.0F + 0.0F)
    End Function

    Friend Shared Function ResolveTabsItemGap() As Single
        Return Values.TabsTokens.ItemGap
    End Function

    ''' <summary>
    ''' Width is the summed tab width, at least the empty-state width, and height is always the
    ''' Height token.
    ''' </summary>
    Friend Shared Function ResolveTabsDesiredSize(ByVal totalItemWidth As Single) As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(Math.Max(ResolveTabsEmptyWidth(), SanitizeLength(totalItemWidth)), Values.TabsTokens.Height)
    End Function

    ''' <summary>
    ''' The minimum width is the larger of the MinWidth token and 84.
    ''' </summary>
    Friend Shared Function ResolveTabsMinimumSize() As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(Math.Max(Values.TabsTokens.MinWidth, 84.0F), Values.TabsTokens.Height)
    End Function

    Friend Shared Function CreateTabsContentInset() As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(Values.TabsTokens.PaddingX, Values.TabsTokens.PaddingY, Values.TabsTokens.PaddingX, Values.TabsTokens.PaddingY)
    End Function

    Friend Shared Function CreateTabsVisualOverflowInset() As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(Values.TabsTokens.VisualOverflowDip)
    End Function

    ''' <summary>
    ''' Starts from the symmetric touch inset and only raises top and bottom to at least
    ''' TouchComfortOverflowDip. The left and right values are kept from the base inset.
    ''' </summary>
    Friend Shared Function CreateTabsHitOverflowInset(ByVal desiredSize As SkiaSharp.SKSize, ByVal density As DRAVOLIOControlDensity) As DRAVOLIOLayoutInset
        Dim baseInset As DRAVOLIOLayoutInset = CreateTouchHitOverflowInset(desiredSize, density)
        Dim resolvedVerticalInset As Single = Math.Max(Values.TabsTokens.TouchComfortOverflowDip, baseInset.Top)
        Return New DRAVOLIOLayoutInset(baseInset.Left, resolvedVerticalInset, baseInset.Right, resolvedVerticalInset)
    End Function

    Friend Shared Function CreateToolbarContentInset(ByVal horizontalPaddingDip As Single, ByVal verticalInsetDip As Single) As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(
            SanitizeLength(horizontalPaddingDip),
            SanitizeLength(verticalInsetDip),
            SanitizeLength(horizontalPaddingDip),
            SanitizeLength(verticalInsetDip))
    End Function

    ''' <summary>
    ''' Item heights are sanitized and floored at 8, so desired and minimum toolbar heights stay
    ''' positive even for missing or invalid input.
    ''' </summary>
    Friend Shared Function ResolveToolbarItemHeight(ByVal itemHeightDip As Single) As Single
        Return Math.Max(8.0F, SanitizeLength(itemHeightDip))
    End Function

    ''' <summary>
    ''' Width is padding on both sides, plus the fixed and fill widths, plus one gap between each
    ''' pair of visible items. Four items with a gap of 6 add 18. Height is the item height plus the
    ''' inset above and below.
    ''' </summary>
    Friend Shared Function ResolveToolbarDesiredSize(ByVal visibleItemCount As Integer,
                                                     ByVal fixedWidthDip As Single,
                                                     ByVal fillMinWidthDip As Single,
                                                     ByVal horizontalPaddingDip As Single,
                                                     ByVal verticalInsetDip As Single,
                                                     ByVal gapDip As Single,
                                                     ByVal itemHeightDip As Single,
                                                     ByVal defaultButtonWidthDip As Single) As SkiaSharp.SKSize
        Dim safeVisibleItemCount As Integer = Math.Max(0, visibleItemCount)
        Dim interItemGaps As Single = Math.Max(0, safeVisibleItemCount - 1) * SanitizeLength(gapDip)
        Dim desiredWidth As Single = (SanitizeLength(horizontalPaddingDip) * 2.0F) + SanitizeLength(fixedWidthDip) + SanitizeLength(fillMinWidthDip) + interItemGaps
        ' Every summed term is non-negative, so this branch runs only when all of them were 0,
        ' padding included. The fallback then equals the sanitized default button width, which
        ' keeps an empty toolbar from measuring as zero width.
        If desiredWidth <= 0.0F Then
            desiredWidth = (SanitizeLength(horizontalPaddingDip) * 2.0F) + SanitizeLength(defaultButtonWidthDip)
        End If

        Dim desiredHeight As Single = ResolveToolbarItemHeight(itemHeightDip) + (SanitizeLength(verticalInsetDip) * 2.0F)
        Return New SkiaSharp.SKSize(desiredWidth, desiredHeight)
    End Function

    ''' <summary>
    ''' The minimum width keeps only the padding and the fill minimum, with no fixed widths or gaps.
    ''' The height matches the desired height exactly.
    ''' </summary>
    Friend Shared Function ResolveToolbarMinimumSize(ByVal fillMinWidthDip As Single,
                                                    ByVal horizontalPaddingDip As Single,
                                                    ByVal verticalInsetDip As Single,
                                                    ByVal itemHeightDip As Single) As SkiaSharp.SKSize
        Dim minHeight As Single = ResolveToolbarItemHeight(itemHeightDip) + (SanitizeLength(verticalInsetDip) * 2.0F)
        Return New SkiaSharp.SKSize((SanitizeLength(horizontalPaddingDip) * 2.0F) + SanitizeLength(fillMinWidthDip), minHeight)
    End Function

    Friend Shared Function ResolveToolbarSeparatorDesiredSize() As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(10.0F, 28.0F)
    End Function

    Friend Shared Function ResolveToolbarSeparatorMinimumSize() As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(6.0F, 20.0F)
    End Function

    ''' <summary>
    ''' Separator width is bounded at 20 while its height may grow without limit.
    ''' </summary>
    Friend Shared Function ResolveToolbarSeparatorMaximumSize() As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(20.0F, Single.PositiveInfinity)
    End Function

    Friend Shared Function ResolveToolbarSpacerDesiredSize() As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(8.0F, 28.0F)
    End Function

    ''' <summary>
    ''' A spacer may shrink to zero width, but it keeps a height of 1.
    ''' </summary>
    Friend Shared Function ResolveToolbarSpacerMinimumSize() As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(0.0F, 1.0F)
    End Function

    ''' <summary>
    ''' Width is the text plus 20, which is the 10 + 10 of CreatePathDisplayContentInset, and at
    ''' least 120. Height is always 28, inside the 24..36 range set by the minimum and maximum
    ''' methods.
    ''' </summary>
    Friend Shared Function ResolvePathDisplayDesiredSize(ByVal textSize As SkiaSharp.SKSize) As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(Math.Max(120.0F, SanitizeLength(textSize.Width) + 20.0F), 28.0F)
    End Function

    Friend Shared Function ResolvePathDisplayMinimumSize() As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(72.0F, 24.0F)
    End Function

    Friend Shared Function ResolvePathDisplayMaximumSize() As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(Single.PositiveInfinity, 36.0F)
    End Function

    Friend Shared Function CreatePathDisplayContentInset() As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(10.0F, 0.0F, 10.0F, 0.0F)
    End Function

    Friend Shared Function CreatePathDisplayVisualOverflowInset() As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(1.0F)
    End Function

    ''' <summary>
    ''' The width is the viewport rule with 360 clamped to 240..620. The row count is
    ''' ceil(itemCount / 3), kept in 2..3 and 2 when empty, and it scales the height: 7 items gives
    ''' 3, so 32 + 336 = 368.
    ''' </summary>
    Friend Shared Function ResolveTileBoxDesiredSize(ByVal itemCount As Integer, ByVal availableSize As SkiaSharp.SKSize) As SkiaSharp.SKSize
        Dim availableWidth As Single = ResolveViewportLength(availableSize.Width, Values.TileTokens.IntrinsicFallbackWidthDip, Values.TileTokens.IntrinsicViewportMinWidthDip, Values.TileTokens.IntrinsicViewportMaxWidthDip)
        ' VB's / operator divides as floating point even for integers, so Math.Ceiling sees the
        ' fractional part. Using \ would truncate and lose a partial row.
        Dim visibleRows As Integer = If(itemCount <= 0, Values.TileTokens.IntrinsicEmptyVisibleRows, Math.Min(Values.TileTokens.IntrinsicMaxVisibleRows, Math.Max(Values.TileTokens.IntrinsicMinVisibleRows, CInt(Math.Ceiling(itemCount / Values.TileTokens.IntrinsicAssumedColumns)))))
        ' With at least 2 rows the height is at least 256, above the 180 floor.
        Dim desiredHeight As Single = Math.Max(Values.TileTokens.IntrinsicPreferredMinHeightDip, Values.TileTokens.IntrinsicHeaderAllowanceDip + (visibleRows * Values.TileTokens.IntrinsicRowAllowanceDip))
        ' The returned width is the clamped viewport width itself, whatever the number of items.
        Return New SkiaSharp.SKSize(availableWidth, desiredHeight)
    End Function

    Friend Shared Function ResolveTileBoxMinimumSize() As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(Values.TileTokens.IntrinsicMinWidthDip, Values.TileTokens.IntrinsicMinHeightDip)
    End Function

    Friend Shared Function CreateTileBoxContentInset() As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(Values.TileTokens.ContentInsetDip)
    End Function

    ''' <summary>
    ''' Goes through CreateCollectionVisualOverflowInset, so a negative or invalid token becomes a
    ''' zero inset.
    ''' </summary>
    Friend Shared Function CreateTileBoxVisualOverflowInset() As DRAVOLIOLayoutInset
        Return CreateCollectionVisualOverflowInset(Values.TileTokens.SurfaceVisualOverflowDip)
    End Function

    ''' <summary>
    ''' An empty list takes its own row token. Otherwise the count is raised to
    ''' ListBoxMinVisibleRows and capped at ListBoxMaxVisibleRows, with the cap winning if the
    ''' tokens cross.
    ''' </summary>
    Friend Shared Function ResolveListBoxVisibleRows(ByVal itemCount As Integer) As Integer
        If itemCount <= 0 Then Return Values.CollectionTokens.ListBoxEmptyVisibleRows
        Return Math.Min(Values.CollectionTokens.ListBoxMaxVisibleRows, Math.Max(Values.CollectionTokens.ListBoxMinVisibleRows, itemCount))
    End Function

    ''' <summary>
    ''' Width is the largest of the desired-minimum token, the content width, and the widest text
    ''' plus 8 on each side plus the text allowance. Height is the rows times the row height plus
    ''' 16, at least ListBoxMinHeightDip. At least one row is counted even when visibleRows is 0 or
    ''' negative. The 8 padding is a separate literal here, in ResolveListBoxMinimumSize and in
    ''' CreateCollectionContentInset, so changing one does not change the others.
    ''' </summary>
    Friend Shared Function ResolveListBoxDesiredSize(ByVal contentSize As SkiaSharp.SKSize,
                                                     ByVal widestTextWidth As Single,
                                                     ByVal visibleRows As Integer,
                                                     ByVal rowHeightDip As Single) As SkiaSharp.SKSize
        Const listBoxPadding As Single = 8.0F
        Dim desiredWidth As Single = Math.Max(
            Values.CollectionTokens.ListBoxDesiredMinWidthDip,
            Math.Max(SanitizeLength(contentSize.Width), SanitizeLength(widestTextWidth) + (listBoxPadding * 2.0F) + Values.CollectionTokens.ListBoxTextAllowanceDip))
        Dim desiredHeight As Single = Math.Max(Values.CollectionTokens.ListBoxMinHeightDip,
            (SanitizeLength(rowHeightDip) * Math.Max(1, visibleRows)) + (listBoxPadding * 2.0F))
        Return New SkiaSharp.SKSize(desiredWidth, desiredHeight)
    End Function

    ''' <summary>
    ''' Row height times ListBoxMinimumRowsForMinHeight plus 8 above and below. A zero or invalid
    ''' row height leaves only the 16 of padding.
    ''' </summary>
    Friend Shared Function ResolveListBoxMinimumSize(ByVal rowHeightDip As Single) As SkiaSharp.SKSize
        Const listBoxPadding As Single = 8.0F
        Return New SkiaSharp.SKSize(Values.CollectionTokens.ListBoxMinWidthDip, (SanitizeLength(rowHeightDip) * Values.CollectionTokens.ListBoxMinimumRowsForMinHeight) + (listBoxPadding * 2.0F))
    End Function

    Friend Shared Function CreateCollectionContentInset() As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(8.0F)
    End Function

    ''' <summary>
    ''' The row height is floored at RowMinHeightDip, and the header counts only when includesHeader
    ''' is True, with its own minimum. Rows follow the same empty-versus-clamped rule as the list
    ''' box. The sum plus 16 is raised to ListViewPreferredMinHeightDip. For 4 rows of 28 and a 32
    ''' header this gives 32 + 112 + 16 = 160 before the floor.
    ''' </summary>
    Friend Shared Function ResolveListViewPreferredViewportHeight(ByVal itemCount As Integer,
                                                                  ByVal rowHeightDip As Single,
                                                                  ByVal includesHeader As Boolean,
                                                                  ByVal headerHeightDip As Single) As Single
        Dim safeRowHeight As Single = Math.Max(Values.CollectionTokens.RowMinHeightDip, SanitizeLength(rowHeightDip))
        Dim visibleRows As Integer = If(itemCount <= 0, Values.CollectionTokens.ListViewEmptyVisibleRows, Math.Min(Values.CollectionTokens.ListViewMaxVisibleRows, Math.Max(Values.CollectionTokens.ListViewMinVisibleRows, itemCount)))
        Dim headerHeight As Single = If(includesHeader, Math.Max(Values.CollectionTokens.ListViewHeaderMinHeightDip, SanitizeLength(headerHeightDip)), 0.0F)
        Return Math.Max(Values.CollectionTokens.ListViewPreferredMinHeightDip, headerHeight + (safeRowHeight * visibleRows) + 16.0F)
    End Function

    ''' <summary>
    ''' Width follows the viewport rule with the list view fallback and bounds. Height is the
    ''' preferred height from ResolveListViewPreferredViewportHeight, only sanitized.
    ''' </summary>
    Friend Shared Function ResolveListViewViewportSize(ByVal availableWidth As Single, ByVal preferredHeightDip As Single) As SkiaSharp.SKSize
        Dim viewportWidth As Single = ResolveViewportLength(availableWidth, Values.CollectionTokens.ListViewFallbackWidthDip, Values.CollectionTokens.ListViewViewportMinWidthDip, Values.CollectionTokens.ListViewViewportMaxWidthDip)
        Return New SkiaSharp.SKSize(viewportWidth, SanitizeLength(preferredHeightDip))
    End Function

    Friend Shared Function ResolveListViewDesiredSize(ByVal viewportSize As SkiaSharp.SKSize,
                                                      ByVal contentSize As SkiaSharp.SKSize,
                                                      ByVal preferredHeightDip As Single) As SkiaSharp.SKSize
        ' The content width is clamped into the desired min..max tokens, but the viewport width is
        ' applied after that clamp. A viewport wider than ListViewDesiredMaxWidthDip therefore
        ' still sets the width.
        Dim desiredWidth As Single = Math.Max(SanitizeLength(viewportSize.Width), Math.Min(Math.Max(SanitizeLength(contentSize.Width), Values.CollectionTokens.ListViewDesiredMinWidthDip), Values.CollectionTokens.ListViewDesiredMaxWidthDip))
        Dim desiredHeight As Single = Math.Max(SanitizeLength(viewportSize.Height), SanitizeLength(preferredHeightDip))
        Return New SkiaSharp.SKSize(desiredWidth, desiredHeight)
    End Function

    Friend Shared Function ResolveListViewMinimumSize() As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(Values.CollectionTokens.ListViewMinWidthDip, Values.CollectionTokens.ListViewMinHeightDip)
    End Function

    ''' <summary>
    ''' A non-finite or non-positive viewport (NaN included, since NaN &gt; 0 is False) counts as 0.
    ''' The text width plus 16 and the allowance then decides, so the content is never narrower than
    ''' the widest text row.
    ''' </summary>
    Friend Shared Function ResolveListViewTextContentWidth(ByVal viewportWidthDip As Single, ByVal widestTextWidthDip As Single) As Single
        Dim safeViewportWidth As Single = If(viewportWidthDip > 0.0F AndAlso Not Single.IsInfinity(viewportWidthDip), viewportWidthDip, 0.0F)
        Return Math.Max(
            safeViewportWidth,
            SanitizeLength(widestTextWidthDip) + 16.0F + Values.CollectionTokens.ListViewTextAllowanceDip)
    End Function

    ''' <summary>
    ''' Width follows the viewport rule with the tree tokens. Height is 5 above and below plus the
    ''' clamped rows times the row height floored at TreeRowMinHeightDip. Eight rows of 24 give 5 +
    ''' 192 + 5 = 202. An empty tree uses TreeEmptyVisibleRows.
    ''' </summary>
    Friend Shared Function ResolveTreeViewportSize(ByVal availableWidth As Single,
                                                   ByVal visibleCount As Integer,
                                                   ByVal rowHeightDip As Single) As SkiaSharp.SKSize
        Const treeViewPadding As Single = 5.0F
        Dim viewportWidth As Single = ResolveViewportLength(availableWidth, Values.CollectionTokens.TreeFallbackWidthDip, Values.CollectionTokens.TreeViewportMinWidthDip, Values.CollectionTokens.TreeViewportMaxWidthDip)
        Dim safeRowHeight As Single = Math.Max(Values.CollectionTokens.TreeRowMinHeightDip, SanitizeLength(rowHeightDip))
        Dim rows As Integer = If(visibleCount <= 0, Values.CollectionTokens.TreeEmptyVisibleRows, Math.Min(Values.CollectionTokens.TreeMaxVisibleRows, Math.Max(Values.CollectionTokens.TreeMinVisibleRows, visibleCount)))
        Dim desiredHeight As Single = treeViewPadding + (safeRowHeight * rows) + treeViewPadding
        Return New SkiaSharp.SKSize(viewportWidth, desiredHeight)
    End Function

    Friend Shared Function ResolveTreeDesiredSize(ByVal viewportSize As SkiaSharp.SKSize, ByVal contentSize As SkiaSharp.SKSize) As SkiaSharp.SKSize
        ' The larger of the content and viewport widths is capped at TreeDesiredMaxWidthDip and
        ' then raised to TreeDesiredMinWidthDip, so the minimum wins if the tokens cross.
        Dim desiredWidth As Single = Math.Max(Values.CollectionTokens.TreeDesiredMinWidthDip, Math.Min(Math.Max(SanitizeLength(contentSize.Width), SanitizeLength(viewportSize.Width)), Values.CollectionTokens.TreeDesiredMaxWidthDip))
        Dim desiredHeight As Single = Math.Max(Values.CollectionTokens.TreeMinHeightDip, SanitizeLength(viewportSize.Height))
        Return New SkiaSharp.SKSize(desiredWidth, desiredHeight)
    End Function

    Friend Shared Function ResolveTreeMinimumSize() As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(Values.CollectionTokens.TreeMinWidthDip, Values.CollectionTokens.TreeMinHeightDip)
    End Function

    Friend Shared Function CreateTreeContentInset() As DRAVOLIOLayoutInset
        ' The same 5 used above and below the rows in ResolveTreeViewportSize becomes the top and
        ' bottom inset here.
        Const treeViewPadding As Single = 5.0F
        Return New DRAVOLIOLayoutInset(Values.CollectionTokens.TreeContentPadLeftDip, treeViewPadding, Values.CollectionTokens.TreeContentPadRightDip, treeViewPadding)
    End Function

    ''' <summary>
    ''' Shows 5 to 10 rows: 3 items still reserve 5 rows, 25 items stop at 10, and an empty browser
    ''' uses 5. The fallback height is those rows plus 20, at least MinHeight, and the list's own
    ''' desired height wins when it is taller. Width is the largest of MinWidth, the list width and
    ''' the scroll content width.
    ''' </summary>
    Friend Shared Function ResolveFileBrowserDesiredSize(ByVal listDesiredSize As SkiaSharp.SKSize,
                                                         ByVal scrollContentSize As SkiaSharp.SKSize,
                                                         ByVal itemCount As Integer,
                                                         ByVal availableSize As SkiaSharp.SKSize) As SkiaSharp.SKSize
        Dim visibleRows As Integer = If(itemCount <= 0, 5, Math.Min(10, Math.Max(5, itemCount)))
        Dim fallbackHeight As Single = Math.Max(Values.FileBrowserTokens.MinHeight, Values.FileBrowserTokens.RowHeight * visibleRows + 20.0F)
        Dim desiredHeight As Single = Math.Max(fallbackHeight, SanitizeLength(listDesiredSize.Height))
        Dim desiredWidth As Single = Math.Max(Values.FileBrowserTokens.MinWidth, Math.Max(SanitizeLength(listDesiredSize.Width), SanitizeLength(scrollContentSize.Width)))

        ' Each axis is capped by a finite positive available length, but never below its MinWidth
        ' or MinHeight token, so the result never goes under ResolveFileBrowserMinimumSize.
        If availableSize.Width > 0.0F AndAlso Not Single.IsInfinity(availableSize.Width) Then
            desiredWidth = Math.Min(desiredWidth, Math.Max(Values.FileBrowserTokens.MinWidth, availableSize.Width))
        End If

        If availableSize.Height > 0.0F AndAlso Not Single.IsInfinity(availableSize.Height) Then
            desiredHeight = Math.Min(desiredHeight, Math.Max(Values.FileBrowserTokens.MinHeight, availableSize.Height))
        End If

        Return New SkiaSharp.SKSize(desiredWidth, desiredHeight)
    End Function

    Friend Shared Function ResolveFileBrowserMinimumSize() As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(Values.FileBrowserTokens.MinWidth, Values.FileBrowserTokens.MinHeight)
    End Function

    Friend Shared Function CreateFileBrowserContentInset() As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(Values.FileBrowserTokens.ContentPadX, Values.FileBrowserTokens.ContentPadY, Values.FileBrowserTokens.ContentPadX, Values.FileBrowserTokens.ContentPadY)
    End Function

    ''' <summary>
    ''' An unbounded or non-positive available height falls back to 220, and the result is never
    ''' shorter than 220. Width is the grip token, whatever space is available.
    ''' </summary>
    Friend Shared Function ResolveFileExplorerSplitterDesiredSize(ByVal availableSize As SkiaSharp.SKSize) As SkiaSharp.SKSize
        Dim visibleHeight As Single = If(availableSize.Height > 0.0F AndAlso Not Single.IsInfinity(availableSize.Height),
                                         availableSize.Height,
                                         220.0F)
        Return New SkiaSharp.SKSize(Values.FileBrowserTokens.ExplorerSplitterGripWidth, Math.Max(220.0F, SanitizeLength(visibleHeight)))
    End Function

    Friend Shared Function ResolveFileExplorerSplitterMinimumSize() As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(Values.FileBrowserTokens.ExplorerSplitterGripMinWidth, 220.0F)
    End Function

    ''' <summary>
    ''' Only widens the narrow grip toward the touch target, half on each side. Top and bottom stay
    ''' 0 because the splitter already spans the full height.
    ''' </summary>
    Friend Shared Function CreateFileExplorerSplitterHitOverflowInset(ByVal desiredSize As SkiaSharp.SKSize, ByVal density As DRAVOLIOControlDensity) As DRAVOLIOLayoutInset
        Dim touchTarget As Single = DRAVOLIOLayoutDensityResolver.ResolveMinimumTouchTarget(density)
        Dim horizontalOverflow As Single = Math.Max(0.0F, (touchTarget - SanitizeLength(desiredSize.Width)) * 0.5F)
        Return New DRAVOLIOLayoutInset(horizontalOverflow, 0.0F, horizontalOverflow, 0.0F)
    End Function

    ''' <summary>
    ''' A missing, NaN or infinite extent becomes the default header or row height, not the minimum.
    ''' A positive value is raised to the minimum. A row height of 0 yields
    ''' DataGridDefaultRowHeightDip, while a row height of 2 yields DataGridMinimumRowHeightDip if
    ''' that is larger.
    ''' </summary>
    Friend Shared Function NormalizeDataGridExtent(ByVal value As Single, ByVal isHeader As Boolean) As Single
        Dim defaultValue As Single = If(isHeader, DRAVOLIOComponentSizeContractTokens.DataGridDefaultHeaderHeightDip, DRAVOLIOComponentSizeContractTokens.DataGridDefaultRowHeightDip)
        Dim minimumValue As Single = If(isHeader, DRAVOLIOComponentSizeContractTokens.DataGridMinimumHeaderHeightDip, DRAVOLIOComponentSizeContractTokens.DataGridMinimumRowHeightDip)
        If value <= 0.0F OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return defaultValue
        Return Math.Max(minimumValue, value)
    End Function

    ''' <summary>
    ''' The count is floored at 1, capped at the maximum, then raised to the minimum, so the minimum
    ''' wins if the tokens cross and 0 rows still reserves the minimum.
    ''' </summary>
    Friend Shared Function ResolveDataGridVisibleRows(ByVal visibleRowCount As Integer) As Integer
        Return Math.Max(DRAVOLIOComponentSizeContractTokens.DataGridMinimumVisibleRows, Math.Min(DRAVOLIOComponentSizeContractTokens.DataGridMaximumVisibleRows, Math.Max(1, visibleRowCount)))
    End Function

    Friend Shared Function ResolveDataGridDesiredWidth(ByVal columnsWidthDip As Single) As Single
        Return Math.Max(DRAVOLIOComponentSizeContractTokens.DataGridDefaultWidthDip, SanitizeLength(columnsWidthDip))
    End Function

    ''' <summary>
    ''' Height is the normalized header, plus the normalized row height times the clamped row count,
    ''' plus the desired allowance token. A 32 header and 5 rows of 28 give 32 + 140 + allowance.
    ''' Width comes from ResolveDataGridDesiredWidth, which is shared with the scroll content size.
    ''' </summary>
    Friend Shared Function ResolveDataGridDesiredSize(ByVal columnsWidthDip As Single,
                                                      ByVal headerHeightDip As Single,
                                                      ByVal rowHeightDip As Single,
                                                      ByVal visibleRowCount As Integer) As SkiaSharp.SKSize
        Dim safeHeaderHeight As Single = NormalizeDataGridExtent(headerHeightDip, True)
        Dim safeRowHeight As Single = NormalizeDataGridExtent(rowHeightDip, False)
        Dim desiredRows As Integer = ResolveDataGridVisibleRows(visibleRowCount)
        Dim heightAllowance As Single = DRAVOLIOComponentSizeContractTokens.DataGridDesiredHeightAllowanceDip
        Return New SkiaSharp.SKSize(
            ResolveDataGridDesiredWidth(columnsWidthDip),
            safeHeaderHeight + (safeRowHeight * desiredRows) + heightAllowance)
    End Function

    ''' <summary>
    ''' Uses the same normalized extents as the desired size, but with the fixed minimum row count
    ''' and the smaller allowance token.
    ''' </summary>
    Friend Shared Function ResolveDataGridMinimumSize(ByVal headerHeightDip As Single,
                                                      ByVal rowHeightDip As Single) As SkiaSharp.SKSize
        Dim safeHeaderHeight As Single = NormalizeDataGridExtent(headerHeightDip, True)
        Dim safeRowHeight As Single = NormalizeDataGridExtent(rowHeightDip, False)
        Dim heightAllowance As Single = DRAVOLIOComponentSizeContractTokens.DataGridMinimumHeightAllowanceDip
        Return New SkiaSharp.SKSize(DRAVOLIOComponentSizeContractTokens.DataGridMinimumWidthDip, safeHeaderHeight + (safeRowHeight * DRAVOLIOComponentSizeContractTokens.DataGridMinimumRowsForMinHeight) + heightAllowance)
    End Function

    ''' <summary>
    ''' Unlike ResolveDataGridDesiredSize, the row count is not clamped to the visible-row tokens
    ''' and no allowance is added. The height therefore tracks the actual number of rows (negative
    ''' counts become 0), so it can exceed the desired height and drive scrolling.
    ''' </summary>
    Friend Shared Function ResolveDataGridScrollContentSize(ByVal columnsWidthDip As Single,
                                                            ByVal headerHeightDip As Single,
                                                            ByVal rowHeightDip As Single,
                                                            ByVal visibleRowCount As Integer) As SkiaSharp.SKSize
        Dim safeHeaderHeight As Single = NormalizeDataGridExtent(headerHeightDip, True)
        Dim safeRowHeight As Single = NormalizeDataGridExtent(rowHeightDip, False)
        Return New SkiaSharp.SKSize(
            ResolveDataGridDesiredWidth(columnsWidthDip),
            safeHeaderHeight + (safeRowHeight * Math.Max(0, visibleRowCount)))
    End Function

    ''' <summary>
    ''' Track plus frame in each axis. VerticalBlock adds the gap and label below the height,
    ''' HorizontalSide adds them to the width, and None or any other value adds no label space. A
    ''' 200 by 8 track with frame 2, gap 6 and a 14 label as a block gives 202 by 30.
    ''' </summary>
    Friend Shared Function ResolveProgressBarDesiredSize(ByVal trackWidth As Single,
                                                        ByVal trackHeight As Single,
                                                        ByVal labelAxis As DRAVOLIOProgressBarIntrinsicLabelAxis,
                                                        ByVal labelGap As Single,
                                                        ByVal labelExtent As Single,
                                                        ByVal frameExtra As Single) As SkiaSharp.SKSize
        Dim width As Single = SanitizeLength(trackWidth) + SanitizeLength(frameExtra)
        Dim height As Single = SanitizeLength(trackHeight) + SanitizeLength(frameExtra)
        Dim gap As Single = SanitizeLength(labelGap)
        Dim extent As Single = SanitizeLength(labelExtent)

        Select Case labelAxis
            Case DRAVOLIOProgressBarIntrinsicLabelAxis.VerticalBlock
                Return New SkiaSharp.SKSize(width, height + gap + extent)
            Case DRAVOLIOProgressBarIntrinsicLabelAxis.HorizontalSide
                Return New SkiaSharp.SKSize(width + gap + extent, height)
            Case Else
                Return New SkiaSharp.SKSize(width, height)
        End Select
    End Function

    Friend Shared Function ResolveProgressBarMinimumSize(ByVal labelAxis As DRAVOLIOProgressBarIntrinsicLabelAxis,
                                                         ByVal labelGap As Single,
                                                         ByVal labelExtent As Single,
                                                         ByVal frameExtra As Single) As SkiaSharp.SKSize
        ' The minimum reuses the desired rule with a fixed 48 by 18 track, so label and frame
        ' space are kept even at the smallest size.
        Return ResolveProgressBarDesiredSize(48.0F, 18.0F, labelAxis, labelGap, labelExtent, frameExtra)
    End Function

    ''' <summary>
    ''' The frame extra is added once per axis in the size, so each side gets half of it: a frame of
    ''' 4 gives an inset of 2 all round.
    ''' </summary>
    Friend Shared Function CreateProgressBarContentInset(ByVal frameExtra As Single) As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(Math.Max(0.0F, SanitizeLength(frameExtra) * 0.5F))
    End Function

    ''' <summary>
    ''' Width starts from DefaultSize. A finite positive available width at least MinWidth caps it,
    ''' while a smaller available width sets it to MinWidth exactly, even when the default width is
    ''' smaller than MinWidth. Height is always the default height.
    ''' </summary>
    Friend Shared Function ResolveOperationProgressBoxDesiredSize(ByVal availableSize As SkiaSharp.SKSize) As SkiaSharp.SKSize
        Dim intrinsicSize As SkiaSharp.SKSize = ZenleNor.Values.OperationProgressBoxTokens.DefaultSize
        Dim desiredWidth As Single = SanitizeLength(intrinsicSize.Width)

        If availableSize.Width > 0.0F AndAlso Not Single.IsInfinity(availableSize.Width) Then
            If availableSize.Width >= Values.OperationProgressBoxTokens.MinWidth Then
                desiredWidth = Math.Min(desiredWidth, availableSize.Width)
            Else
                desiredWidth = Values.OperationProgressBoxTokens.MinWidth
            End If
        End If

        Return New SkiaSharp.SKSize(desiredWidth, SanitizeLength(intrinsicSize.Height))
    End Function

    ''' <summary>
    ''' The minimum height of 114 is a literal, independent of the DefaultSize height used for the
    ''' desired size.
    ''' </summary>
    Friend Shared Function ResolveOperationProgressBoxMinimumSize() As SkiaSharp.SKSize
        Return New SkiaSharp.SKSize(Values.OperationProgressBoxTokens.MinWidth, 114.0F)
    End Function

    Friend Shared Function CreateOperationProgressBoxContentInset() As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(Values.OperationProgressBoxTokens.PaddingLeft, Values.OperationProgressBoxTokens.PaddingTop, Values.OperationProgressBoxTokens.PaddingRight, Values.OperationProgressBoxTokens.PaddingBottom)
    End Function

    Friend Shared Function CreateOperationProgressBoxVisualOverflowInset() As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(Values.OperationProgressBoxTokens.VisualOverflowDip)
    End Function

    ''' <summary>
    ''' Tells ResolveProgressBarDesiredSize which axis the label extends: none, a block added to the
    ''' height, or a side label added to the width.
    ''' </summary>
    Friend Enum DRAVOLIOProgressBarIntrinsicLabelAxis
        None = 0
        VerticalBlock = 1
        HorizontalSide = 2
    End Enum

End Class
End Namespace
