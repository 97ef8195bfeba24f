' Paints a tree control on a Skia canvas in three stages: the framed container, each visible row
' clipped to the content area, then the scrollbar. Rows arrive precomputed as TreeRowVisual
' records. The shared ListRowPainter draws each row's background and text, and this class adds the
' expander chevron and node icon on top. The constructor binds a render scope to the tree row
' contract, and Render checks that scope on each call. Paint objects live for the renderer's
' lifetime and are released in Dispose, after which Render does nothing.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports System
Imports System.Collections.Generic
Imports JalriRex.Architecture
Imports JalriRex.Components.ListPopup
Imports JalriRex.Diagnostics
Imports JalriRex.General
Imports JalriRex.Icons
Imports JalriRex.Rendering
Imports JalriRex.SkiaScroll

Namespace JalriRex.Components

    ''' <summary>
    ''' Draws the tree around the shared row painter.
    ''' This renderer owns container/clip/scroll drawing for the tree
    ''' and delegates row visuals to ListRowPainter.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTreeRenderer
        Implements IDisposable

        ''' <summary>
        ''' MapRowState maps each of these states onto the shared painter's states; Normal maps to
        ''' None.
        ''' </summary>
        Friend Enum TreeRowState
            Normal = 0
            Hover = 1
            Selected = 2
            Pressed = 3
            Disabled = 4
        End Enum

        ''' <summary>
        ''' Small renderer projection of one visible tree row.
        ''' </summary>
        Friend Structure TreeRowVisual
            ''' <summary>
            ''' Carries the shared row metrics handed to the row painter, plus the tree-specific
            ''' expander, icon and text rects. State sets the row's look and, when Disabled, the
            ''' chevron colour.
            ''' </summary>
            Public Index As Integer
            Public Node As DRAVOLIOTreeNode
            Public Depth As Integer
            Public IconRect As SKRect
            Public Icon As DRAVOLIOIconResult
            Public Metrics As ListRowLayout.RowMetrics
            Public ExpanderRect As SKRect
            Public TextRect As SKRect
            Public HasExpander As Boolean
            Public State As TreeRowState
        End Structure

        Private ReadOnly _contract As DRAVOLIOResolvedComponentContract
        Private ReadOnly _scope As DRAVOLIOContractRenderScope
        Private ReadOnly _surface As DRAVOLIOFrameSurfacePainter = New DRAVOLIOFrameSurfacePainter()
        Private ReadOnly _rowPainter As ListRowPainter
        Private ReadOnly _shadow As SurfaceShadowPainter = New SurfaceShadowPainter()

        ''' <summary>
        ''' One reusable stroke paint for all chevrons; DrawExpander resets its colour and width for
        ''' each row before drawing.
        ''' </summary>
        Private ReadOnly _glyph As SKPaint = New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeCap = SKStrokeCap.Round,
            .StrokeJoin = SKStrokeJoin.Round
        }

        Private _disposed As Boolean

        ''' <summary>
        ''' A null contract throws at once. The scope registers the surface, shadow, text, hover and
        ''' pressed layers under the tree row contract type.
        ''' </summary>
        Public Sub New(typography As Values.Typography, contract As DRAVOLIOResolvedComponentContract)
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            _contract = contract
            _scope = DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of JalriRex.Components.ListRendering.DRAVOLIOTreeRowContract)(
                "DRAVOLIOTreeRenderer",
                _contract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed)
            _rowPainter = New ListRowPainter(typography)
        End Sub

        Public Sub Render(canvas As SKCanvas,
                          ctx As Theming.ThemeContext,
                          hostRectPx As SKRect,
                          contentRectPx As SKRect,
                          railRectPx As SKRect,
                          visibleRows As IReadOnlyList(Of TreeRowVisual),
                          scroll As SkiaScrollAdapter,
                          isScrollbarHover As Boolean)

            ' Skips drawing after Dispose, when there is no canvas or theme context, or when the
            ' host is 1 px or smaller in either direction.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            If hostRectPx.Width <= 1.0F OrElse hostRectPx.Height <= 1.0F Then Return

            _scope.RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Text, DRAVOLIORenderLayer.Hover, DRAVOLIORenderLayer.Pressed)

            ' This value is passed to every drawing step, and DrawExpander uses it as the
            ' multiplier for chevron sizes.
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)

            DrawContainer(canvas, ctx, hostRectPx, dpi)

            ' Restoring to the saved count in Finally keeps the content clip off the scrollbar and
            ' later drawing, even if a row throws.
            Dim saveCount As Integer = canvas.Save()
            Try
                ' A content rect of 1 px or less is not applied as a clip, so rows then draw
                ' unclipped.
                If contentRectPx.Width > 1.0F AndAlso contentRectPx.Height > 1.0F Then
                    canvas.ClipRect(contentRectPx, SKClipOperation.Intersect, False)
                End If

                ' Rows paint in list order, so a later row draws over an earlier one where they
                ' overlap.
                If visibleRows IsNot Nothing Then
                    For Each row As TreeRowVisual In visibleRows
                        DrawRow(canvas, ctx, row, dpi)
                    Next
                End If
            Finally
                canvas.RestoreToCount(saveCount)
            End Try

            ' The scrollbar is drawn after the clip is restored, so it may lie outside the content
            ' rect. It is skipped when the rail is 1 px or less in either direction.
            If scroll IsNot Nothing AndAlso railRectPx.Width > 1.0F AndAlso railRectPx.Height > 1.0F Then
                scroll.Draw(canvas, isScrollbarHover)
            End If
        End Sub

        Private Sub DrawContainer(canvas As SKCanvas,
                                  ctx As Theming.ThemeContext,
                                  hostRectPx As SKRect,
                                  dpi As Single)

            Dim theme As Theming.IAppTheme = ctx.Theme
            ' Without a frame-surface theme, the container is skipped but rows are still drawn.
            If theme Is Nothing OrElse theme.FrameSurface Is Nothing Then Return

            Dim surf As Theming.IFrameSurfaceTheme = theme.FrameSurface
            ' The corner radius comes from the list-surface family and is reused for the veil, so
            ' both shapes match.
            Dim r As Single = CornerRadii.ResolveFamilyPx(Values.CommonEnums.SurfaceFamily.ListSurface, hostRectPx, dpi)

            _surface.Draw(canvas,
                          hostRectPx,
                          r,
                          dpi,
                          surf,
                          FrameSurfaceStrength.Level5,
                          FrameSurfaceStrength.Level5)

            ' A faint fill of the surface top colour, at alpha 28 out of 255, laid over the frame.
            Using veil As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = surf.SurfaceTop.WithAlpha(28)
            }
                canvas.DrawRoundRect(hostRectPx, r, r, veil)
            End Using
        End Sub

        Private Sub DrawRow(canvas As SKCanvas, ctx As Theming.ThemeContext, row As TreeRowVisual, dpi As Single)
            ' The row background and text are drawn first, so the chevron and icon sit on top. A
            ' null node text is passed as an empty string.
            _rowPainter.DrawRow(canvas,
                                ctx,
                                row.Metrics,
                                dpi,
                                If(row.Node.Text, String.Empty),
                                MapRowState(row.State),
                                _contract)
            DrawExpander(canvas, ctx, row, dpi)
            DrawIcon(canvas, row, dpi)
        End Sub

        ''' <summary>
        ''' Skips icons with no image, or with a rect of 1 px or less in either direction. Icons are
        ''' drawn at full opacity.
        ''' </summary>
        Private Shared Sub DrawIcon(canvas As SKCanvas, row As TreeRowVisual, dpi As Single)
            If canvas Is Nothing Then Return
            If row.Icon Is Nothing OrElse Not row.Icon.HasIcon Then Return
            If row.IconRect.Width <= 1.0F OrElse row.IconRect.Height <= 1.0F Then Return

            Icons.DRAVOLIOIconResultPainter.Draw(canvas, row.Icon, row.IconRect, dpi, 1.0F)
        End Sub

        ''' <summary>
        ''' Only rows flagged HasExpander get a chevron, and its direction follows the node's
        ''' current IsExpanded value.
        ''' </summary>
        Private Sub DrawExpander(canvas As SKCanvas, ctx As Theming.ThemeContext, row As TreeRowVisual, dpi As Single)
            If Not row.HasExpander Then Return
            If row.ExpanderRect.Width <= 1.0F OrElse row.ExpanderRect.Height <= 1.0F Then Return

            ' Colour fallbacks: normal row text, or disabled text for a disabled row. If the
            ' chosen colour is fully transparent, primary text is used.
            Dim c As SKColor = ctx.ListTheme.RowText.Normal
            If row.State = TreeRowState.Disabled Then c = ctx.ListTheme.RowText.Disabled
            If c.Alpha = 0 Then c = ctx.TextColorTheme.PrimaryText

            ' Alpha 190 makes the chevron slightly translucent. At a scale of 1.5 the stroke is
            ' 1.45 × 1.5 = 2.175 px, and it is never below 1 px.
            _glyph.Color = c.WithAlpha(190)
            _glyph.StrokeWidth = Math.Max(1.0F, 1.45F * dpi)

            Dim cx As Single = row.ExpanderRect.MidX
            Dim cy As Single = row.ExpanderRect.MidY
            ' Half-size of the chevron, at least 3 px; at a scale of 1.5 it is 5.7 px.
            Dim a As Single = Math.Max(3.0F, 3.8F * dpi)

            Using p As New SKPath()
                ' When expanded, draws a downward V that is 2a wide and a tall, centred on the
                ' box. When collapsed, draws the same V rotated to point right.
                If row.Node.IsExpanded Then
                    p.MoveTo(cx - a, cy - (a * 0.45F))
                    p.LineTo(cx, cy + (a * 0.55F))
                    p.LineTo(cx + a, cy - (a * 0.45F))
                Else
                    p.MoveTo(cx - (a * 0.45F), cy - a)
                    p.LineTo(cx + (a * 0.55F), cy)
                    p.LineTo(cx - (a * 0.45F), cy + a)
                End If
                canvas.DrawPath(p, _glyph)
            End Using
        End Sub

        Private Shared Function MapRowState(state As TreeRowState) As MelneZaState
            Select Case state
                Case TreeRowState.Hover
                    Return MelneZaState.Hovered
                Case TreeRowState.Selected
                    Return MelneZaState.Selected
                Case TreeRowState.Pressed
                    Return MelneZaState.Pressed
                Case TreeRowState.Disabled
                    Return MelneZaState.Disabled
                Case Else
                    Return MelneZaState.None
            End Select
        End Function

        ''' <summary>
        ''' Each member is released in its own Try, so one failure does not stop the rest, and
        ''' exceptions go to the silencer. A second call returns at once.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                _surface.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
            End Try

            Try
                _rowPainter.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
            End Try

            Try
                _shadow.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
            End Try

            Try
                _glyph.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
            End Try
        End Sub

    End Class

End Namespace
