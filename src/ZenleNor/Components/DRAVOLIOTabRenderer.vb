' Paints a horizontally scrolling tab strip onto a SkiaSharp canvas and answers hit tests against
' the same geometry. Render resolves a theme environment, computes a layout from the control's
' items, measured text widths and scroll offset, and reports scroll metrics back to the owning
' control. It then draws in a fixed order: the strip, the viewport plate, the nav-bay seams and
' chevron buttons when items overflow, the clipped tab items with truncated labels, and finally
' the edge fades. HitIndex and HitNavButton rebuild the layout from the same inputs, so pointer
' hits map to what was drawn. Paths and paints are fields reused across frames, each draw step
' resetting the paint it borrows, and Dispose releases them once.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.Components
    ''' <summary>
    ''' Holds reusable Skia paths and paints plus a cached fallback tab theme, so one instance is
    ''' tied to one sequence of paint and hit-test calls and must not be used after Dispose. Every
    ''' public entry point returns early or returns a neutral value once disposed.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTabRenderer
        Implements IDisposable

        ''' <summary>
        ''' Supplied by the caller and shared with the item-state renderer. Dispose does not release
        ''' it, so its lifetime stays with whoever passed it in.
        ''' </summary>
        Private ReadOnly _primitives As ZenleNor.Rendering.DRAVOLIOVisualPrimitivesPainter
        ''' <summary>
        ''' Created here and disposed here. It is also handed to the item-state renderer, which
        ''' draws item shadows with it.
        ''' </summary>
        Private ReadOnly _shadow As New ZenleNor.Rendering.DRAVOLIOShadowPainter()
        ''' <summary>
        ''' Draws the strip background, item chips and text colours. It receives the same primitives
        ''' and shadow painters as this class, so both paint with one set of helpers.
        ''' </summary>
        Private ReadOnly _state As DRAVOLIOTabItemStateRenderer

        Private ReadOnly _measurePaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .LcdRenderText = True,
            .SubpixelText = True
        }

        ''' <summary>
        ''' The pocket outline path. It is rebuilt with Reset on every nav button draw, and the
        ''' fill, gradient and rim passes all paint this same shape.
        ''' </summary>
        Private ReadOnly _navPocketPath As New SKPath()
        ''' <summary>
        ''' A shorter copy of the pocket, covering only its top part, used for the gloss gradient.
        ''' </summary>
        Private ReadOnly _navPocketGlossPath As New SKPath()
        ''' <summary>
        ''' An inset outline used only for the extra inner rim of a pressed nav button.
        ''' </summary>
        Private ReadOnly _navPocketInnerPath As New SKPath()
        ''' <summary>
        ''' The chevron curve. The wide glow pass and the thin icon pass both stroke it, so they
        ''' match exactly.
        ''' </summary>
        Private ReadOnly _navGlyphPath As New SKPath()
        ''' <summary>
        ''' Flat pocket fill. ResetNavFillPaint restores its baseline before each use.
        ''' </summary>
        Private ReadOnly _navFillPaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True
        }

        ''' <summary>
        ''' Carries the gradient shaders for the pocket body and gloss. The shader is detached right
        ''' after each draw, before the Using block disposes it.
        ''' </summary>
        Private ReadOnly _navFxPaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True
        }

        ''' <summary>
        ''' Shared by the pocket rim, the pressed inner rim, the chevron glow and the chevron icon.
        ''' Because cap, join, width and colour differ between these, each use begins with
        ''' ResetNavStrokePaint.
        ''' </summary>
        Private ReadOnly _navStrokePaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke
        }

        ''' <summary>
        ''' Fills the left and right fade rectangles through a temporary horizontal gradient shader.
        ''' </summary>
        Private ReadOnly _edgeFadePaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill
        }

        ''' <summary>
        ''' Strokes the faint vertical lines beside the viewport when nav buttons are shown.
        ''' </summary>
        Private ReadOnly _seamPaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke
        }

        ''' <summary>
        ''' A tab theme built from the app theme's foundation when the context supplies no complete
        ''' tab theme. It is reused until the app theme Id changes.
        ''' </summary>
        Private _fallbackTheme As ZenleNor.Theming.IMASTabTheme
        ''' <summary>
        ''' The app theme Id the cached fallback was built for. It is compared case-insensitively,
        ''' so "Dark" and "dark" share one cached theme.
        ''' </summary>
        Private _fallbackThemeId As String = String.Empty
        ''' <summary>
        ''' Set on the first Dispose call. Render, HitIndex and HitNavButton check it and do nothing
        ''' afterwards.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Rejects a null painter up front, because every plate draw and the item-state renderer
        ''' depend on it.
        ''' </summary>
        Friend Sub New(primitives As ZenleNor.Rendering.DRAVOLIOVisualPrimitivesPainter)
            If primitives Is Nothing Then
                Throw New ArgumentNullException(NameOf(primitives))
            End If

            _primitives = primitives
            _state = New DRAVOLIOTabItemStateRenderer(_primitives, _shadow)
        End Sub

        ''' <summary>
        ''' A repeated call returns immediately. Each resource is disposed in its own Try, so a
        ''' failure on one paint or path is handed to the silencer and the remaining ones are still
        ''' released.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try : _measurePaint.Dispose() : Catch ex As Exception : ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
            Try : _shadow.Dispose() : Catch ex As Exception : ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try

            Try : _navPocketPath.Dispose() : Catch ex As Exception : ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
            Try : _navPocketGlossPath.Dispose() : Catch ex As Exception : ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
            Try : _navPocketInnerPath.Dispose() : Catch ex As Exception : ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
            Try : _navGlyphPath.Dispose() : Catch ex As Exception : ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
            Try : _navFillPaint.Dispose() : Catch ex As Exception : ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
            Try : _navFxPaint.Dispose() : Catch ex As Exception : ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
            Try : _navStrokePaint.Dispose() : Catch ex As Exception : ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
            Try : _edgeFadePaint.Dispose() : Catch ex As Exception : ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
            Try : _seamPaint.Dispose() : Catch ex As Exception : ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
        End Sub

        ''' <summary>
        ''' Paints one frame of the tab control into pixelBounds. It also has side effects on the
        ''' owner: it pushes scroll limits and may consume and answer a pending request to scroll
        ''' the selected tab into view. If any required input is missing, or the theme cannot be
        ''' resolved, nothing is drawn.
        ''' </summary>
        Friend Sub Render(canvas As SKCanvas,
                          ctx As ZenleNor.Theming.JalriRexContext,
                          owner As ZenleNor.Controls.DRAVOLIOTabControl,
                          contract As ZenleNor.Architecture.DRAVOLIOResolvedComponentContract,
                          pixelBounds As SKRect)

            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse owner Is Nothing OrElse contract Is Nothing Then Return

            ' Creates the render scope for this component with the six layers the renderer uses
            ' and requires at least one of them. It runs before the size and item-count checks, so
            ' it happens even for frames that end up drawing nothing.
            ZenleNor.Architecture.DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of ZenleNor.Controls.DRAVOLIOTabControl)("DRAVOLIOTabRenderer",
                contract,
                ZenleNor.Architecture.DRAVOLIORenderLayer.Surface,
                ZenleNor.Architecture.DRAVOLIORenderLayer.Border,
                ZenleNor.Architecture.DRAVOLIORenderLayer.Text,
                ZenleNor.Architecture.DRAVOLIORenderLayer.Hover,
                ZenleNor.Architecture.DRAVOLIORenderLayer.Pressed,
                ZenleNor.Architecture.DRAVOLIORenderLayer.Focus).
                RequireAnyLayer(
                    ZenleNor.Architecture.DRAVOLIORenderLayer.Surface,
                    ZenleNor.Architecture.DRAVOLIORenderLayer.Border,
                    ZenleNor.Architecture.DRAVOLIORenderLayer.Text,
                    ZenleNor.Architecture.DRAVOLIORenderLayer.Hover,
                    ZenleNor.Architecture.DRAVOLIORenderLayer.Pressed,
                    ZenleNor.Architecture.DRAVOLIORenderLayer.Focus)

            ' Bounds of 1 px or less in either direction, or an empty item list, leave the canvas
            ' untouched.
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return
            If owner.Items.Count <= 0 Then Return

            Dim env As DRAVOLIOTabRenderEnv = Nothing
            ' Needs an app theme with a foundation surface and a complete tab theme. Without them
            ' the frame is skipped rather than painted with partial colours.
            If Not TryBuildEnv(ctx, env) Then Return

            ' The layout plan may override the DPI used for measuring. The theme DPI stays in env
            ' for stroke widths and radii, so layout scale and drawing scale can differ.
            Dim metricDpi As Single = env.Dpi
            Dim layoutPlan = ZenleNor.Controls.DRAVOLIOTabControlLayoutPlan.Create(ctx, pixelBounds, owner.SizeIntent)
            If layoutPlan IsNot Nothing Then
                metricDpi = layoutPlan.MetricDpi
            End If
            ' Text widths are measured through a callback at the same metric DPI, so tab widths
            ' follow label lengths. The owner's current scroll offset positions the items inside
            ' the viewport.
            Dim lay = DRAVOLIOTabLayout.Compute(pixelBounds, metricDpi, owner.Items, Function(text As String) MeasureTabTextWidth(text, metricDpi), owner.ScrollOffsetPx)
            ' Sends the maximum scroll and the viewport width back to the owner, which can clamp
            ' its offset against values from this exact layout.
            owner.UpdateScrollMetrics(lay.MaxScrollOffset, lay.ViewportW)

            ' The request flag is consumed here, so it is honoured only once. When it is set, the
            ' offset that reveals the selected tab is computed from the first layout and applied.
            ' The layout is then rebuilt with the owner's updated offset, so items, nav state and
            ' scroll metrics reflect the new position in this same frame rather than the next one.
            If owner.ConsumeEnsureSelectedVisibleRequest() AndAlso owner.SelectedIndex >= 0 Then
                Dim requiredScrollOffset As Single = DRAVOLIOTabLayout.GetScrollOffsetToRevealItem(lay, owner.SelectedIndex)
                owner.RequestEnsureSelectedVisible(requiredScrollOffset)
                lay = DRAVOLIOTabLayout.Compute(pixelBounds, metricDpi, owner.Items, Function(text As String) MeasureTabTextWidth(text, metricDpi), owner.ScrollOffsetPx)
                owner.UpdateScrollMetrics(lay.MaxScrollOffset, lay.ViewportW)
            End If

            ' The strip is drawn first and everything else sits on top of it.
            _state.DrawStrip(canvas, lay, lay.StripR, env)

            ' When items overflow, the plate, seams and both chevron buttons are drawn. Without
            ' overflow only the plate is drawn. Both buttons are passed along, and each decides on
            ' its own whether it looks disabled.
            If lay.HasOverflow Then
                DrawViewportPlate(canvas, lay, contract, env)
                DrawNavBaySeams(canvas, lay, env)
                DrawNavButton(canvas, ctx, lay, lay.LeftNavR, DRAVOLIOTabNavButtonKind.LeftButton, owner, env)
                DrawNavButton(canvas, ctx, lay, lay.RightNavR, DRAVOLIOTabNavButtonKind.RightButton, owner, env)
            Else
                DrawViewportPlate(canvas, lay, contract, env)
            End If

            ' Item drawing is clipped to the viewport, so tabs scrolled partly out of view are cut
            ' at its edges. RestoreToCount in the Finally block removes the clip even if an item
            ' draw throws.
            Dim clipState As Integer = canvas.Save()
            Try
                canvas.ClipRect(lay.ViewportR, SKClipOperation.Intersect, False)

                ' Null entries in the item list are skipped, but their index still counts, so the
                ' indexes stay aligned with SelectedIndex, HoverIndex and PressedIndex.
                For i As Integer = 0 To owner.Items.Count - 1
                    Dim it = owner.Items(i)
                    If it Is Nothing Then Continue For

                    ' The item rectangle already includes the scroll offset. Intersecting it with
                    ' the viewport drops tabs that are scrolled fully out of view or that show a
                    ' sliver of 1 px or less.
                    Dim itemR = DRAVOLIOTabLayout.ComputeItemRect(lay, i)
                    Dim visibleR = IntersectRect(itemR, lay.ViewportR)
                    If visibleR.Width <= 1.0F OrElse visibleR.Height <= 1.0F Then Continue For

                    Dim st = ResolveItemState(owner, i, it.Enabled)
                    ' The focus ring is shown only on the selected tab, only while the control has
                    ' keyboard focus, and never on a disabled tab.
                    Dim hasFocus = it.Enabled AndAlso owner.HasKeyboardFocus AndAlso i = owner.SelectedIndex

                    _state.DrawItem(canvas, lay, itemR, st, it.Enabled, hasFocus, env)
                    DrawItemText(canvas, ctx, lay, itemR, it.Text, st, it.Enabled, env)
                Next
            Finally
                canvas.RestoreToCount(clipState)
            End Try

            ' The fades are painted after the clip is restored and over the items, so labels near
            ' an edge blend into the strip on any side that still has hidden content.
            If lay.HasOverflow Then
                DrawViewportEdgeFade(canvas, lay, env)
            End If
        End Sub

        ''' <summary>
        ''' Returns the index of the tab under ptPx, or -1 when disposed, when the owner or context
        ''' is missing, or when there are no items. It builds the layout from the same DPI choice,
        ''' measuring callback and scroll offset as Render, so the hit areas line up with the drawn
        ''' tabs. Unlike Render, it does not check the theme.
        ''' </summary>
        Friend Function HitIndex(ctx As ZenleNor.Theming.JalriRexContext, pixelBounds As SKRect, ptPx As SKPoint, owner As ZenleNor.Controls.DRAVOLIOTabControl) As Integer
            If _disposed Then Return -1
            If ctx Is Nothing OrElse owner Is Nothing Then Return -1
            If owner.Items.Count <= 0 Then Return -1

            Dim dpi As Single = ZenleNor.General.PixelSnap.SafeDpi(ctx.Dpi)
            Dim metricDpi As Single = dpi
            Dim layoutPlan = ZenleNor.Controls.DRAVOLIOTabControlLayoutPlan.Create(ctx, pixelBounds, owner.SizeIntent)
            If layoutPlan IsNot Nothing Then
                metricDpi = layoutPlan.MetricDpi
            End If
            Dim lay = DRAVOLIOTabLayout.Compute(pixelBounds, metricDpi, owner.Items, Function(text As String) MeasureTabTextWidth(text, metricDpi), owner.ScrollOffsetPx)
            Return DRAVOLIOTabLayout.HitIndex(lay, ptPx)
        End Function

        ''' <summary>
        ''' Reports which chevron button, if any, lies under ptPx. It rebuilds the layout the same
        ''' way HitIndex does, and returns None when disposed, when inputs are missing, or when
        ''' there are no items.
        ''' </summary>
        Friend Function HitNavButton(ctx As ZenleNor.Theming.JalriRexContext,
                             pixelBounds As SKRect,
                             ptPx As SKPoint,
                             owner As ZenleNor.Controls.DRAVOLIOTabControl) As DRAVOLIOTabNavButtonKind

            If _disposed Then Return DRAVOLIOTabNavButtonKind.None
            If ctx Is Nothing OrElse owner Is Nothing Then Return DRAVOLIOTabNavButtonKind.None
            If owner.Items.Count <= 0 Then Return DRAVOLIOTabNavButtonKind.None

            Dim dpi As Single = ZenleNor.General.PixelSnap.SafeDpi(ctx.Dpi)
            Dim metricDpi As Single = dpi
            Dim layoutPlan = ZenleNor.Controls.DRAVOLIOTabControlLayoutPlan.Create(ctx, pixelBounds, owner.SizeIntent)
            If layoutPlan IsNot Nothing Then
                metricDpi = layoutPlan.MetricDpi
            End If
            Dim lay = DRAVOLIOTabLayout.Compute(pixelBounds, metricDpi, owner.Items, Function(text As String) MeasureTabTextWidth(text, metricDpi), owner.ScrollOffsetPx)
            Return DRAVOLIOTabLayout.HitNavButton(lay, ptPx)
        End Function

        ''' <summary>
        ''' Fills env with everything the draw steps read: the context, the theme DPI, the ring
        ''' metrics, the app theme, the foundation, the surface and the tab theme. Any missing piece
        ''' returns False, and Render then skips the frame.
        ''' </summary>
        Private Function TryBuildEnv(ctx As ZenleNor.Theming.JalriRexContext, ByRef env As DRAVOLIOTabRenderEnv) As Boolean
            If ctx Is Nothing OrElse ctx.Theme Is Nothing Then
                Return False
            End If

            If ZenleNor.Theming.DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Surface Is Nothing Then
                Return False
            End If

            Dim tabTheme As ZenleNor.Theming.IMASTabTheme = ResolveTabTheme(ctx)
            If Not IsCompleteTabTheme(tabTheme) Then
                Return False
            End If

            env.ThemeContext = ctx
            env.Dpi = ZenleNor.General.PixelSnap.SafeDpi(ctx.Dpi)
            env.RingMetrics = ZenleNor.General.DRAVOLIOSurfaceInteractionRing.GetMetrics(env.Dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            env.AppTheme = ctx.Theme
            env.Foundation = ZenleNor.Theming.DRAVOLIOAppThemeContracts.Foundation(ctx.Theme)
            env.Surface = ZenleNor.Theming.DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Surface
            env.Tabs = tabTheme
            Return True
        End Function

        ''' <summary>
        ''' Tries three sources in order. First the context's own tab theme, used if it has all four
        ''' parts. Next the cached fallback, if it was built for the same app theme Id. Last a
        ''' freshly built fallback from the foundation. An exception while reading the context theme
        ''' is swallowed, so construction of the fallback is still attempted.
        ''' </summary>
        Private Function ResolveTabTheme(ctx As ZenleNor.Theming.JalriRexContext) As ZenleNor.Theming.IMASTabTheme
            If ctx Is Nothing OrElse ctx.Theme Is Nothing Then
                Return Nothing
            End If

            Dim currentTheme As ZenleNor.Theming.IMASTabTheme = Nothing
            Try
                currentTheme = ctx.TabTheme
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, "DRAVOLIOTabRenderer.ResolveTabTheme.Current", "ResolveTabTheme")
            End Try

            If IsCompleteTabTheme(currentTheme) Then
                Return currentTheme
            End If

            ' A null Id is treated as an empty string, so themes without an Id share one cache
            ' slot.
            Dim currentThemeId As String = If(ctx.Theme.Id, String.Empty)
            If _fallbackTheme IsNot Nothing AndAlso String.Equals(_fallbackThemeId, currentThemeId, StringComparison.OrdinalIgnoreCase) Then
                Return _fallbackTheme
            End If

            Try
                _fallbackTheme = New ZenleNor.Theming.TabTheme(
                    ZenleNor.Theming.RenleVelTabThemeRecipeFactory.Create(
                        ZenleNor.Theming.DRAVOLIOAppThemeContracts.Foundation(ctx.Theme)))
                _fallbackThemeId = currentThemeId
                Return _fallbackTheme
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, "DRAVOLIOTabRenderer.ResolveTabThemeFallback", "ResolveTabTheme")
                _fallbackTheme = Nothing
                _fallbackThemeId = String.Empty
                Return currentTheme
            End Try
        End Function

        ''' <summary>
        ''' Complete means the strip, item, nav and text sections are all present, since the draw
        ''' steps read from each of them without null checks.
        ''' </summary>
        Private Shared Function IsCompleteTabTheme(tabTheme As ZenleNor.Theming.IMASTabTheme) As Boolean
            If tabTheme Is Nothing Then Return False
            If tabTheme.Strip Is Nothing Then Return False
            If tabTheme.Item Is Nothing Then Return False
            If tabTheme.Nav Is Nothing Then Return False
            If tabTheme.Text Is Nothing Then Return False
            Return True
        End Function

        ''' <summary>
        ''' The order gives priority when states overlap: disabled, then pressed, then selected,
        ''' then hover. For example, a pressed tab that is also selected and hovered draws as
        ''' Pressed, while a disabled tab draws as Disabled even if it is selected.
        ''' </summary>
        Private Shared Function ResolveItemState(owner As ZenleNor.Controls.DRAVOLIOTabControl,
                                                 index As Integer,
                                                 isEnabled As Boolean) As ZenleNor.General.DRAVOLIOVisualInteractionState

            If Not isEnabled Then Return ZenleNor.General.DRAVOLIOVisualInteractionState.Disabled
            If index = owner.PressedIndex Then Return ZenleNor.General.DRAVOLIOVisualInteractionState.Pressed
            If index = owner.SelectedIndex Then Return ZenleNor.General.DRAVOLIOVisualInteractionState.Selected
            If index = owner.HoverIndex Then Return ZenleNor.General.DRAVOLIOVisualInteractionState.Hover
            Return ZenleNor.General.DRAVOLIOVisualInteractionState.Normal
        End Function

        ''' <summary>
        ''' Draws one centred label inside the item, after horizontal padding, truncated with an
        ''' ellipsis to fit. Labels that are null or only whitespace are skipped entirely.
        ''' </summary>
        Private Sub DrawItemText(canvas As SKCanvas,
                                 ctx As ZenleNor.Theming.JalriRexContext,
                                 lay As DRAVOLIOTabLayout.Metrics,
                                 itemR As SKRect,
                                 text As String,
                                 st As ZenleNor.General.DRAVOLIOVisualInteractionState,
                                 isEnabled As Boolean,
                                 env As DRAVOLIOTabRenderEnv)

            If String.IsNullOrWhiteSpace(text) Then Return

            Dim textR = itemR
            ' Only the horizontal edges are padded, by TextPadX on each side. The result is
            ' snapped to half pixels, and a box of 2 px or less in either direction is too small
            ' for text.
            textR.Inflate(-lay.TextPadX, 0)
            textR = ZenleNor.General.PixelSnap.SnapRectHalf(textR)
            If textR.Width <= 2.0F OrElse textR.Height <= 2.0F Then Return

            Dim col As SKColor = _state.ResolveTextColor(st, isEnabled, env)
            ' The label is fitted at the theme DPI. Tab widths were measured at the metric DPI, so
            ' the two scales can differ when a layout plan is present.
            Dim fit As String = FitTextToWidth(text, textR.Width, env.Dpi)
            If String.IsNullOrEmpty(fit) Then Return

            ' A second clip to the text box keeps glyph overhang from spilling into the item's
            ' padding or into neighbouring tabs.
            Dim clipState As Integer = canvas.Save()
            Try
                canvas.ClipRect(textR, SKClipOperation.Intersect, False)
                ZenleNor.Values.TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    fit,
                    textR,
                    env.Dpi,
                    ZenleNor.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                    col,
                    ZenleNor.Values.TypographyTextPrimitives.TextAlign.Center,
                    False,
                    Nothing,
                    0.6F,
                    CByte(18),
                    CByte(0),
                    0.75F,
                    Nothing,
                    Nothing)
            Finally
                canvas.RestoreToCount(clipState)
            End Try
        End Sub

        ''' <summary>
        ''' Gives the layout the width a label needs. The font size is 13 times the DPI scale with a
        ''' floor of 11 px, so a scale of 1.5 gives 19.5 px and a scale of 0.5 gives 11 px. The
        ''' result is rounded up to a whole pixel, so a measured 47.2 becomes 48. Null or empty text
        ''' has width 0.
        ''' </summary>
        Private Function MeasureTabTextWidth(text As String, dpi As Single) As Single
            Dim safeText As String = If(text, String.Empty)
            If safeText.Length = 0 Then Return 0.0F

            Dim fontPx As Single = Math.Max(11.0F, 13.0F * ZenleNor.General.PixelSnap.SafeDpi(dpi))
            Return CSng(Math.Ceiling(ZenleNor.TextRendering.DRAVOLIOTextMetrics.MeasureSimpleTextWidth(safeText, SKTypeface.Default, fontPx)))
        End Function

        ''' <summary>
        ''' Returns the whole text when it fits. Otherwise it returns the longest prefix that fits
        ''' once an ellipsis is added, falling back to the ellipsis alone. It returns an empty
        ''' string when the box is 4 px wide or less, or when even the ellipsis does not fit. The
        ''' font size follows the same formula as MeasureTabTextWidth.
        ''' </summary>
        Private Function FitTextToWidth(text As String,
                                        maxWidth As Single,
                                        dpi As Single) As String

            Dim safeText As String = If(text, String.Empty)
            If safeText.Length = 0 Then Return String.Empty
            If maxWidth <= 4.0F Then Return String.Empty

            Dim fontPx As Single = Math.Max(11.0F, 13.0F * ZenleNor.General.PixelSnap.SafeDpi(dpi))

            If ZenleNor.TextRendering.DRAVOLIOTextMetrics.MeasureSimpleTextWidth(safeText, SKTypeface.Default, fontPx) <= maxWidth Then
                Return safeText
            End If

            ' The ellipsis is measured first, because if it alone is too wide then no candidate
            ' can fit and the loop would be wasted.
            Dim ellipsis As String = "…"
            If ZenleNor.TextRendering.DRAVOLIOTextMetrics.MeasureSimpleTextWidth(ellipsis, SKTypeface.Default, fontPx) > maxWidth Then
                Return String.Empty
            End If

            ' Candidates are tried from the longest prefix down. For "Settings" they run
            ' "Setting…", then "Settin…", and so on down to "S…". TrimEnd stops a space from
            ' sitting before the ellipsis, so the 3-character prefix of "My Tab" becomes "My…". If
            ' no candidate fits, the loop ends and the bare ellipsis, already known to fit, is
            ' returned.
            For length As Integer = safeText.Length - 1 To 1 Step -1
                Dim candidate As String = safeText.Substring(0, length).TrimEnd() & ellipsis
                If ZenleNor.TextRendering.DRAVOLIOTextMetrics.MeasureSimpleTextWidth(candidate, SKTypeface.Default, fontPx) <= maxWidth Then
                    Return candidate
                End If
            Next

            Return ellipsis
        End Function

        ''' <summary>
        ''' A button counts as enabled only when the layout says there is more content in its
        ''' direction. Among enabled buttons, pressed wins over hover. The pocket rectangle comes
        ''' from the visual policy rather than the raw button rectangle, and a degenerate pocket
        ''' draws nothing.
        ''' </summary>
        Private Sub DrawNavButton(canvas As SKCanvas,
                                  ctx As ZenleNor.Theming.JalriRexContext,
                                  lay As DRAVOLIOTabLayout.Metrics,
                                  buttonR As SKRect,
                                  kind As DRAVOLIOTabNavButtonKind,
                                  owner As ZenleNor.Controls.DRAVOLIOTabControl,
                                  env As DRAVOLIOTabRenderEnv)

            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If buttonR.Width <= 1.0F OrElse buttonR.Height <= 1.0F Then Return

            ' These comparisons only match when the owner's hover or pressed button is this kind,
            ' so at most one of the two buttons shows each effect.
            Dim hover = owner.HoverNavButton = kind
            Dim pressed = owner.PressedNavButton = kind

            Dim enabled As Boolean =
            (kind = DRAVOLIOTabNavButtonKind.LeftButton AndAlso lay.ShowLeftNav) OrElse
            (kind = DRAVOLIOTabNavButtonKind.RightButton AndAlso lay.ShowRightNav)

            Dim st As ZenleNor.General.DRAVOLIOVisualInteractionState =
                ZenleNor.General.DRAVOLIOVisualInteractionState.Normal

            If Not enabled Then
                st = ZenleNor.General.DRAVOLIOVisualInteractionState.Disabled
            ElseIf pressed Then
                st = ZenleNor.General.DRAVOLIOVisualInteractionState.Pressed
            ElseIf hover Then
                st = ZenleNor.General.DRAVOLIOVisualInteractionState.Hover
            End If

            Dim pocketR = DRAVOLIOTabPremiumVisualPolicy.ResolveNavPocketRect(buttonR, kind, env.Dpi)
            If pocketR.Width <= 1.0F OrElse pocketR.Height <= 1.0F Then Return

            DrawNavPocketSurface(canvas, lay, pocketR, kind, st, env)
            DrawNavPocketGlyph(canvas, pocketR, kind, st, enabled, env)
        End Sub

        ''' <summary>
        ''' Builds the pocket from up to five passes over one rounded path: a flat fill, a vertical
        ''' gradient body, a top gloss, a hairline rim and, when pressed, an inner rim. Each state
        ''' picks colours and alphas, and a pass whose alpha is zero is skipped. The disabled state
        ''' keeps only the flat fill and the rim.
        ''' </summary>
        Private Sub DrawNavPocketSurface(canvas As SKCanvas,
                                         lay As DRAVOLIOTabLayout.Metrics,
                                         pocketR As SKRect,
                                         kind As DRAVOLIOTabNavButtonKind,
                                         st As ZenleNor.General.DRAVOLIOVisualInteractionState,
                                         env As DRAVOLIOTabRenderEnv)

            If pocketR.Width <= 1.0F OrElse pocketR.Height <= 1.0F Then Return

            Dim snapR = ZenleNor.General.PixelSnap.SnapRectHalf(pocketR)
            Dim radius As Single = DRAVOLIOTabPremiumVisualPolicy.ResolveNavPocketRadiusPx(snapR, env.Dpi)

            Dim fillTopColor As SKColor = SKColors.Transparent
            Dim fillBottomColor As SKColor = SKColors.Transparent
            Dim glossColor As SKColor = SKColors.Transparent
            Dim rimColor As SKColor = SKColors.Transparent
            Dim fillTopAlpha As Byte = 0
            Dim fillBottomAlpha As Byte = 0
            Dim glossAlpha As Byte = 0
            Dim rimAlpha As Byte = 0

            ' The alphas rise from Normal to Hover to Pressed, so the pocket reads stronger with
            ' interaction. The gloss is brightest on hover and dimmer when pressed, so a pressed
            ' pocket looks pushed in rather than lit.
            Select Case st
                Case ZenleNor.General.DRAVOLIOVisualInteractionState.Normal
                    fillTopColor = ZenleNor.Values.ColorMath.Mix(env.Tabs.Strip.FillTop, env.Surface.SurfaceTop, 0.16F)
                    fillBottomColor = ZenleNor.Values.ColorMath.Mix(env.Foundation.Brand.BrandSilverSoft, env.Tabs.Strip.WashColor, 0.18F)
                    glossColor = SKColors.White
                    rimColor = ZenleNor.Values.ColorMath.Mix(env.Tabs.Strip.RimColor, env.Tabs.Item.BaseRim, 0.18F)
                    fillTopAlpha = 16
                    fillBottomAlpha = 8
                    glossAlpha = 8
                    rimAlpha = 12

                Case ZenleNor.General.DRAVOLIOVisualInteractionState.Hover
                    fillTopColor = ZenleNor.Values.ColorMath.Mix(env.Foundation.Brand.BrandHighlight, env.Tabs.Strip.WashColor, 0.34F)
                    fillBottomColor = ZenleNor.Values.ColorMath.Mix(env.Foundation.Brand.BrandSilverSoft, env.Foundation.Brand.BrandHighlight, 0.28F)
                    glossColor = SKColors.White
                    rimColor = ZenleNor.Values.ColorMath.Mix(env.Tabs.Strip.RimColor, env.Foundation.Brand.BrandHighlight, 0.18F)
                    fillTopAlpha = 34
                    fillBottomAlpha = 26
                    glossAlpha = 18
                    rimAlpha = 24

                Case ZenleNor.General.DRAVOLIOVisualInteractionState.Pressed
                    fillTopColor = ZenleNor.Values.ColorMath.Mix(env.Foundation.Brand.BrandPrimaryStrong, env.Surface.SurfaceBot, 0.24F)
                    fillBottomColor = ZenleNor.Values.ColorMath.Mix(env.Foundation.Brand.BrandHighlight, env.Foundation.Brand.BrandPrimaryStrong, 0.36F)
                    glossColor = SKColors.White
                    rimColor = ZenleNor.Values.ColorMath.Mix(env.Tabs.Strip.RimColor, env.Foundation.Brand.BrandPrimaryStrong, 0.24F)
                    fillTopAlpha = 48
                    fillBottomAlpha = 34
                    glossAlpha = 12
                    rimAlpha = 30

                Case ZenleNor.General.DRAVOLIOVisualInteractionState.Disabled
                    fillTopColor = env.Foundation.Semantics.Disabled
                    rimColor = env.Foundation.Semantics.Disabled
                    fillTopAlpha = 12
                    fillBottomAlpha = 0
                    glossAlpha = 0
                    rimAlpha = 12

            End Select

            ' The shared path is rebuilt once here and reused by the fill, the body gradient and
            ' the rim below.
            FillNavPocketPath(_navPocketPath, snapR, radius, kind)

            If fillTopAlpha > 0 Then
                ResetNavFillPaint()
                _navFillPaint.Color = New SKColor(fillTopColor.Red, fillTopColor.Green, fillTopColor.Blue, fillTopAlpha)
                canvas.DrawPath(_navPocketPath, _navFillPaint)
            End If

            ' The body gradient runs from slightly stronger at the top to weaker at the bottom.
            ' The byte alpha is widened to Integer for the sums, so there is no overflow. For
            ' Hover, 26 gives stops of 34, 26 and 12. For Normal, 8 gives 16, 8 and 0, because Max
            ' clamps the negative 8 minus 14 to zero.
            If fillBottomAlpha > 0 Then
                Using fillShader = SKShader.CreateLinearGradient(
                    New SKPoint(snapR.Left, snapR.Top),
                    New SKPoint(snapR.Left, snapR.Bottom),
                    New SKColor() {
                        New SKColor(fillBottomColor.Red, fillBottomColor.Green, fillBottomColor.Blue, CByte(Math.Min(255, fillBottomAlpha + 8))),
                        New SKColor(fillBottomColor.Red, fillBottomColor.Green, fillBottomColor.Blue, fillBottomAlpha),
                        New SKColor(fillBottomColor.Red, fillBottomColor.Green, fillBottomColor.Blue, CByte(Math.Max(0, fillBottomAlpha - 14)))
                    },
                    New Single() {0.0F, 0.5F, 1.0F},
                    SKShaderTileMode.Clamp)

                    ResetNavFxPaint()
                    _navFxPaint.Shader = fillShader
                    canvas.DrawPath(_navPocketPath, _navFxPaint)
                    _navFxPaint.Shader = Nothing
                End Using
            End If

            ' The gloss covers the top 58 percent of the pocket, with a slightly smaller corner
            ' radius of at least 1 px. For a pocket 24 px tall, the gloss ends about 13.9 px below
            ' the top and fades to transparent white there.
            If glossAlpha > 0 Then
                Dim glossR = snapR
                glossR.Bottom = snapR.Top + (snapR.Height * 0.58F)
                FillNavPocketPath(_navPocketGlossPath, glossR, Math.Max(1.0F, radius * 0.9F), kind)

                Using glossShader = SKShader.CreateLinearGradient(
                    New SKPoint(glossR.Left, glossR.Top),
                    New SKPoint(glossR.Left, glossR.Bottom),
                    New SKColor() {
                        New SKColor(glossColor.Red, glossColor.Green, glossColor.Blue, glossAlpha),
                        New SKColor(glossColor.Red, glossColor.Green, glossColor.Blue, CByte(0))
                    },
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)

                    ResetNavFxPaint()
                    _navFxPaint.Shader = glossShader
                    canvas.DrawPath(_navPocketGlossPath, _navFxPaint)
                    _navFxPaint.Shader = Nothing
                End Using
            End If

            ' The rim is at least 1 px wide even when the layout's hairline width is thinner.
            If rimAlpha > 0 Then
                ResetNavStrokePaint()
                _navStrokePaint.StrokeWidth = Math.Max(1.0F, lay.HairW)
                _navStrokePaint.Color = New SKColor(rimColor.Red, rimColor.Green, rimColor.Blue, rimAlpha)
                canvas.DrawPath(_navPocketPath, _navStrokePaint)
            End If

            ' A pressed pocket gets a faint white inner outline. It is inset by at least 1 px, 2.1
            ' px at a scale of 2, and its radius shrinks by the same amount. InsetRect returns the
            ' unchanged rectangle when the inset would collapse it.
            If st = ZenleNor.General.DRAVOLIOVisualInteractionState.Pressed Then
                Dim pressedInset As Single = Math.Max(1.0F, 1.05F * env.Dpi)
                FillNavPocketPath(_navPocketInnerPath,
                                  InsetRect(snapR, pressedInset),
                                  Math.Max(1.0F, radius - pressedInset),
                                  kind)

                ResetNavStrokePaint()
                _navStrokePaint.StrokeWidth = Math.Max(1.0F, lay.HairW * 0.9F)
                _navStrokePaint.Color = New SKColor(255, 255, 255, 12)
                canvas.DrawPath(_navPocketInnerPath, _navStrokePaint)
            End If
        End Sub

        ''' <summary>
        ''' Replaces the path's contents with one clockwise rounded rectangle. The radius is capped
        ''' at half the shorter side, so a 30 by 20 rectangle asked for radius 14 gets radius 10, a
        ''' full capsule end.
        ''' </summary>
        Private Shared Sub FillNavPocketPath(path As SKPath,
                                             r As SKRect,
                                             radiusPx As Single,
                                             kind As DRAVOLIOTabNavButtonKind)

            If path Is Nothing Then Return

            Dim rr As Single = Math.Min(radiusPx, Math.Min(r.Width, r.Height) * 0.5F)

            path.Reset()
            path.AddRoundRect(r, rr, rr, SKPathDirection.Clockwise)
        End Sub

        ''' <summary>
        ''' The icon colour starts from the nav theme and is blended toward the disabled, highlight
        ''' or primary colour depending on state. A disabled button also gets a fainter glow, 8
        ''' instead of the default 18. The chevron is drawn inside the pocket after an inset chosen
        ''' by the visual policy.
        ''' </summary>
        Private Sub DrawNavPocketGlyph(canvas As SKCanvas,
                                       pocketR As SKRect,
                                       kind As DRAVOLIOTabNavButtonKind,
                                       st As ZenleNor.General.DRAVOLIOVisualInteractionState,
                                       isEnabled As Boolean,
                                       env As DRAVOLIOTabRenderEnv)

            Dim iconCol As SKColor = env.Tabs.Nav.IconColor
            Dim glowAlpha As Byte = 18

            If Not isEnabled Then
                iconCol = ZenleNor.Values.ColorMath.Mix(iconCol, env.Foundation.Semantics.Disabled, 0.46F)
                glowAlpha = 8
            Else
                Select Case st
                    Case ZenleNor.General.DRAVOLIOVisualInteractionState.Hover
                        iconCol = ZenleNor.Values.ColorMath.Mix(iconCol, env.Foundation.Brand.BrandHighlight, 0.14F)
                        glowAlpha = 24

                    Case ZenleNor.General.DRAVOLIOVisualInteractionState.Pressed
                        iconCol = ZenleNor.Values.ColorMath.Mix(iconCol, env.Foundation.Brand.BrandPrimaryStrong, 0.2F)
                        glowAlpha = 30
                End Select
            End If

            Dim glyphR = pocketR
            glyphR.Inflate(-DRAVOLIOTabPremiumVisualPolicy.ResolveNavGlyphInsetX(env.Dpi), -DRAVOLIOTabPremiumVisualPolicy.ResolveNavGlyphInsetY(env.Dpi))
            glyphR = ZenleNor.General.PixelSnap.SnapRectHalf(glyphR)

            DrawChevronGlyph(canvas, glyphR, kind, iconCol, st, isEnabled, glowAlpha, env)
        End Sub

        ''' <summary>
        ''' Draws a soft chevron as two cubic curves meeting at the tip, stroked twice: first a
        ''' wider translucent white glow, then the icon colour on top. Its size scales with the
        ''' shorter side of r, and nothing is drawn when r is 1 px or less in either direction.
        ''' </summary>
        Private Sub DrawChevronGlyph(canvas As SKCanvas,
                             r As SKRect,
                             kind As DRAVOLIOTabNavButtonKind,
                             iconCol As SKColor,
                             st As ZenleNor.General.DRAVOLIOVisualInteractionState,
                             isEnabled As Boolean,
                             glowAlpha As Byte,
                             env As DRAVOLIOTabRenderEnv)

            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

            Dim strokeW As Single = ZenleNor.General.PixelSnap.SnapHalf(Math.Max(1.55F, 1.75F * env.Dpi))

            Dim cx As Single = (r.Left + r.Right) * 0.5F
            Dim cy As Single = (r.Top + r.Bottom) * 0.5F

            Dim [short] As Single = Math.Min(r.Width, r.Height)

            ' Proportions follow the shorter side. At 20 px, dx is 3, dy is 4 and tail is 3.6, so
            ' the arms reach 3 px on either side of the centre and 4 px above and below it.
            Dim dx As Single = [short] * 0.15F
            Dim dy As Single = [short] * 0.2F
            Dim tail As Single = [short] * 0.18F

            ' When pressed, the chevron moves toward the direction it points by at least 0.35 px,
            ' or 0.5 px times the DPI scale, which gives a small nudge in feedback.
            If st = ZenleNor.General.DRAVOLIOVisualInteractionState.Pressed Then
                Dim pressDx As Single = Math.Max(0.35F, 0.5F * env.Dpi)
                If kind = DRAVOLIOTabNavButtonKind.LeftButton Then
                    cx -= pressDx
                ElseIf kind = DRAVOLIOTabNavButtonKind.RightButton Then
                    cx += pressDx
                End If
            End If

            Dim p1 As SKPoint
            Dim pm As SKPoint
            Dim p2 As SKPoint
            Dim c1 As SKPoint
            Dim broken1 As SKPoint
            Dim broken2 As SKPoint
            Dim c2 As SKPoint

            ' For the left button the tip pm sits at cx minus dx, with the arm ends to its right.
            ' The right button mirrors this. The c1 and c2 controls stay near the arm ends, while
            ' the broken1 and broken2 controls pull in toward the tip by tail, so the arms bend
            ' slightly instead of meeting in a sharp V.
            If kind = DRAVOLIOTabNavButtonKind.LeftButton Then
                p1 = New SKPoint(cx + dx, cy - dy)
                pm = New SKPoint(cx - dx, cy)
                p2 = New SKPoint(cx + dx, cy + dy)

                c1 = New SKPoint(cx + (dx * 0.35F), cy - (dy * 0.72F))

                broken1 = New SKPoint(cx - dx + tail, cy - tail)
                broken2 = New SKPoint(cx - dx + tail, cy + tail)

                c2 = New SKPoint(cx + (dx * 0.35F), cy + (dy * 0.72F))
            Else
                p1 = New SKPoint(cx - dx, cy - dy)
                pm = New SKPoint(cx + dx, cy)
                p2 = New SKPoint(cx - dx, cy + dy)

                c1 = New SKPoint(cx - (dx * 0.35F), cy - (dy * 0.72F))

                broken1 = New SKPoint(cx + dx - tail, cy - tail)
                broken2 = New SKPoint(cx + dx - tail, cy + tail)

                c2 = New SKPoint(cx - (dx * 0.35F), cy + (dy * 0.72F))
            End If

            _navGlyphPath.Reset()
            _navGlyphPath.MoveTo(p1)
            _navGlyphPath.CubicTo(c1, broken1, pm)
            _navGlyphPath.CubicTo(broken2, c2, p2)

            ResetNavStrokePaint()
            _navStrokePaint.StrokeCap = SKStrokeCap.Round
            _navStrokePaint.StrokeJoin = SKStrokeJoin.Round
            ' The glow stroke is wider than the icon by at least 0.55 px. Drawn first, it shows
            ' only as a thin halo around the icon stroke that covers it.
            _navStrokePaint.StrokeWidth = strokeW + Math.Max(0.55F, 0.7F * env.Dpi)
            _navStrokePaint.Color = New SKColor(255, 255, 255, glowAlpha)
            canvas.DrawPath(_navGlyphPath, _navStrokePaint)

            ResetNavStrokePaint()
            _navStrokePaint.StrokeCap = SKStrokeCap.Round
            _navStrokePaint.StrokeJoin = SKStrokeJoin.Round
            _navStrokePaint.StrokeWidth = strokeW
            _navStrokePaint.Color = iconCol
            canvas.DrawPath(_navGlyphPath, _navStrokePaint)
        End Sub

        ''' <summary>
        ''' Fades the tab items into the strip colour at each viewport edge that still hides
        ''' content, going from alpha 90 at the edge to clear over a width chosen by the policy. A
        ''' fade width of 2 px or less is skipped. The rectangles stay 1 px inside the viewport's
        ''' top, bottom and outer edge, so they do not cover the plate rim.
        ''' </summary>
        Private Sub DrawViewportEdgeFade(canvas As SKCanvas,
                                         lay As DRAVOLIOTabLayout.Metrics,
                                         env As DRAVOLIOTabRenderEnv)

            If lay.ViewportR.Width <= 1.0F OrElse lay.ViewportR.Height <= 1.0F Then Return

            Dim fadeW As Single = DRAVOLIOTabPremiumVisualPolicy.ResolveViewportFadeWidth(lay.ViewportR.Width, env.Dpi)
            If fadeW <= 2.0F Then Return

            ' Uses the same strip and surface mix as the Normal pocket fill, so the fade blends
            ' into the colour behind the nav buttons.
            Dim fadeSource As SKColor = ZenleNor.Values.ColorMath.Mix(env.Tabs.Strip.FillTop, env.Surface.SurfaceTop, 0.16F)
            Dim fadeStrong As SKColor = WithAlpha(fadeSource, 90)
            Dim fadeClear As SKColor = WithAlpha(fadeSource, 0)

            If lay.ShowLeftNav Then
                Dim leftFadeR As New SKRect(
                lay.ViewportR.Left + 1.0F,
                lay.ViewportR.Top + 1.0F,
                lay.ViewportR.Left + fadeW,
                lay.ViewportR.Bottom - 1.0F)

                Using sh = SKShader.CreateLinearGradient(
                New SKPoint(leftFadeR.Left, leftFadeR.MidY),
                New SKPoint(leftFadeR.Right, leftFadeR.MidY),
                New SKColor() {fadeStrong, fadeClear},
                New Single() {0.0F, 1.0F},
                SKShaderTileMode.Clamp)

                    ResetEdgeFadePaint()
                    _edgeFadePaint.Shader = sh
                    canvas.DrawRect(leftFadeR, _edgeFadePaint)
                    _edgeFadePaint.Shader = Nothing
                End Using
            End If

            If lay.ShowRightNav Then
                Dim rightFadeR As New SKRect(
                lay.ViewportR.Right - fadeW,
                lay.ViewportR.Top + 1.0F,
                lay.ViewportR.Right - 1.0F,
                lay.ViewportR.Bottom - 1.0F)

                Using sh = SKShader.CreateLinearGradient(
                New SKPoint(rightFadeR.Left, rightFadeR.MidY),
                New SKPoint(rightFadeR.Right, rightFadeR.MidY),
                New SKColor() {fadeClear, fadeStrong},
                New Single() {0.0F, 1.0F},
                SKShaderTileMode.Clamp)

                    ResetEdgeFadePaint()
                    _edgeFadePaint.Shader = sh
                    canvas.DrawRect(rightFadeR, _edgeFadePaint)
                    _edgeFadePaint.Shader = Nothing
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Draws the recessed plate behind the scrolling items. It is the viewport inset by the
        ''' policy amount and snapped to half pixels, with a radius from the component contract
        ''' scaled by the policy multiplier. It is painted in three layers: a full-opacity vertical
        ''' gradient base, a wash and inner gloss, and an idle rim.
        ''' </summary>
        Private Sub DrawViewportPlate(canvas As SKCanvas,
                                      lay As DRAVOLIOTabLayout.Metrics,
                                      contract As ZenleNor.Architecture.DRAVOLIOResolvedComponentContract,
                                      env As DRAVOLIOTabRenderEnv)

            If lay.ViewportR.Width <= 1.0F OrElse lay.ViewportR.Height <= 1.0F Then Return

            Dim plateR = lay.ViewportR
            Dim plateInset As Single = DRAVOLIOTabPremiumVisualPolicy.ResolveViewportPlateInset(env.Dpi)
            plateR.Inflate(-plateInset, -plateInset)
            plateR = ZenleNor.General.PixelSnap.SnapRectHalf(plateR)

            Dim plateRad As Single =
                ZenleNor.General.PixelSnap.SafeRadius(
                    ZenleNor.Architecture.DRAVOLIORadiusResolver.ResolveSurfacePx(
                    contract,
                    plateR,
                    env.Dpi) * DRAVOLIOTabPremiumVisualPolicy.ResolveViewportRadiusMultiplier())

            Dim plateTop As SKColor = ZenleNor.Values.ColorMath.Mix(env.Tabs.Strip.FillTop, env.Surface.SurfaceTop, 0.12F)
            Dim plateBot As SKColor = ZenleNor.Values.ColorMath.Mix(env.Tabs.Strip.FillBottom, env.Surface.SurfaceMid, 0.1F)

            ' All three base alphas are 255, so the plate is opaque and hides the strip behind the
            ' viewport. MidT places the middle stop a little below the centre.
            Dim baseSpec As New ZenleNor.Rendering.DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec() With {
            .Top = plateTop,
            .Bot = plateBot,
            .MidT = 0.555F,
            .TopAlpha = 255,
            .MidAlpha = 255,
            .BotAlpha = 255
        }
            Dim fxSpec As New ZenleNor.Rendering.DRAVOLIOVisualPrimitivesPainter.ChipFxSpec() With {
            .WashColor = ZenleNor.Values.ColorMath.Mix(env.Tabs.Strip.WashColor, env.Foundation.Brand.BrandHighlight, 0.04F),
            .WashAlpha = 20,
            .InnerGlossColor = SKColors.White,
            .InnerGlossAlpha = 16,
            .InnerGlossFadeT = 0.26F,
            .InnerInsetMul = 0.03F,
            .InnerRadMul = 0.98F
        }

            _primitives.DrawChipBaseNoShadow(canvas, env.ThemeContext, plateR, plateRad, env.Dpi, baseSpec)
            _primitives.DrawChipFx(canvas, plateR, plateRad, env.Dpi, baseSpec, fxSpec)
            ZenleNor.General.DRAVOLIOSurfaceInteractionRing.DrawIdleRim(
                canvas,
                plateR,
                plateRad,
                ZenleNor.Values.ColorMath.Mix(env.Tabs.Strip.RimColor, env.Tabs.Item.BaseRim, 0.18F),
                CByte(34),
                Math.Max(1.0F, lay.HairW),
                env.Dpi,
                0.0F,
                ZenleNor.General.DRAVOLIOVisualInteractionOverlayShape.Closed)
        End Sub

        ''' <summary>
        ''' Draws a near-invisible vertical line, at alpha 6, just outside each side of the viewport
        ''' that has a nav button, separating the button bay from the tabs. The lines stop 7 px
        ''' short of the top and bottom, or 7 times the DPI scale when larger, so at a scale of 1.5
        ''' they are 10.5 px shorter at each end.
        ''' </summary>
        Private Sub DrawNavBaySeams(canvas As SKCanvas,
                                    lay As DRAVOLIOTabLayout.Metrics,
                                    env As DRAVOLIOTabRenderEnv)

            If Not lay.HasOverflow Then Return

            Dim seamAlpha As Byte = 6
            Dim seamColor As SKColor = ZenleNor.Values.ColorMath.Mix(env.Tabs.Strip.RimColor, env.Tabs.Item.BaseRim, 0.18F)

            ResetSeamPaint()
            _seamPaint.Color = New SKColor(seamColor.Red, seamColor.Green, seamColor.Blue, seamAlpha)
            _seamPaint.StrokeWidth = Math.Max(1.0F, lay.HairW)

            Dim topY As Single = lay.ViewportR.Top + Math.Max(7.0F, 7.0F * env.Dpi)
            Dim botY As Single = lay.ViewportR.Bottom - Math.Max(7.0F, 7.0F * env.Dpi)

            If Not lay.LeftNavR.IsEmpty Then
                ' The line sits at least 1 px left of the viewport edge, outside the area covered
                ' by the plate and the fades.
                Dim x As Single = lay.ViewportR.Left - Math.Max(1.0F, 0.5F * env.Dpi)
                canvas.DrawLine(x, topY, x, botY, _seamPaint)
            End If

            If Not lay.RightNavR.IsEmpty Then
                Dim x As Single = lay.ViewportR.Right + Math.Max(1.0F, 0.5F * env.Dpi)
                canvas.DrawLine(x, topY, x, botY, _seamPaint)
            End If
        End Sub

        ''' <summary>
        ''' Puts the shared fill paint back to a plain source-over fill with no shader, no image
        ''' filter and a transparent colour, so settings left by an earlier draw cannot leak into
        ''' the next one.
        ''' </summary>
        Private Sub ResetNavFillPaint()
            _navFillPaint.Shader = Nothing
            _navFillPaint.ImageFilter = Nothing
            _navFillPaint.BlendMode = SKBlendMode.SrcOver
            _navFillPaint.Style = SKPaintStyle.Fill
            _navFillPaint.StrokeWidth = 0.0F
            _navFillPaint.StrokeCap = SKStrokeCap.Butt
            _navFillPaint.StrokeJoin = SKStrokeJoin.Miter
            _navFillPaint.Color = SKColors.Transparent
        End Sub

        ''' <summary>
        ''' Like the fill reset, but the colour is opaque white. Only the attached shader decides
        ''' what is painted, and an opaque base colour keeps the shader's alpha unchanged.
        ''' </summary>
        Private Sub ResetNavFxPaint()
            _navFxPaint.Shader = Nothing
            _navFxPaint.ImageFilter = Nothing
            _navFxPaint.BlendMode = SKBlendMode.SrcOver
            _navFxPaint.Style = SKPaintStyle.Fill
            _navFxPaint.StrokeWidth = 0.0F
            _navFxPaint.StrokeCap = SKStrokeCap.Butt
            _navFxPaint.StrokeJoin = SKStrokeJoin.Miter
            _navFxPaint.Color = SKColors.White
        End Sub

        ''' <summary>
        ''' Restores a 1 px butt-capped stroke before each use, because the chevron sets round caps
        ''' and joins that would otherwise carry over to the pocket rim drawn on the next frame.
        ''' </summary>
        Private Sub ResetNavStrokePaint()
            _navStrokePaint.Shader = Nothing
            _navStrokePaint.ImageFilter = Nothing
            _navStrokePaint.BlendMode = SKBlendMode.SrcOver
            _navStrokePaint.Style = SKPaintStyle.Stroke
            _navStrokePaint.StrokeWidth = 1.0F
            _navStrokePaint.StrokeCap = SKStrokeCap.Butt
            _navStrokePaint.StrokeJoin = SKStrokeJoin.Miter
            _navStrokePaint.Color = SKColors.Transparent
        End Sub

        ''' <summary>
        ''' Resets the fill paint used for the edge fades. Its white base colour lets the attached
        ''' gradient supply the colour and alpha.
        ''' </summary>
        Private Sub ResetEdgeFadePaint()
            _edgeFadePaint.Shader = Nothing
            _edgeFadePaint.ImageFilter = Nothing
            _edgeFadePaint.BlendMode = SKBlendMode.SrcOver
            _edgeFadePaint.Style = SKPaintStyle.Fill
            _edgeFadePaint.StrokeWidth = 0.0F
            _edgeFadePaint.Color = SKColors.White
        End Sub

        ''' <summary>
        ''' Restores the seam paint's stroke style and caps. The stroke width is not reset, because
        ''' DrawNavBaySeams sets it right after calling this.
        ''' </summary>
        Private Sub ResetSeamPaint()
            _seamPaint.Shader = Nothing
            _seamPaint.ImageFilter = Nothing
            _seamPaint.BlendMode = SKBlendMode.SrcOver
            _seamPaint.Style = SKPaintStyle.Stroke
            _seamPaint.StrokeCap = SKStrokeCap.Butt
            _seamPaint.StrokeJoin = SKStrokeJoin.Miter
            _seamPaint.Color = SKColors.Transparent
        End Sub

        ''' <summary>
        ''' Returns SKRect.Empty when the rectangles do not overlap or only touch. For example, an
        ''' item spanning x from 180 to 260 against a viewport ending at 200 yields a visible width
        ''' of 20.
        ''' </summary>
        Private Shared Function IntersectRect(a As SKRect, b As SKRect) As SKRect
            Dim l As Single = Math.Max(a.Left, b.Left)
            Dim t As Single = Math.Max(a.Top, b.Top)
            Dim r As Single = Math.Min(a.Right, b.Right)
            Dim btm As Single = Math.Min(a.Bottom, b.Bottom)
            If r <= l OrElse btm <= t Then Return SKRect.Empty
            Return New SKRect(l, t, r, btm)
        End Function

        ''' <summary>
        ''' Keeps the RGB channels and replaces only the alpha.
        ''' </summary>
        Private Shared Function WithAlpha(c As SKColor, a As Byte) As SKColor
            Return New SKColor(c.Red, c.Green, c.Blue, a)
        End Function

        ''' <summary>
        ''' Shrinks r by inset on all four sides and snaps the result to half pixels. If the inset
        ''' would leave no width or height, it returns r unchanged, so the pressed inner rim falls
        ''' back to the outer outline instead of an inverted rectangle.
        ''' </summary>
        Private Shared Function InsetRect(r As SKRect, inset As Single) As SKRect
            Dim rr = r
            rr.Inflate(-inset, -inset)
            If rr.Width <= 0.0F OrElse rr.Height <= 0.0F Then Return r
            Return ZenleNor.General.PixelSnap.SnapRectHalf(rr)
        End Function
    End Class
End Namespace
