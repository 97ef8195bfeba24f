' Draws buttons onto a SkiaSharp canvas by checking inputs, snapping the target rectangle to half
' pixels and handing all painting to UnifiedButtonRenderer.Draw, together with this instance's
' cached resources, primitives painter and shadow painter. RenderMany checks that its lists line
' up by index and then calls RenderSingle once per entry, so every per-button check is applied to
' each item. The three cached objects live as long as the renderer, and Dispose releases each of
' them once. After disposal both render paths return without drawing. A missing contract throws in
' both paths, while other missing inputs return without drawing.
Imports ZenleNor
Imports ZenleNor.Architecture
Imports ZenleNor.Components
Imports ZenleNor.Components.UnifiedButtonRenderer
Imports ZenleNor.Controls
Imports ZenleNor.Theming
Imports ZenleNor.Rendering
Imports ZenleNor.General
Imports SkiaSharp

Namespace ZenleNor.Rendering
''' <summary>
''' Thin DRAVOLIOButton rendering adapter over UnifiedButtonRenderer.
''' It preserves DRAVOLIOButton's public repaint ownership model and keeps cached
''' primitives/shadow painters internal, while the main button-family policy
''' lives in UnifiedButtonRenderer.
''' </summary>
Friend NotInheritable Class DRAVOLIOButtonRenderer
    Implements IDisposable

    ''' <summary>
    ''' The same resources, primitives painter and shadow painter are handed to every Draw call from
    ''' this instance and are released only in Dispose.
    ''' </summary>
    Private ReadOnly _res As New RenderResources()
    Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
    Private ReadOnly _shadow As New DRAVOLIOShadowPainter()
    ''' <summary>
    ''' Set only by Dispose. Both render methods check it first.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' Renders a single DRAVOLIOButtonSpec into rect.
    ''' This path is suitable for leaf placement and direct tests.
    ''' </summary>
    Friend Sub RenderSingle(
    canvas As SKCanvas,
    ctx As JalriRexContext,
    rect As SKRect,
    dpi As Single,
    spec As DRAVOLIOButtonSpec,
    state As DRAVOLIOButtonState,
    contract As DRAVOLIOResolvedComponentContract,
    Optional drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing,
    Optional drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing,
    Optional iconPlacement As DRAVOLIOButtonIconPlacement = DRAVOLIOButtonIconPlacement.Left)

        If _disposed Then Return
        ' A null canvas, context or spec is skipped without drawing, but a null contract is
        ' treated as a caller error and throws.
        If canvas Is Nothing OrElse ctx Is Nothing OrElse spec Is Nothing Then Return
        If contract Is Nothing Then
            Throw New ArgumentNullException(NameOf(contract), "DRAVOLIOButtonRenderer requires a resolved architecture contract.")
        End If
        ' The render scope for DRAVOLIOButton is built and its layer requirement is applied before
        ' the empty-rect test, so this check runs even for calls that end up drawing nothing.
        DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOButton)(NameOf(DRAVOLIOButtonRenderer), contract,
            DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Text,
            DRAVOLIORenderLayer.Hover, DRAVOLIORenderLayer.Pressed, DRAVOLIORenderLayer.Focus).
            RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Hover, DRAVOLIORenderLayer.Pressed, DRAVOLIORenderLayer.Focus)

        If rect.IsEmpty Then Return

        ' IMPORTANT:
        ' Edge-case containers must not hard-drop a painted button based on an
        ' oversized minimum interaction target. Only reject truly unusable rects.
        Dim boundsPx = PixelSnap.SnapRectHalf(rect)
        ' Bounds are judged after snapping, and only nearly degenerate ones are dropped. For
        ' example, a snapped 80 by 1.0 rect is skipped, while an 80 by 1.5 rect is drawn.
        If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then
            Return
        End If

        ' Keep spec enabled state truthful.
        Dim localState = state
        ' The spec's IsEnabled takes precedence over whatever enabled flag the caller put in the
        ' state.
        localState.IsEnabled = spec.IsEnabled

        ' The snapped bounds are passed here, not the raw rect. Null text becomes an empty string,
        ' and when no emphasis icon is given the normal icon callback is used for both.
        UnifiedButtonRenderer.Draw(
        canvas,
        ctx,
        _primitives,
        _shadow,
        boundsPx,
        spec.Personality,
        If(spec.Text, String.Empty),
        localState,
        contract,
        spec.IsSelected,
        spec.IsDefault,
        spec.Intent,
        drawIcon,
        If(drawIconEmphasis, drawIcon),
        iconPlacement,
        dpi,
        _res)
    End Sub

    ''' <summary>
    ''' Renders a same-length batch of specs/rects/states.
    ''' Optional icon callbacks may also be aligned by index.
    ''' </summary>
    Friend Sub RenderMany(
    canvas As SKCanvas,
    ctx As JalriRexContext,
    rects As IReadOnlyList(Of SKRect),
    dpi As Single,
    specs As IReadOnlyList(Of DRAVOLIOButtonSpec),
    states As IReadOnlyList(Of DRAVOLIOButtonState),
    contract As DRAVOLIOResolvedComponentContract,
    Optional drawIcons As IReadOnlyList(Of Action(Of SKCanvas, SKRect, Single, SKColor)) = Nothing,
    Optional drawIconEmphases As IReadOnlyList(Of Action(Of SKCanvas, SKRect, Single, SKColor)) = Nothing)

        If _disposed Then Return
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        If rects Is Nothing OrElse specs Is Nothing OrElse states Is Nothing Then Return
        If contract Is Nothing Then
            Throw New ArgumentNullException(NameOf(contract), "DRAVOLIOButtonRenderer requires a resolved architecture contract.")
        End If

        ' Any empty list means there is nothing to draw.
        If rects.Count = 0 OrElse specs.Count = 0 OrElse states.Count = 0 Then Return
        ' If the counts differ, the whole batch is skipped rather than partly drawn.
        If rects.Count <> specs.Count OrElse rects.Count <> states.Count Then Return

        ' Optional alignment checks.
        If drawIcons IsNot Nothing AndAlso drawIcons.Count <> rects.Count Then Return
        ' Icon lists are optional, but when one is supplied it must have exactly one entry per
        ' rect, and null entries inside it are allowed.
        If drawIconEmphases IsNot Nothing AndAlso drawIconEmphases.Count <> rects.Count Then Return

        For i = 0 To specs.Count - 1
            Dim drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing
            Dim drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing

            If drawIcons IsNot Nothing Then
                drawIcon = drawIcons(i)
            End If

            If drawIconEmphases IsNot Nothing Then
                drawIconEmphasis = drawIconEmphases(i)
            End If

            ' Each item goes through RenderSingle, so null specs, tiny rects and disposal are
            ' handled per item. Icon placement is always Left in batch mode.
            RenderSingle(
            canvas,
            ctx,
            rects(i),
            dpi,
            specs(i),
            states(i),
            contract,
            drawIcon,
            drawIconEmphasis,
            DRAVOLIOButtonIconPlacement.Left)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Repeated calls do nothing. The flag is set before cleanup, so the instance counts as
        ' disposed even if a release fails.
        If _disposed Then Return
        _disposed = True

        ' Each resource is released in its own Try, so a failure in one still lets the others be
        ' disposed. Exceptions are passed to SwallowDisposeCleanup instead of escaping.
        Try
            _res.Dispose()
        Catch ex As Exception
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
        End Try

        Try
            _primitives.Dispose()
        Catch ex As Exception
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
        End Try

        Try
            _shadow.Dispose()
        Catch ex As Exception
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
        End Try
    End Sub
End Class
End Namespace
