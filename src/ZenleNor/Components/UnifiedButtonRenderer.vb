' Paints a full button on an SKCanvas in a fixed layer order: layered shadow, then chrome, then an
' interaction overlay when needed, then icon and text, so each layer sits on the previous one.
' Draw screens its inputs, opens a contract render scope and snaps the base rect. It then asks
' DRAVOLIOButtonStateResolver for a render spec and passes the spec's colors and vertical offset
' to DrawContent. DrawContent lays icon and text out inside padded bounds, truncates text with an
' ellipsis by binary search and clips drawing to the padding box. Paints come from the context's
' typography, and RenderResources keeps them with their font metrics plus a bounded cache of
' measured text widths.
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Theming
Imports ZenleNor.Controls
Imports ZenleNor.General
Imports ZenleNor.Rendering
Imports ZenleNor.Values
Namespace ZenleNor.Components
Friend NotInheritable Class UnifiedButtonRenderer
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Owned by the caller and passed to every Draw call. Dispose disposes the cached paints and
    ''' empties both caches.
    ''' </summary>
    Friend NotInheritable Class RenderResources
        Implements IDisposable
        ''' <summary>
        ''' When MeasureCache reaches this count, it is emptied completely before the next insert.
        ''' </summary>
        Friend Const MeasureCacheLimit As Integer = 256
        ''' <summary>
        ''' Keyed by style, packed color and scaled dpi. Each entry owns its paint, which is
        ''' disposed when the entry is replaced or in Dispose.
        ''' </summary>
        Public ReadOnly MetricsCache As New Dictionary(Of PaintKey, PaintCacheEntry)
        ''' <summary>
        ''' Keys have the form typeface key|text size|text, so the same string at another size or
        ''' face is measured again.
        ''' </summary>
        Public ReadOnly MeasureCache As New Dictionary(Of String, Single)
        Private _disposed As Boolean
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Makes repeat calls no-ops.
            If _disposed Then Return
            _disposed = True
            For Each entry As PaintCacheEntry In MetricsCache.Values
                If entry IsNot Nothing AndAlso entry.Paint IsNot Nothing Then entry.Paint.Dispose()
            Next
            MetricsCache.Clear()
            MeasureCache.Clear()
        End Sub
    End Class
    Friend Shared Sub Draw(
        canvas As SKCanvas,
        ctx As JalriRexContext,
        primitives As DRAVOLIOVisualPrimitivesPainter,
        shadow As DRAVOLIOShadowPainter,
        rPx As SKRect,
        personality As DRAVOLIOButtonPersonality,
        text As String,
        state As DRAVOLIOButtonState,
        contract As DRAVOLIOResolvedComponentContract,
        isSelected As Boolean,
        isDefault As Boolean,
        intent As DRAVOLIOButtonIntent,
        drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor),
        drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor),
        iconPlacement As DRAVOLIOButtonIconPlacement,
        dpi As Single,
        res As RenderResources)
        ' A missing painter, context or resources makes the call draw nothing, but a null contract
        ' is an error and throws.
        If canvas Is Nothing OrElse ctx Is Nothing OrElse primitives Is Nothing OrElse shadow Is Nothing OrElse res Is Nothing Then Return
        If contract Is Nothing Then
            Throw New ArgumentNullException(NameOf(contract))
        End If
        ' A rect 1 px or less in either dimension draws nothing.
        If rPx.Width <= 1.0F OrElse rPx.Height <= 1.0F Then Return
        Dim drawScope As DRAVOLIOContractRenderScope = CreateDrawScope(contract)
        drawScope.RequireAnyLayer(
            DRAVOLIORenderLayer.Surface,
            DRAVOLIORenderLayer.Shadow,
            DRAVOLIORenderLayer.Text,
            DRAVOLIORenderLayer.Hover,
            DRAVOLIORenderLayer.Pressed,
            DRAVOLIORenderLayer.Focus)
        ' dpi is sanitized once here, and all later sizes use this value.
        dpi = PixelSnap.SafeDpi(dpi)
        Dim foundation = ctx.Theme
        If foundation Is Nothing Then Return
        ' The same -1 arguments are passed to DrawOverlay below.
        Dim baseMetrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
        Dim baseRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(rPx, baseMetrics)
        If Not PixelSnap.HasArea(baseRect, 1.0F) Then Return
        Dim renderSpec = DRAVOLIOButtonStateResolver.ResolveRenderSpec(
            ctx,
            personality,
            intent,
            isDefault,
            state,
            contract,
            isSelected,
            baseRect,
            dpi)
        ' The shadow is drawn first so the chrome covers it.
        shadow.DrawLayeredShadow(canvas, renderSpec.ShadowRect, contract, dpi, DRAVOLIOAppThemeContracts.Foundation(foundation).Surface)
        primitives.DrawButtonChrome(canvas, ctx, baseRect, dpi, contract, DRAVOLIOVisualPrimitivesPainter.BuildButtonChromeSpec(renderSpec.Surface))
        ' The overlay is drawn only outside the Normal state, and only when it has a fill or ring
        ' to show.
        If renderSpec.DRAVOLIOVisualInteractionState <> MelneZaState.Normal AndAlso
           (renderSpec.Overlay.FillEnabled OrElse renderSpec.Overlay.RingEnabled) Then
            DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas,
                                                  baseRect,
                                                  contract,
                                                  renderSpec.Overlay,
                                                  dpi,
                                                  -1.0F,
                                                  -1.0F,
                                                  -1.0F,
                                                  -1.0F)
        End If
        ' Content goes last so the icon and text stay above the chrome and overlay.
        DrawContent(canvas, ctx, baseRect, renderSpec.ContentOffsetY, renderSpec.DRAVOLIOVisualInteractionState, text, renderSpec.TextColor, renderSpec.IconColor, drawIcon, drawIconEmphasis, iconPlacement, dpi, res)
    End Sub
    Private Shared Function CreateDrawScope(contract As DRAVOLIOResolvedComponentContract) As DRAVOLIOContractRenderScope
        If contract Is Nothing Then
            Throw New ArgumentNullException(NameOf(contract))
        End If
        ' Declares the same six layers that Draw then requires.
        Return DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOButton)(
            "UnifiedButtonRenderer",
            contract,
            DRAVOLIORenderLayer.Surface,
            DRAVOLIORenderLayer.Shadow,
            DRAVOLIORenderLayer.Text,
            DRAVOLIORenderLayer.Hover,
            DRAVOLIORenderLayer.Pressed,
            DRAVOLIORenderLayer.Focus)
    End Function
    ''' <summary>
    ''' Gets a paint from the typography on every call and pairs it with a cache entry. If an entry
    ''' exists for the key and its typeface key still matches, the entry takes the new paint,
    ''' disposing its old one if different, and keeps any cached metrics. Otherwise a fresh entry
    ''' without metrics replaces it. Returns Nothing when the context, typography, resources or
    ''' paint are missing.
    ''' </summary>
    Private Shared Function GetPaintEntry(ctx As JalriRexContext,
                                          style As DRAVOLIOTypography.DRAVOLIOTextStyle,
                                          color As SKColor,
                                          dpi As Single,
                                          res As RenderResources) As PaintCacheEntry
        'use JalriRexContext as the single owner of font objects.
        'UnifiedButtonRenderer must not construct SKPaint or SKFont directly.
        If ctx Is Nothing OrElse ctx.Typography Is Nothing OrElse res Is Nothing Then Return Nothing
        Dim p = ctx.Typography.CreatePaint(style, color)
        If p Is Nothing Then Return Nothing
        ' The key holds style, color and dpi only; text size is not part of it.
        Dim key = New PaintKey(CInt(style), color, dpi)
        Dim entry As PaintCacheEntry = Nothing
        'reuse theme-owned paint object identity, cache only derived metadata.
        If res.MetricsCache.TryGetValue(key, entry) AndAlso
           entry IsNot Nothing AndAlso
           String.Equals(entry.TypefaceKey, SafeTypefaceKey(p), StringComparison.Ordinal) Then
            If entry.Paint IsNot Nothing AndAlso entry.Paint IsNot p Then entry.Paint.Dispose()
            entry.Paint = p
            Return entry
        End If
        ' Reached on a miss or a typeface change; the stale entry's paint is disposed before the
        ' new entry replaces it in the dictionary.
        If entry IsNot Nothing AndAlso entry.Paint IsNot Nothing AndAlso entry.Paint IsNot p Then entry.Paint.Dispose()
        entry = New PaintCacheEntry() With {
            .Paint = p,
            .HasMetrics = False,
            .TypefaceKey = SafeTypefaceKey(p)
        }
        res.MetricsCache(key) = entry
        Return entry
    End Function
    ''' <summary>
    ''' Reads FontMetrics once and marks the entry, so DrawContent reuses the stored metrics on
    ''' later calls.
    ''' </summary>
    Private Shared Function CacheMetrics(entry As PaintCacheEntry) As SKFontMetrics
        entry.Metrics = entry.Paint.FontMetrics
        entry.HasMetrics = True
        Return entry.Metrics
    End Function
    ''' <summary>
    ''' A value type whose three fields are compared by the default structure equality, which the
    ''' dictionary lookup relies on.
    ''' </summary>
    Friend Structure PaintKey
        Public ReadOnly StyleId As Integer
        Public ReadOnly ColorArgb As UInteger
        Public ReadOnly Dpi100 As Integer
        Friend Sub New(styleId As Integer, color As SKColor, dpi As Single)
            Me.StyleId = styleId
            Me.ColorArgb = PackColorArgb(color)
            ' CInt rounds to the nearest integer, so dpi 1.5 gives 150, and scales closer than
            ' about 0.005 can share a key.
            Me.Dpi100 = CInt(dpi * 100.0F)
        End Sub
        Private Shared Function PackColorArgb(c As SKColor) As UInteger
            ' For example, alpha 255, red 16, green 32 and blue 48 pack to 0xFF102030.
            Return (CUInt(c.Alpha) << 24) Or (CUInt(c.Red) << 16) Or (CUInt(c.Green) << 8) Or CUInt(c.Blue)
        End Function
    End Structure
    Friend NotInheritable Class PaintCacheEntry
        Friend Property Paint As SKPaint
        Friend Property Metrics As SKFontMetrics
        Friend Property HasMetrics As Boolean
        Friend Property TypefaceKey As String
    End Class
    Private Shared Function SafeTypefaceKey(p As SKPaint) As String
        If p Is Nothing Then Return "paint:null"
        Dim typeface = p.Typeface
        If typeface Is Nothing Then Return "typeface:null"
        ' Built with the invariant culture, so the key does not change with the current locale.
        Return "typeface:" & typeface.FamilyName & "|" & typeface.FontWeight.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & typeface.FontWidth.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & CInt(typeface.FontSlant).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function
    Private Shared Function MeasureTextCached(p As SKPaint, typefaceKey As String, s As String, res As RenderResources) As Single
        If String.IsNullOrEmpty(s) OrElse p Is Nothing Then Return 0.0F
        ' The text size is formatted to at most three decimals, so sizes differing only beyond
        ' that share a cached width.
        Dim keyText = typefaceKey & "|" & p.TextSize.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & "|" & s
        Dim textWidth As Single
        If res.MeasureCache.TryGetValue(keyText, textWidth) Then Return textWidth
        textWidth = TextRendering.DRAVOLIOShapedText.MeasureWidth(s, p)
        ' Intentionally simple: avoid unbounded growth by clearing when it gets large.
        If res.MeasureCache.Count >= RenderResources.MeasureCacheLimit Then res.MeasureCache.Clear()
        res.MeasureCache(keyText) = textWidth
        Return textWidth
    End Function
    ''' <summary>
    ''' Returns the text unchanged if it fits and nothing if even the ellipsis alone is too wide.
    ''' Otherwise returns the longest trimmed prefix plus an ellipsis that fits.
    ''' </summary>
    Private Shared Function FitTextToWidth(text As String, maxWidth As Single, p As SKPaint, typefaceKey As String, res As RenderResources) As String
        Dim value = If(text, String.Empty)
        If value.Length = 0 Then Return String.Empty
        If p Is Nothing OrElse res Is Nothing Then Return value
        If maxWidth <= 0.0F Then Return String.Empty
        If MeasureTextCached(p, typefaceKey, value, res) <= maxWidth Then Return value
        If MeasureTextCached(p, typefaceKey, "…", res) > maxWidth Then Return String.Empty
        ' A prefix of length low always fits (length 0 is just the ellipsis, checked above), and
        ' high bounds the answer. At 10 px per character with maxWidth 55, "Download" starts at
        ' low 0 and high 8. Mid 4 "Down…" fits, mid 6 is too wide (high 5), and mid 5 is too wide
        ' (high 4), ending at "Down…".
        Dim low = 0
        Dim high = value.Length
        While low < high
            ' Rounding mid up makes low = mid progress, so the loop always terminates.
            Dim mid = low + (high - low + 1) \ 2
            Dim candidate = value.Substring(0, mid).TrimEnd() & "…"
            If MeasureTextCached(p, typefaceKey, candidate, res) <= maxWidth Then
                low = mid
            Else
                high = mid - 1
            End If
        End While
        ' The found length passes through KeepSurrogatePairWhole before slicing; zero or less
        ' yields the bare ellipsis.
        low = DRAVOLIOTextCore.KeepSurrogatePairWhole(value, low)
        If low <= 0 Then Return "…"
        Return value.Substring(0, low).TrimEnd() & "…"
    End Function
    Private Shared Function Clamp(v As Single, lo As Single, hi As Single) As Single
        If v < lo Then Return lo
        If v > hi Then Return hi
        Return v
    End Function
    Private Shared Sub DrawResolvedButtonText(canvas As SKCanvas, text As String, x As Single, baselineY As Single, paint As SKPaint)
        If canvas Is Nothing OrElse paint Is Nothing OrElse String.IsNullOrEmpty(text) Then Return
        ' Printable ASCII that is not right-to-left goes through plain canvas.DrawText; everything
        ' else goes through shaped drawing.
        If IsSimpleLeftToRightText(text) Then
            canvas.DrawText(text, x, baselineY, paint)
            Return
        End If
        TextRendering.DRAVOLIOShapedText.Draw(canvas, text, x, baselineY, paint)
    End Sub
    Private Shared Function IsSimpleLeftToRightText(text As String) As Boolean
        If String.IsNullOrEmpty(text) Then Return True
        If TextRendering.DRAVOLIOShapedText.IsRtl(text) Then Return False
        For Each chText As Char In text
            Dim codePoint = AscW(chText)
            ' Characters above 126 force the shaped path, while control characters below 32 stay
            ' on the fast path.
            If codePoint < 0 OrElse codePoint > 126 Then Return False
        Next
        Return True
    End Function
    Private Shared Sub DrawContent(canvas As SKCanvas, ctx As JalriRexContext,
                                    baseRect As SKRect,
                                    contentOffsetY As Single,
                                    interactionState As MelneZaState,
                                    text As String,
                                    textColor As SKColor,
                                    iconColor As SKColor,
                                    drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor),
                                    drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor),
                                    iconPlacement As DRAVOLIOButtonIconPlacement,
                                    dpi As Single,
                                    res As RenderResources)
        ' Sizes are DIP constants times dpi: 14 for horizontal padding, 17 for the icon and 9 for
        ' the gap.
        Dim padX = 14.0F * dpi
        ' For positive dpi, the Max always picks 4.9 * dpi.
        Dim padY = Math.Max(2.0F * dpi, 4.9F * dpi)
        Dim iconSize = 17.0F * dpi
        Dim gap = 9.0F * dpi
        Dim renderText = If(text, String.Empty)
        'Consume DRAVOLIOTypography as the single text style resolver.
        'UnifiedButtonRenderer must not call GetFont(...) or Controls.DRAVOLIOButton.GetFont(...).
        Dim paintEntry = GetPaintEntry(ctx, DRAVOLIOTypography.DRAVOLIOTextStyle.Button, textColor, dpi, res)
        Dim paint = If(paintEntry Is Nothing, Nothing, paintEntry.Paint)
        If paint Is Nothing Then Return
        Dim metrics = If(paintEntry.HasMetrics, paintEntry.Metrics, CacheMetrics(paintEntry))
        'Mandatory icon+text metric cache.
        'icon sizing, gap, text fit and final total width all use the same cached SKPaint metrics.
        Dim hasIcon = drawIcon IsNot Nothing OrElse drawIconEmphasis IsNot Nothing
        ' Both of these placements lay icon and text in one row; any other placement stacks them
        ' vertically.
        Dim iconAtStart = iconPlacement = DRAVOLIOButtonIconPlacement.IconAndText OrElse iconPlacement = DRAVOLIOButtonIconPlacement.Right
        Dim minX = baseRect.Left + padX
        Dim maxX = baseRect.Right - padX
        Dim minY = baseRect.Top + padY
        Dim maxY = baseRect.Bottom - padY
        ' A button at most 28 DIP wide or 9.8 DIP tall is fully consumed by padding, and nothing
        ' is drawn.
        If maxX <= minX OrElse maxY <= minY Then Return
        Dim availableContentWidth = Math.Max(0.0F, maxX - minX)
        Dim maxTextWidth = availableContentWidth
        If hasIcon AndAlso iconAtStart Then
            ' At dpi 1 on a 120 px wide button, 92 px are available, and subtracting 17 for the
            ' icon and 9 for the gap leaves 66 px for text. The gap is not reserved for empty
            ' text.
            maxTextWidth = Math.Max(0.0F, availableContentWidth - iconSize - If(String.IsNullOrEmpty(renderText), 0.0F, gap))
        End If
        renderText = FitTextToWidth(renderText, maxTextWidth, paint, paintEntry.TypefaceKey, res)
        Dim textWidth = MeasureTextCached(paint, paintEntry.TypefaceKey, renderText, res)
        ' Height comes from the font's ascent and descent, not the glyphs, and is zero when the
        ' fitted text is empty.
        Dim textHeight = If(textWidth > 0.0F, Math.Abs(metrics.Ascent) + Math.Abs(metrics.Descent), 0.0F)
        Dim contentW As Single
        Dim contentH As Single
        If hasIcon AndAlso iconAtStart Then
            contentW = iconSize + If(textWidth > 0.0F, gap + textWidth, 0.0F)
            contentH = Math.Max(iconSize, textHeight)
        ElseIf hasIcon Then
            contentW = Math.Max(iconSize, textWidth)
            contentH = iconSize + If(textHeight > 0.0F, gap + textHeight, 0.0F)
        Else
            contentW = textWidth
            contentH = textHeight
        End If
        contentW = Math.Min(contentW, availableContentWidth)
        ' Centered on the button, then clamped into the padding box; a 120 px button with 60 px of
        ' content starts at 30, within 14..46.
        Dim contentLeft = PixelSnap.SnapHalf(Clamp(baseRect.MidX - contentW / 2.0F, minX, maxX - contentW))
        Dim contentTop = PixelSnap.SnapHalf(Clamp(baseRect.MidY - contentH / 2.0F + contentOffsetY, minY, maxY - contentH))
        Dim iconDrawAction = drawIcon
        ' In interactive states the emphasis icon is used, falling back to the plain icon when
        ' none is given.
        If ButtonPolicyDefaults.IsInteractive(interactionState) Then iconDrawAction = If(drawIconEmphasis, drawIcon)
        Dim textX = contentLeft
        Dim textCenterY = contentTop + contentH / 2.0F
        Dim iconRect = SKRect.Empty
        Dim clipRect = New SKRect(minX, minY, maxX, maxY)
        ' Restore sits in Finally, so a throwing icon callback still leaves the canvas state and
        ' clip as they were.
        canvas.Save()
        Try
            canvas.ClipRect(clipRect, SKClipOperation.Intersect, True)
            If hasIcon Then
                If iconAtStart Then
                    ' Row layouts center the icon on the button's mid line plus the offset, nudged
                    ' up 0.1 DIP, instead of on contentTop.
                    Dim areaCenterY = baseRect.MidY + (-0.1F * dpi) + contentOffsetY
                    If iconPlacement = DRAVOLIOButtonIconPlacement.IconAndText Then
                        iconRect = New SKRect(contentLeft, areaCenterY - iconSize / 2.0F, contentLeft + iconSize, areaCenterY + iconSize / 2.0F)
                        textX = iconRect.Right + If(textWidth > 0.0F, gap, 0.0F)
                    Else
                        ' Right placement puts the text first at contentLeft and the icon after
                        ' it, separated by the gap only when there is text.
                        textX = contentLeft
                        iconRect = New SKRect(contentLeft + textWidth + If(textWidth > 0.0F, gap, 0.0F), areaCenterY - iconSize / 2.0F, contentLeft + textWidth + If(textWidth > 0.0F, gap, 0.0F) + iconSize, areaCenterY + iconSize / 2.0F)
                    End If
                Else
                    ' Stacked layouts center both icon and text horizontally on the button rather
                    ' than on contentLeft.
                    Dim iconX = baseRect.MidX - iconSize / 2.0F
                    ' Top puts the icon above the text; any other stacked placement puts the text
                    ' first and the icon below it.
                    If iconPlacement = DRAVOLIOButtonIconPlacement.Top Then
                        iconRect = New SKRect(iconX, contentTop, iconX + iconSize, contentTop + iconSize)
                        textCenterY = iconRect.Bottom + If(textHeight > 0.0F, gap, 0.0F) + textHeight / 2.0F
                    Else
                        textCenterY = contentTop + textHeight / 2.0F
                        iconRect = New SKRect(iconX, contentTop + textHeight + If(textHeight > 0.0F, gap, 0.0F), iconX + iconSize, contentTop + textHeight + If(textHeight > 0.0F, gap, 0.0F) + iconSize)
                    End If
                    textX = baseRect.MidX - textWidth / 2.0F
                End If
                If iconDrawAction IsNot Nothing Then iconDrawAction(canvas, PixelSnap.SnapRectHalf(iconRect), dpi, iconColor)
            End If

            If textWidth > 0.0F Then
                ' Ascent is negative, so with ascent -12 and descent 4 the baseline lands 4 px
                ' below the text center, then 0.15 DIP higher before snapping.
                Dim baselineY = PixelSnap.SnapHalf(textCenterY - (metrics.Ascent + metrics.Descent) / 2.0F + (-0.15F * dpi))
                DrawResolvedButtonText(canvas, renderText, PixelSnap.SnapHalf(textX), baselineY, paint)
            End If
        Finally
            canvas.Restore()
        End Try
    End Sub
End Class
End Namespace
