' Paints a button onto a Skia canvas in a fixed order: layered shadow, surface, state overlay,
' then icon and label. Draw validates its inputs, snaps the button rectangle with SurfaceRing
' metrics and asks DRAVOLIOButtonStateResolver for a render spec that holds colors, overlay,
' shadow rectangle and content offset. DrawContent then sizes the icon-and-text block and centers
' it inside padded bounds. A caller-owned RenderResources carries paint and text-width caches
' across calls and must be disposed to release the cached paints.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Globalization
Imports JalriRex.General
Imports JalriRex.Rendering
Imports JalriRex.Theming
Imports SkiaSharp

Namespace JalriRex.Components

    Friend NotInheritable Class UnifiedButtonRenderer
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Missing canvas, context, painters, resources or theme end the call silently, and so does
        ''' a rectangle one pixel or less in either dimension.
        ''' </summary>
        Friend Shared Sub Draw(
            ByVal canvas As SKCanvas,
            ByVal ctx As ThemeContext,
            ByVal primitives As SurfacePrimitivesPainter,
            ByVal shadow As SurfaceShadowPainter,
            ByVal rPx As SKRect,
            ByVal personality As ButtonPersonality,
            ByVal text As String,
            ByVal state As DRAVOLIOButtonState,
            ByVal contract As Architecture.DRAVOLIOResolvedComponentContract,
            ByVal isSelected As Boolean,
            ByVal isDefault As Boolean,
            ByVal intent As ButtonIntent,
            ByVal drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor),
            ByVal drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor),
            ByVal iconPlacement As JalriRex.Controls.DRAVOLIOButtonIconPlacement,
            ByVal dpi As Single, ByVal res As RenderResources)

            If canvas Is Nothing OrElse ctx Is Nothing OrElse primitives Is Nothing OrElse shadow Is Nothing OrElse res Is Nothing Then Return
            ' Unlike the other inputs, a missing contract is treated as an error rather than a
            ' silent skip.
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If rPx.Width <= 1.0F OrElse rPx.Height <= 1.0F Then Return

            Dim scope As Architecture.DRAVOLIOContractRenderScope = CreateDrawScope(contract)

            ' The same six layers are listed here and in the scope built by CreateDrawScope.
            scope.RequireAnyLayer(New Architecture.DRAVOLIORenderLayer() {
                Architecture.DRAVOLIORenderLayer.Surface,
                Architecture.DRAVOLIORenderLayer.Shadow,
                Architecture.DRAVOLIORenderLayer.Text,
                Architecture.DRAVOLIORenderLayer.Hover,
                Architecture.DRAVOLIORenderLayer.Pressed,
                Architecture.DRAVOLIORenderLayer.Focus})

            ' The dpi is normalized before any metric, padding or snap uses it.
            dpi = PixelSnap.SafeDpi(dpi)

            Dim tm As Theming.IAppTheme = ctx.Theme
            If tm Is Nothing Then Return

            Dim ringM As SurfaceRing.Metrics = SurfaceRing.GetMetrics(dpi,
                                                                      -1.0F,
                                                                      -1.0F,
                                                                      -1.0F,
                                                                      -1.0F)

            ' Everything after this point works from the snapped rectangle, except the shadow,
            ' which uses the rectangle from the render spec.
            Dim snapped As SKRect = SurfaceRing.SnapBaseRect(rPx, ringM)
            If Not PixelSnap.HasArea(snapped, 1.0F) Then Return

            Dim renderSpec As DRAVOLIOButtonStateResolver.ButtonStateRenderSpec =
                DRAVOLIOButtonStateResolver.ResolveRenderSpec(ctx,
                                                         personality,
                                                         intent,
                                                         isDefault,
                                                         state,
                                                         contract,
                                                         isSelected,
                                                         snapped,
                                                         dpi)

            ' The shadow is painted first so that the surface drawn next covers its inner part.
            shadow.DrawLayeredShadow(canvas,
                                     renderSpec.ShadowRect,
                                     contract,
                                     dpi,
                                     tm.Surface)

            Dim surfaceSpec As SurfacePrimitivesPainter.ButtonSurfaceSpec =
                SurfacePrimitivesPainter.BuildButtonSurfaceSpec(renderSpec.Surface)

            primitives.DrawButtonSurface(
                canvas,
                ctx,
                snapped,
                dpi,
                contract,
                surfaceSpec)

            ' An overlay is drawn only in a non-default interaction state, and only when its fill
            ' or ring is enabled.
            If renderSpec.InteractionState <> Architecture.MelneZaState.[Default] Then
                If renderSpec.Overlay.FillEnabled OrElse renderSpec.Overlay.RingEnabled Then
                    SurfaceRing.DrawOverlay(canvas,
                                            snapped,
                                            contract,
                                            renderSpec.Overlay,
                                            dpi,
                                            -1.0F,
                                            -1.0F,
                                            -1.0F,
                                            -1.0F)
                End If
            End If

            ' Content comes last so that the label and icon sit above the surface and the overlay.
            DrawContent(canvas,
                        ctx,
                        snapped,
                        renderSpec.ContentOffsetY,
                        renderSpec.InteractionState,
                        text,
                        renderSpec.TextColor,
                        renderSpec.IconColor,
                        drawIcon,
                        drawIconEmphasis,
                        iconPlacement,
                        dpi,
                        res)
        End Sub

        Private Shared Function CreateDrawScope(ByVal contract As Architecture.DRAVOLIOResolvedComponentContract) As Architecture.DRAVOLIOContractRenderScope
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

            Return Architecture.DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of Controls.DRAVOLIOButton)(
                "UnifiedButtonRenderer",
                contract,
                New Architecture.DRAVOLIORenderLayer() {
                    Architecture.DRAVOLIORenderLayer.Surface,
                    Architecture.DRAVOLIORenderLayer.Shadow,
                    Architecture.DRAVOLIORenderLayer.Text,
                    Architecture.DRAVOLIORenderLayer.Hover,
                    Architecture.DRAVOLIORenderLayer.Pressed,
                    Architecture.DRAVOLIORenderLayer.Focus})
        End Function

#Region "Render caching"

        ''' <summary>
        ''' Cache key for label paints, built from the text style, the exact color and the dpi.
        ''' </summary>
        Friend Structure PaintKey
            Friend ReadOnly StyleId As Integer
            Friend ReadOnly ColorArgb As UInteger
            Friend ReadOnly Dpi100 As Integer

            Friend Sub New(ByVal styleId As Integer, ByVal color As SKColor, ByVal dpi As Single)
                Me.StyleId = styleId
                Me.ColorArgb = PackColorArgb(color)
                ' The dpi is scaled by 100 and rounded to an integer, so 1.25 gives 125 and dpi
                ' values that round alike share one entry.
                Me.Dpi100 = CInt(dpi * 100.0F)
            End Sub

            Private Shared Function PackColorArgb(ByVal c As SKColor) As UInteger
                ' Packs alpha, red, green and blue into 8 bits each, from high to low, so opaque
                ' white becomes &HFFFFFFFF.
                Return (CUInt(c.Alpha) << 24) Or (CUInt(c.Red) << 16) Or (CUInt(c.Green) << 8) Or CUInt(c.Blue)
            End Function
        End Structure

        ''' <summary>
        ''' Holds the current paint for a key, its font metrics once computed, and the typeface key
        ''' those metrics belong to.
        ''' </summary>
        Friend NotInheritable Class PaintCacheEntry
            Private _Paint As SKPaint
            Private _Metrics As SKFontMetrics
            Private _HasMetrics As Boolean
            Private _TypefaceKey As String

            Friend Property Paint As SKPaint
                Get
                    Return _Paint
                End Get
                Set(value As SKPaint)
                    _Paint = value
                End Set
            End Property

            Friend Property Metrics As SKFontMetrics
                Get
                    Return _Metrics
                End Get
                Set(value As SKFontMetrics)
                    _Metrics = value
                End Set
            End Property

            Friend Property HasMetrics As Boolean
                Get
                    Return _HasMetrics
                End Get
                Set(value As Boolean)
                    _HasMetrics = value
                End Set
            End Property

            Friend Property TypefaceKey As String
                Get
                    Return _TypefaceKey
                End Get
                Set(value As String)
                    _TypefaceKey = value
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Owned by the caller and passed into Draw. Both dictionaries live for as long as the
        ''' instance does.
        ''' </summary>
        Friend NotInheritable Class RenderResources
            Implements IDisposable

            ''' <summary>
            ''' When the measure cache reaches this count, it is cleared completely before the next
            ''' width is inserted.
            ''' </summary>
            Friend Const MeasureCacheLimit As Integer = 256

            Friend ReadOnly MetricsCache As Dictionary(Of PaintKey, PaintCacheEntry)
            Friend ReadOnly MeasureCache As Dictionary(Of String, Single)
            Private _disposed As Boolean

            Friend Sub New()
                MetricsCache = New Dictionary(Of PaintKey, PaintCacheEntry)()
                MeasureCache = New Dictionary(Of String, Single)()
            End Sub

            ''' <summary>
            ''' Repeated calls return early. The cached paints are disposed and the two dictionaries are cleared.
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                If _disposed Then Return
                _disposed = True
                For Each entry As PaintCacheEntry In MetricsCache.Values
                    If entry IsNot Nothing AndAlso entry.Paint IsNot Nothing Then entry.Paint.Dispose()
                Next
                MetricsCache.Clear()
                MeasureCache.Clear()
            End Sub
        End Class

        ''' <summary>
        ''' A new paint is created on every call. If the cached entry has the same typeface key, the
        ''' new paint replaces the old one, which is disposed, and the cached metrics are kept.
        ''' Otherwise a fresh entry without metrics is stored under the key. Returns Nothing when
        ''' the context, typography, resources or created paint is missing.
        ''' </summary>
        Private Shared Function GetPaintEntry(
            ByVal ctx As ThemeContext,
            ByVal style As JalriRex.Values.Typography.TextStyle,
            ByVal color As SKColor,
            ByVal dpi As Single,
            ByVal res As RenderResources) As PaintCacheEntry

            If ctx Is Nothing OrElse ctx.Typography Is Nothing OrElse res Is Nothing Then Return Nothing

            Dim p As SKPaint = ctx.Typography.CreatePaint(style, color)
            If p Is Nothing Then Return Nothing

            Dim k As PaintKey = New PaintKey(CInt(style), color, dpi)
            Dim e As PaintCacheEntry = Nothing

            If res.MetricsCache.TryGetValue(k, e) AndAlso e IsNot Nothing AndAlso
               String.Equals(e.TypefaceKey, SafeTypefaceKey(p), StringComparison.Ordinal) Then
                If e.Paint IsNot Nothing AndAlso e.Paint IsNot p Then e.Paint.Dispose()
                e.Paint = p
                Return e
            End If

            ' This branch is reached with a non-null entry only when the key matched but the
            ' typeface changed, so the stale paint is disposed before its entry is overwritten.
            If e IsNot Nothing AndAlso e.Paint IsNot Nothing AndAlso e.Paint IsNot p Then e.Paint.Dispose()

            e = New PaintCacheEntry() With {
                .Paint = p,
                .HasMetrics = False,
                .TypefaceKey = SafeTypefaceKey(p)
            }
            res.MetricsCache(k) = e
            Return e
        End Function

        ''' <summary>
        ''' Font metrics are read once per entry and reused until the entry is replaced.
        ''' </summary>
        Private Shared Function CacheMetrics(ByVal entry As PaintCacheEntry) As SKFontMetrics
            entry.Metrics = entry.Paint.FontMetrics
            entry.HasMetrics = True
            Return entry.Metrics
        End Function

        ''' <summary>
        ''' Identifies a typeface by family, weight, width and slant. Fixed markers stand in for a
        ''' missing paint or a missing typeface.
        ''' </summary>
        Private Shared Function SafeTypefaceKey(ByVal p As SKPaint) As String
            If p Is Nothing Then Return "paint:null"
            Dim tf As SKTypeface = p.Typeface
            If tf Is Nothing Then Return "typeface:null"
            Return "typeface:" & tf.FamilyName & ":" &
                tf.FontWeight.ToString(CultureInfo.InvariantCulture) & ":" &
                tf.FontWidth.ToString(CultureInfo.InvariantCulture) & ":" &
                tf.FontSlant.ToString()
        End Function

        ''' <summary>
        ''' Widths are cached by typeface key, text size to three decimals and the text itself. For
        ''' example, size 14.5 and text "OK" give the key "&lt;typeface key&gt;|14.5|OK". Empty text
        ''' returns 0 without being cached.
        ''' </summary>
        Private Shared Function MeasureTextCached(
            ByVal p As SKPaint,
            ByVal typefaceKey As String,
            ByVal s As String,
            ByVal res As RenderResources) As Single

            If String.IsNullOrEmpty(s) OrElse p Is Nothing Then Return 0.0F

            Dim k As String = typefaceKey & "|" & p.TextSize.ToString("0.###", CultureInfo.InvariantCulture) & "|" & s
            Dim cached As Single
            If res.MeasureCache.TryGetValue(k, cached) Then
                Return cached
            End If

            cached = TextRendering.DRAVOLIOShapedText.MeasureWidth(s, p)

            If res.MeasureCache.Count >= RenderResources.MeasureCacheLimit Then
                res.MeasureCache.Clear()
            End If

            res.MeasureCache(k) = cached
            Return cached
        End Function

        ''' <summary>
        ''' The lower bound is tested first, so when hi is below lo the result is lo. Oversized
        ''' content is therefore pinned to the left or top padding.
        ''' </summary>
        Private Shared Function Clamp(ByVal v As Single, ByVal lo As Single, ByVal hi As Single) As Single
            If v < lo Then Return lo
            If v > hi Then Return hi
            Return v
        End Function

        Private Shared Sub DrawResolvedButtonText(
            ByVal canvas As SKCanvas,
            ByVal text As String,
            ByVal x As Single,
            ByVal baselineY As Single,
            ByVal paint As SKPaint)

            If canvas Is Nothing OrElse paint Is Nothing OrElse String.IsNullOrEmpty(text) Then Return

            ' Plain ASCII text that is not right-to-left is drawn directly; everything else goes
            ' through shaped drawing.
            If IsSimpleLeftToRightText(text) Then
                canvas.DrawText(text, x, baselineY, paint)
            Else
                TextRendering.DRAVOLIOShapedText.Draw(canvas, text, x, baselineY, paint)
            End If
        End Sub

        Private Shared Function IsSimpleLeftToRightText(ByVal text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return True
            If TextRendering.DRAVOLIOShapedText.IsRtl(text) Then Return False

            For Each ch As Char In text
                ' &H7E is '~', the last printable ASCII character, so any character above it,
                ' including non-ASCII letters, sends the text to the shaped path.
                If AscW(ch) > &H7E Then Return False
            Next

            Return True
        End Function

#End Region

#Region "Content"

        Private Shared Sub DrawContent(
            ByVal canvas As SKCanvas,
            ByVal ctx As ThemeContext,
            ByVal baseRect As SKRect,
            ByVal contentOffsetY As Single,
            ByVal interactionState As Architecture.MelneZaState,
            ByVal text As String,
            ByVal textColor As SKColor,
            ByVal iconColor As SKColor,
            ByVal drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor),
            ByVal drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor),
            ByVal iconPlacement As JalriRex.Controls.DRAVOLIOButtonIconPlacement,
            ByVal dpi As Single,
            ByVal res As RenderResources)

            ' Layout sizes are given in device-independent units and scaled by dpi. For positive
            ' dpi, the vertical padding equals 5.6 * dpi.
            Dim btnPadX As Single = 16.0F * dpi
            Dim btnPadY As Single = Math.Max(2.0F * dpi, 5.6F * dpi)
            Dim iconSize As Single = 17.0F * dpi
            Dim iconGap As Single = 9.0F * dpi

            Dim t As String = If(text, String.Empty)

            Dim pe As PaintCacheEntry = GetPaintEntry(ctx,
                                                      Values.Typography.TextStyle.Button,
                                                      textColor,
                                                      dpi,
                                                      res)
            Dim pLabel As SKPaint = If(pe Is Nothing, Nothing, pe.Paint)
            If pLabel Is Nothing Then Return

            ' Metrics are computed the first time an entry is used and reused while its typeface
            ' key still matches.
            Dim fm As SKFontMetrics =
                If(pe.HasMetrics, pe.Metrics, CacheMetrics(pe))

            Dim textWidth As Single = MeasureTextCached(pLabel, pe.TypefaceKey, t, res)
            ' Height comes from the font metrics and is zero for empty text, so vertical layouts
            ' reserve no text height or gap for an icon-only button.
            Dim textHeight As Single = If(textWidth > 0.0F, Math.Abs(fm.Ascent) + Math.Abs(fm.Descent), 0.0F)

            ' Auto and Right place the icon beside the text, Auto to the left and Right to the
            ' right. Top puts the icon above the text, and any other placement puts it below.
            Dim hasIcon As Boolean = (drawIcon IsNot Nothing OrElse drawIconEmphasis IsNot Nothing)
            Dim isHorizontalIcon As Boolean = (iconPlacement = Controls.DRAVOLIOButtonIconPlacement.Auto OrElse
                                               iconPlacement = Controls.DRAVOLIOButtonIconPlacement.Right)

            Dim finalW As Single
            Dim finalH As Single

            If hasIcon Then
                If isHorizontalIcon Then
                    ' For example, at dpi 1 with text 40 wide, the block is 17 + 9 + 40 = 66 wide.
                    ' Without text, no gap is added.
                    finalW = iconSize + If(textWidth > 0.0F, iconGap + textWidth, 0.0F)
                    finalH = Math.Max(iconSize, textHeight)
                Else
                    finalW = Math.Max(iconSize, textWidth)
                    finalH = iconSize + If(textHeight > 0.0F, iconGap + textHeight, 0.0F)
                End If
            Else
                finalW = textWidth
                finalH = textHeight
            End If

            Dim minX As Single = baseRect.Left + btnPadX
            Dim maxX As Single = baseRect.Right - btnPadX
            Dim minY As Single = baseRect.Top + btnPadY
            Dim maxY As Single = baseRect.Bottom - btnPadY

            ' The block is centered on the button and then kept inside the padding. For example, a
            ' button spanning 0 to 200 with a block 66 wide gives 100 - 33 = 67, which lies within
            ' 16 to 118, and the result is then snapped to half pixels.
            Dim contentX As Single =
                PixelSnap.SnapHalf(Clamp(baseRect.MidX - (finalW / 2.0F), minX, maxX - finalW))

            ' The content offset shifts the block before clamping, so the padding still limits how
            ' far it can move.
            Dim contentY As Single =
                PixelSnap.SnapHalf(Clamp(baseRect.MidY - (finalH / 2.0F) + contentOffsetY, minY, maxY - finalH))

            Dim resolvedDrawIcon As Action(Of SKCanvas, SKRect, Single, SKColor) = drawIcon

            ' Interactive states prefer the emphasis callback and fall back to drawIcon. Other
            ' states use only drawIcon, so space reserved for an icon given only as an emphasis
            ' callback stays empty there.
            If ButtonPolicyDefaults.IsInteractive(interactionState) Then
                resolvedDrawIcon = If(drawIconEmphasis, drawIcon)
            End If

            Dim textX As Single = contentX
            Dim textCenterY As Single = contentY + (finalH / 2.0F)
            Dim iconBounds As SKRect = SKRect.Empty

            Dim baseTextY As Single

            If hasIcon Then
                If isHorizontalIcon Then
                    ' Side icons are centered on the button's vertical middle, shifted by the
                    ' content offset and a -0.1 * dpi nudge, rather than on contentY.
                    Dim centerY As Single = baseRect.MidY + (-0.1F * dpi) + contentOffsetY

                    If iconPlacement = Controls.DRAVOLIOButtonIconPlacement.Auto Then
                        iconBounds = New SKRect(contentX, centerY - (iconSize / 2.0F), contentX + iconSize, centerY + (iconSize / 2.0F))
                        textX = iconBounds.Right + If(textWidth > 0.0F, iconGap, 0.0F)
                    Else
                        textX = contentX
                        iconBounds = New SKRect(contentX + textWidth + (If(textWidth > 0.0F, iconGap, 0.0F)),
                                                centerY - (iconSize / 2.0F),
                                                contentX + textWidth + (If(textWidth > 0.0F, iconGap, 0.0F)) + iconSize,
                                                centerY + (iconSize / 2.0F))
                    End If
                Else
                    ' This is the icon's left edge, chosen so that the icon is centered on the
                    ' button's horizontal middle. Text in vertical layouts is likewise centered on
                    ' the button, not on contentX.
                    Dim centerX As Single = baseRect.MidX - (iconSize / 2.0F)

                    If iconPlacement = Controls.DRAVOLIOButtonIconPlacement.Top Then
                        iconBounds = New SKRect(centerX, contentY, centerX + iconSize, contentY + iconSize)
                        ' For example, with contentY 10, a 17-pixel icon, a 9-pixel gap and text
                        ' height 20, the text center is 10 + 17 + 9 + 10 = 46.
                        textCenterY = iconBounds.Bottom + If(textHeight > 0.0F, iconGap, 0.0F) + (textHeight / 2.0F)
                    Else
                        textCenterY = contentY + (textHeight / 2.0F)
                        iconBounds = New SKRect(centerX,
                                                contentY + textHeight + (If(textHeight > 0.0F, iconGap, 0.0F)),
                                                centerX + iconSize,
                                                contentY + textHeight + (If(textHeight > 0.0F, iconGap, 0.0F)) + iconSize)
                    End If

                    textX = baseRect.MidX - (textWidth / 2.0F)
                End If

                If resolvedDrawIcon IsNot Nothing Then
                    ' Icon bounds are snapped to half pixels before the callback receives them,
                    ' along with the dpi and the resolved icon color.
                    resolvedDrawIcon(canvas, PixelSnap.SnapRectHalf(iconBounds), dpi, iconColor)
                End If
            End If

            ' Text is drawn only when its measured width is positive, which matches the zero text
            ' height used in the layout above.
            If textWidth > 0.0F Then
                ' Ascent is negative in Skia, so subtracting half of ascent plus descent moves the
                ' baseline below the center. For example, ascent -14 and descent 4 put the
                ' baseline 5 pixels below the center, minus a 0.15 * dpi nudge.
                baseTextY = PixelSnap.SnapHalf(textCenterY - ((fm.Ascent + fm.Descent) / 2.0F) + (-0.15F * dpi))
                DrawResolvedButtonText(canvas, t, PixelSnap.SnapHalf(textX), baseTextY, pLabel)
            End If
        End Sub

#End Region

    End Class

End Namespace
