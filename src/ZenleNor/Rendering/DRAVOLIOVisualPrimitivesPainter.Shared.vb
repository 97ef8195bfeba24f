Option Strict On
Option Explicit On
Imports SkiaSharp
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports ZenleNor.Architecture
Imports ZenleNor.Diagnostics
Imports ZenleNor.Values
Namespace ZenleNor.Rendering

    Partial Friend NotInheritable Class DRAVOLIOVisualPrimitivesPainter
REM ════════════════════════════════════════════════════════════════════════════════
REM Base layer edge (public stroke class also depends on this source)
REM ════════════════════════════════════════════════════════════════════════════════
REM Private canonical ring boundary: no dedicated surface-only logic. Geometry and shape resolver boundary:
REM do not depend on private surface pixel alignment.
REM ════════════════════════════════════════════════════════════════════════════════

        Friend Structure StrokeRoundRectInfo
            ''' <summary>
            ''' When HasValue is False, Rect is empty and the caller should not stroke.
            ''' </summary>
            Friend Rect As SKRect
            Friend Radius As Single
            Friend StrokeWidth As Single
            Friend HasValue As Boolean
        End Structure

        Friend Shared Function BuildStrokeRoundRectInfo(baseRect As SKRect,
                                                        baseRadius As Single,
                                                        dpi As Single,
                                                        edgeInsetPx As Single,
                                                        strokeWidthPx As Single) As StrokeRoundRectInfo

            ' The empty result keeps the requested stroke width unclamped. Only a real result
            ' applies the 1 px minimum.
            Dim empty As New StrokeRoundRectInfo() With {
                .Rect = SKRect.Empty,
                .Radius = 0.0F,
                .StrokeWidth = strokeWidthPx,
                .HasValue = False
            }
            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Return empty
            ' Strokes thinner than 1 px are raised to 1 px.
            Dim stroke = Math.Max(1.0F, strokeWidthPx)

REM Private canonical ring boundary
REM Canonical ring edge outset used by hoisted shadow caster
REM insets the same origin. This keeps sRect, dpi , and
REM inset API in the same direction.
            Dim ringPrimary = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi)
REM radius 歸主系統 ownership, preventing private stroke radius formula drift across surface files.
REM ────────────────────────────────────────────────────────────────────────────
REM has size/dpi in the same direction.
            Dim inset = PixelSnap.PathInset(edgeInsetPx, stroke)

            ' Snapping uses the ring's step so these strokes land on the same pixel grid as the
            ' interaction ring.
            Dim strokeRect = PixelSnap.SnapRect(PixelSnap.InsetAll(baseRect, inset), ringPrimary.SnapStepPx)
            ' An inset that consumes the whole rect yields the empty result instead of a
            ' degenerate stroke.
            If Not PixelSnap.HasArea(strokeRect) Then Return empty

            Return New StrokeRoundRectInfo() With {
                .Rect = strokeRect,
                .Radius = CornerRadii.ResolveInsetRadiusPx(baseRadius, inset),
                .StrokeWidth = stroke,
                .HasValue = True
            }
        End Function

        Friend Shared Function ToDpi100(dpi As Single) As Integer
            ' CInt rounds to the nearest integer, with ties going to even. For example, 1.25
            ' becomes 125 and 1.5 becomes 150.
            Return CInt(dpi * 100.0F)
        End Function

        Friend Shared Function ToRoundedPxInt(v As Single) As Integer
            ' CInt rounds ties to even, so 10.5 becomes 10 and 11.5 becomes 12. Zero or negative
            ' sizes become 1, which still yields a usable key.
            Return Math.Max(1, CInt(v))
        End Function

        Friend Shared Function SanitizeUnitSingle(v As Single, fallbackValue As Single) As Single
            ' A non-finite value falls back to the caller's default, unlike Clamp01, which maps it
            ' to 0.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return fallbackValue
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

        Friend Shared Function Clamp01(v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

        Friend Shared Function WithAlphaByte(c As SKColor, a As Byte) As SKColor
            ' Replaces the alpha outright; the original alpha is not scaled.
            Return New SKColor(c.Red, c.Green, c.Blue, a)
        End Function

        Friend Shared Sub DisposeShader(ByRef sh As SKShader)
            If sh Is Nothing Then Return
            Try
                ' The Finally block clears the caller's reference even if Dispose throws, while
                ' the exception still propagates.
                sh.Dispose()
            Finally
                sh = Nothing
            End Try
        End Sub

REM Canonical clip base boundary
        Friend Shared Sub WithClipRoundRect(canvas As SKCanvas, r As SKRect, radiusPx As Single, drawAction As Action)

            If canvas Is Nothing OrElse drawAction Is Nothing Then Return

            Dim save As Integer
            ' RestoreToCount in the Finally block removes the clip even if drawAction throws. The
            ' clip is antialiased and intersects any clip already set.
            save = canvas.Save()
            Try
                Using clip As New SKPath()
                    clip.AddRoundRect(r, radiusPx, radiusPx)
                    canvas.ClipPath(clip, SKClipOperation.Intersect, True)
                End Using
                drawAction.Invoke()
REM only wrap. It does not replace Geometry and Shape resolvers with private pixel alignment.
REM by SoftChip family painters.
REM Canonical ring border ownership. Shared locals only
            Finally
                canvas.RestoreToCount(save)
            End Try

        End Sub

REM Local after coordinate boundary
REM Caches use compact structured keys, not string signature concatenation.
        Friend Shared Sub WithTranslatedLocalRect(canvas As SKCanvas, baseRect As SKRect, drawAction As Action(Of SKRect))

            If canvas Is Nothing OrElse drawAction Is Nothing Then Return
            Dim save = canvas.Save()
            Try
                ' Inside the action, the origin is the rect's top-left corner, and the action
                ' receives a rect of 0, 0, Width, Height.
                canvas.Translate(baseRect.Left, baseRect.Top)
                Dim r As New SKRect(0.0F, 0.0F, baseRect.Width, baseRect.Height)
                drawAction.Invoke(r)
            Finally
                canvas.RestoreToCount(save)
            End Try

        End Sub

        Friend Shared Function BuildSizeDpiKey(r As SKRect, dpi As Single) As SizeDpiKey
            ' Width and height are rounded and floored at 1, and dpi is stored times 100. Two
            ' rects whose sizes round to the same pixels therefore share a key.
            Return New SizeDpiKey() With {.W = ToRoundedPxInt(r.Width), .H = ToRoundedPxInt(r.Height), .Dpi100 = ToDpi100(dpi)}
        End Function

        Friend Shared Function BuildAcrylicColorKey(topCol As SKColor, midCol As SKColor, botCol As SKColor, wash As SKColor) As AcrylicColorKey
            Return New AcrylicColorKey() With {.Top = topCol, .Mid = midCol, .Bot = botCol, .Wash = wash}
        End Function

        Friend Shared Function SizeDpiKeyEquals(a As SizeDpiKey, b As SizeDpiKey) As Boolean
            Return a.W = b.W AndAlso a.H = b.H AndAlso a.Dpi100 = b.Dpi100
        End Function

        Friend Shared Function AcrylicColorKeyEquals(a As AcrylicColorKey, b As AcrylicColorKey) As Boolean
            ' SKColor equality compares all four channels, so an alpha-only change breaks the
            ' match.
            Return a.Top = b.Top AndAlso a.Mid = b.Mid AndAlso a.Bot = b.Bot AndAlso a.Wash = b.Wash
        End Function

REM canonical ring contract
        Friend Shared Function ComputeRingMetrics(dpi As Single) As DRAVOLIOSurfaceInteractionRing.Metrics
            ' Sanitised first so the metrics are never built from an invalid dpi.
            dpi = PixelSnap.SafeDpi(dpi)
            Return DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi)
        End Function

REM Private canonical ring boundary
        Friend Shared Function SnapRectToRingBase(r As SKRect, m As DRAVOLIOSurfaceInteractionRing.Metrics) As SKRect
            Return DRAVOLIOSurfaceInteractionRing.SnapBaseRect(r, m)
        End Function

        Friend Shared Function ResolveSurfaceRadiusPx(contract As DRAVOLIOResolvedComponentContract,
                                                      rBase As SKRect,
                                                      dpi As Single) As Single
            ' All three radius resolvers throw on a null contract and assert consumability before
            ' delegating to DRAVOLIORadiusResolver.
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()
            REM The surface/acrylic solid shell is owned by DRAVOLIOSurfaceInteractionRing.
            REM This boundary only acts as a light wrapper: Contract -> Radius Resolver.
            Return DRAVOLIORadiusResolver.ResolveSurfacePx(contract, rBase, dpi)
        End Function

        Friend Shared Function ResolveInteractionRadiusPx(contract As DRAVOLIOResolvedComponentContract,
                                                          rBase As SKRect,
                                                          dpi As Single) As Single
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()
            REM ensuring auxiliary/special click or interaction shapes follow the same Contract -> Radius Resolver boundary.
            REM action/interaction/input visual thus consume Geometry Core and Radius Core instead of parallel logic.
            Return DRAVOLIORadiusResolver.ResolveInteractionPx(contract, rBase, dpi)
        End Function

        Friend Shared Function ResolveShadowRadiusPx(contract As DRAVOLIOResolvedComponentContract,
                                                     rBase As SKRect,
                                                     dpi As Single) As Single
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()
REM Radius resolve boundary
REM fallback in ElevatedFillPainter and legacy base/shell functions. The current shadow painters consume this Core helper.
            Return DRAVOLIORadiusResolver.ResolveShadowPx(contract, rBase, dpi)
        End Function

        Friend Shared Function ResolveInsetRadiusPx(radiusPx As Single, insetPx As Single) As Single
            Return CornerRadii.ResolveInsetRadiusPx(radiusPx, insetPx)
        End Function

    End Class
End Namespace
