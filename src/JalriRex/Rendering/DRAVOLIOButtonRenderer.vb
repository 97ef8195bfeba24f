' Paints buttons through UnifiedButtonRenderer.Draw, and owns a RenderResources, a
' SurfacePrimitivesPainter and a SurfaceShadowPainter that every draw call reuses. RenderSingle
' checks its inputs and builds a render scope for the contract. It then pixel-snaps the rectangle
' and forces the spec's enabled flag into the state before drawing. RenderMany checks that its
' parallel lists line up, then calls RenderSingle once per index. Dispose releases the three owned
' objects, and after that both render methods return without drawing.
Option Strict On

Imports SkiaSharp
Imports JalriRex.Components
Imports JalriRex.Theming
Imports JalriRex.General
Imports JalriRex.Controls
Imports JalriRex.Components.UnifiedButtonRenderer
Imports JalriRex.Architecture
Imports JalriRex.Diagnostics


Namespace JalriRex.Rendering

    ''' <summary>
    ''' DRAVOLIOButtonRenderer
    ''' ==================
    ''' Single-button renderer for the <see cref="DRAVOLIOButton"/>. It reads rect, state
    ''' and content from a <see cref="DRAVOLIOButtonSpec"/> and paints through the
    ''' unified button pipeline with theme tokens.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOButtonRenderer
        Implements IDisposable

        ''' <summary>
        ''' These three objects belong to this instance and are reused by every draw; they are
        ''' released only in Dispose.
        ''' </summary>
        Private ReadOnly _res As New RenderResources()
        Private ReadOnly _primitives As New SurfacePrimitivesPainter()
        Private ReadOnly _shadow As New SurfaceShadowPainter()
        ''' <summary>
        ''' Set only by Dispose; both render methods test it first and return when it is set.
        ''' </summary>
        Private _disposed As Boolean


        ''' <summary>
        ''' Renders a single <see cref="DRAVOLIOButtonSpec"/>. The spec's enabled flag
        ''' overrides the one in the passed state.
        ''' </summary>
        Public Sub RenderSingle(canvas As SKCanvas,
                                ctx As ThemeContext,
                                rect As SKRect,
                                dpi As Single,
                                spec As DRAVOLIOButtonSpec,
                                state As DRAVOLIOButtonState,
                                contract As DRAVOLIOResolvedComponentContract,
                                Optional drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing,
                                Optional drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing,
                                Optional iconPlacement As DRAVOLIOButtonIconPlacement = DRAVOLIOButtonIconPlacement.Left)

            ' A missing canvas, theme context or spec, or a disposed renderer, makes this a silent
            ' no-op, whereas a missing contract throws just below.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse spec Is Nothing Then Return
            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract), "DRAVOLIOButtonRenderer requires a resolved architecture contract.")
            End If

            ' The scope is created and checked before the empty-rect test, so this step runs even
            ' for rectangles that end up not being painted.
            Dim scope As DRAVOLIORenderScope = DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOButton)(
                "DRAVOLIOButtonRenderer",
                contract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed,
                DRAVOLIORenderLayer.Focus)
            scope.RequireAnyLayer(
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed,
                DRAVOLIORenderLayer.Focus)

            If rect.IsEmpty Then Return

            ' The size check and the draw both use the snapped rectangle, not the raw one passed
            ' in.
            Dim r As SKRect = PixelSnap.SnapRectHalf(rect)
            ' A snapped rectangle 1 px wide or high, or smaller, is skipped without drawing.
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

            Dim effectiveState As DRAVOLIOButtonState = state
            ' The spec decides the enabled look, not the caller's state; every other state field
            ' is passed on as given.
            effectiveState.IsEnabled = spec.IsEnabled

            ' Null text becomes an empty string, and when no emphasis callback is given the plain
            ' icon callback is used for both the normal and emphasis icon.
            UnifiedButtonRenderer.Draw(canvas, ctx, _primitives, _shadow, r, spec.Personality, If(spec.Text, String.Empty), effectiveState, contract,
                                       spec.IsSelected, spec.IsDefault, spec.Intent, drawIcon,
                                       If(drawIconEmphasis, drawIcon), iconPlacement, dpi, _res)
        End Sub


        Public Sub RenderMany(canvas As SKCanvas,
                              ctx As ThemeContext,
                              rects As IReadOnlyList(Of SKRect),
                              dpi As Single,
                              specs As IReadOnlyList(Of DRAVOLIOButtonSpec),
                              states As IReadOnlyList(Of DRAVOLIOButtonState),
                              contract As DRAVOLIOResolvedComponentContract,
                              Optional drawIcons As IReadOnlyList(Of Action(Of SKCanvas, SKRect, Single, SKColor)) = Nothing,
                              Optional drawIconEmphases As IReadOnlyList(Of Action(Of SKCanvas, SKRect, Single, SKColor)) = Nothing)

            ' Null inputs other than the contract return silently, while a null contract throws,
            ' the same as in RenderSingle.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            If rects Is Nothing OrElse specs Is Nothing OrElse states Is Nothing Then Return
            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract), "DRAVOLIOButtonRenderer requires a resolved architecture contract.")
            End If
            ' Empty lists draw nothing.
            If rects.Count = 0 OrElse specs.Count = 0 OrElse states.Count = 0 Then Return
            ' If the rect, spec and state lists differ in length, nothing at all is drawn rather
            ' than a partial set.
            If rects.Count <> specs.Count OrElse rects.Count <> states.Count Then Return
            ' The optional icon lists, when given, must also match the rect count, or the whole
            ' call draws nothing.
            If drawIcons IsNot Nothing AndAlso drawIcons.Count <> rects.Count Then Return
            If drawIconEmphases IsNot Nothing AndAlso drawIconEmphases.Count <> rects.Count Then Return

            ' Index i of every list describes the same button. Each one is drawn with its icon on
            ' the left. A null spec at some index is skipped by RenderSingle while the other
            ' buttons still draw.
            For i As Integer = 0 To specs.Count - 1
                Dim customDraw As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing
                Dim emphasisDraw As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing
                If drawIcons IsNot Nothing Then customDraw = drawIcons(i)
                If drawIconEmphases IsNot Nothing Then emphasisDraw = drawIconEmphases(i)

                RenderSingle(canvas, ctx, rects(i), dpi, specs(i), states(i), contract,
                             customDraw, emphasisDraw, DRAVOLIOButtonIconPlacement.Left)
            Next
        End Sub


        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' The flag is set before anything is released, so a second Dispose and any later
            ' render call return at once.
            _disposed = True

            ' Each release sits in its own Try, so a failure in one does not stop the other two;
            ' the exception goes to DRAVOLIOExceptionSilencer.Swallow and this method does not
            ' rethrow it.
            Try
                _res.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                _primitives.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                _shadow.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub
    End Class

End Namespace
