' Paints a virtualized tree list onto a SkiaSharp canvas in three passes: a themed rounded
' container, then each visible row, then the scrollbar. Rows arrive already laid out as
' TreeRowVisual values, so this class only draws. ListRowPainter paints each row's background and
' text, and this class adds an expander chevron and an icon on top. Row drawing is clipped to the
' content rectangle inside a canvas save/restore pair, while the container and scrollbar sit
' outside that clip. The paint helpers are owned here and released in Dispose, after which Render
' draws nothing.
Imports System
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Components.ListPopup
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Icons
Imports ZenleNor.Rendering
Imports ZenleNor.SkiaScroll
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.Values.CommonEnums
Imports ZenleNor.Components.ListRendering
Namespace ZenleNor.Components
Friend NotInheritable Class DRAVOLIOTreeRenderer
    Implements IDisposable

    ''' <summary>
    ''' Row state local to this renderer; MapRowState translates it to MelneZaState before the row
    ''' painter sees it.
    ''' </summary>
    Friend Enum TreeRowState
        Normal = 0
        Hover
        Selected
        Pressed
        Disabled
    End Enum

    ''' <summary>
    ''' Per-row layout snapshot computed by the caller, with every rectangle in device pixels;
    ''' Metrics goes unchanged to ListRowPainter.
    ''' </summary>
    Friend Structure TreeRowVisual
        Friend Index As Integer
        Friend Node As DRAVOLIOTreeNode
        Friend Depth As Integer

        Friend IconRect As SKRect
        Friend Icon As DRAVOLIOIconResult

        Friend Metrics As ListRowLayout.RowMetrics
        Friend ExpanderRect As SKRect
        Friend TextRect As SKRect

        ''' <summary>
        ''' When False, DrawExpander draws no chevron even if ExpanderRect has a size.
        ''' </summary>
        Friend HasExpander As Boolean
        Friend State As TreeRowState
    End Structure
    Private ReadOnly _contract As DRAVOLIOResolvedComponentContract
    Private ReadOnly _scope As DRAVOLIOContractRenderScope
    Private ReadOnly _surface As DRAVOLIOSurfaceFramePainter =New DRAVOLIOSurfaceFramePainter()
    Private ReadOnly _rowPainter As ListRowPainter
    Private ReadOnly _shadow As DRAVOLIOShadowPainter =New DRAVOLIOShadowPainter()
    ''' <summary>
    ''' One stroke paint is reused for every chevron, and DrawExpander resets its color and stroke
    ''' width before each row's draw.
    ''' </summary>
    Private ReadOnly _glyph As SKPaint = New SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Stroke,
        .StrokeCap = SKStrokeCap.Round,
        .StrokeJoin = SKStrokeJoin.Round
    }

    ''' <summary>
    ''' Set only by Dispose; it makes Render a no-op and makes a second Dispose call return at once.
    ''' </summary>
    Private _disposed As Boolean

    Friend Sub New(typography As DRAVOLIOTypography,
                   contract As DRAVOLIOResolvedComponentContract)

        ' Only the contract is checked here; typography is passed straight to ListRowPainter.
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

        _contract =contract
        ' The scope is created with five layers, and Render later requires at least one of them.
        _scope =DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOTreeRowContract)(
            "DRAVOLIOTreeRenderer",
            _contract,
            New DRAVOLIORenderLayer() {
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed
            })

        _rowPainter =New ListRowPainter(typography)

    End Sub
    Friend Sub Render(canvas As SKCanvas,
                      ctx As JalriRexContext,
                      hostRectPx As SKRect,
                      contentRectPx As SKRect,
                      railRectPx As SKRect,
                      visibleRows As IReadOnlyList(Of TreeRowVisual),
                      scroll As SkiaScrollAdapter,
                      isScrollbarHover As Boolean)

        ' The early returns skip all drawing, including the container, for a host that is 1 px or
        ' less in either dimension, such as a collapsed 0×200 host.
        If _disposed Then Return
        If canvas Is Nothing Then Return
        If ctx Is Nothing Then Return
        If hostRectPx.Width <=1.0F OrElse hostRectPx.Height <=1.0F Then Return

        _scope.RequireAnyLayer(DRAVOLIORenderLayer.Surface,
                               DRAVOLIORenderLayer.Shadow,
                               DRAVOLIORenderLayer.Text,
                               DRAVOLIORenderLayer.Hover,
                               DRAVOLIORenderLayer.Pressed)

        ' DPI passes through PixelSnap.SafeDpi once, and every DIP-to-pixel product below uses
        ' this value.
        Dim dpi As Single =PixelSnap.SafeDpi(ctx.Dpi)

        ' The container is drawn before the save, so the content clip set below never trims it.
        DrawContainer(canvas,ctx,hostRectPx,dpi)

        ' The save count is kept so that RestoreToCount in the Finally block removes the clip even
        ' when a row draw throws.
        Dim state As Integer =canvas.Save()

        Try

            ' The clip is applied only when the content rectangle is wider and taller than 1 px;
            ' otherwise rows draw unclipped against the host.
            If contentRectPx.Width >1.0F AndAlso contentRectPx.Height >1.0F Then canvas.ClipRect(contentRectPx, SKClipOperation.Intersect, False)

            If visibleRows IsNot Nothing Then

                ' Rows draw in list order, so where two rows overlap the later one paints over the
                ' earlier one.
                For Each row As TreeRowVisual In visibleRows

                    DrawRow(canvas, ctx, row, dpi)

                Next

            End If

        Finally
            canvas.RestoreToCount(state)
        End Try

        ' The scrollbar draws after the restore, so the content clip cannot cut it off; the rail
        ' rectangle only gates the call, and the adapter uses its own geometry.
        If scroll IsNot Nothing Then

            If railRectPx.Width >1.0F AndAlso
                railRectPx.Height >1.0F _
                Then

                scroll.Draw(canvas,isScrollbarHover)

            End If

        End If
    End Sub

    Private Sub DrawContainer(canvas As SKCanvas,
                              ctx As JalriRexContext,
                              hostRectPx As SKRect,
                              dpi As Single)

        Dim theme As IMASAppTheme =ctx.Theme

        ' With no theme or no FrameSurface family the container and wash are skipped entirely, and
        ' rows still draw.
        If theme Is Nothing Then Return
        If DRAVOLIOAppThemeContracts.Families(theme).FrameSurface Is Nothing Then Return

        Dim ft As IMASFrameSurfaceTheme =DRAVOLIOAppThemeContracts.Families(theme).FrameSurface
        Dim radiusPx As Single =CornerRadii.ResolveFamilyPx(SurfaceFamily.ListSurface, hostRectPx, dpi)
        ' The switchable viewport card surface is tried first, and the framed surface at Level5
        ' strengths is drawn only when that attempt returns False.
        If Not _surface.TryDrawSwitchableViewportCardSurface(canvas, ctx, hostRectPx, radiusPx, dpi, 1.0F) Then
            _surface.Draw(
                canvas,
                hostRectPx,
                radiusPx,
                dpi,
                ft,
                DRAVOLIOSurfaceFrameStrength.Level5,
                DRAVOLIOSurfaceFrameStrength.Level5)
        End If

        ' A translucent wash in the top surface color covers the host using the same corner
        ' radius, so it follows the container's rounded edges.
        Using p As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill,
            .Color = ft.SurfaceTop.WithAlpha(Values.CollectionTokens.TreeContainerWashAlpha)
        }

            canvas.DrawRoundRect(hostRectPx, radiusPx, radiusPx, p)

        End Using
    End Sub

    Private Sub DrawRow(canvas As SKCanvas,
                        ctx As JalriRexContext,
                        row As TreeRowVisual,
                        dpi As Single)

        ' Nothing as node text becomes an empty string, but row.Node itself is dereferenced and
        ' must not be Nothing.
        _rowPainter.DrawRow(canvas,
                            ctx,
                            row.Metrics,
                            dpi,
                            If(row.Node.Text, String.Empty),
                            MapRowState(row.State),
                            _contract)

        ' The expander and icon draw after the row painter, so they sit above the row background
        ' and hover fill, and the icon draws last.
        DrawExpander(canvas, ctx, row, dpi)
        DrawIcon(canvas, row, dpi)

    End Sub
    Private Shared Sub DrawIcon(canvas As SKCanvas,
                            row As TreeRowVisual,
                            dpi As Single)

        If canvas Is Nothing Then Return
        If row.Icon Is Nothing Then Return
        If Not row.Icon.HasIcon Then Return
        ' The same 1 px threshold used for the host and content rectangles applies to the icon
        ' rectangle.
        If row.IconRect.Width <=1.0F OrElse row.IconRect.Height <=1.0F Then Return

        DRAVOLIOIconResultPainter.Draw(canvas,
                              row.Icon,
                              row.IconRect,
                              dpi,
                              1.0F)

    End Sub
    Private Sub DrawExpander(canvas As SKCanvas,
                             ctx As JalriRexContext,
                             row As TreeRowVisual,
                             dpi As Single)

        If Not row.HasExpander Then Return
        If row.ExpanderRect.Width <=1.0F OrElse row.ExpanderRect.Height <=1.0F Then Return

        ' The color is chosen in steps: normal row text, or disabled row text for Disabled rows,
        ' then primary text if the chosen color is fully transparent; the expander alpha is
        ' applied afterwards.
        Dim color As SKColor =ctx.ListTheme.RowText.Normal
        If row.State = TreeRowState.Disabled Then color = ctx.ListTheme.RowText.Disabled
        If color.Alpha = 0 Then color =ctx.TextColorTheme.PrimaryText

        _glyph.Color =color.WithAlpha(Values.CollectionTokens.TreeExpanderAlpha)
        ' The stroke never drops below 1 px, however small the DIP token times DPI comes out.
        _glyph.StrokeWidth =Math.Max(1.0F, Values.CollectionTokens.TreeExpanderStrokeDip * dpi)

        Dim cx As Single = row.ExpanderRect.MidX
        Dim cy As Single = row.ExpanderRect.MidY
        ' The arm length s is the larger of a pixel floor and the DIP arm scaled by DPI.
        Dim s As Single = Math.Max(Values.CollectionTokens.TreeExpanderArmMinPx, Values.CollectionTokens.TreeExpanderArmDip * dpi)

        Using path As New SKPath()

            ' Expanded rows get a downward chevron; with s = 4 its points are (cx−4, cy−1.8), (cx,
            ' cy+2.2) and (cx+4, cy−1.8), so the 0.45/0.55 split puts the tip just below center.
            ' Collapsed rows get the same shape turned to point right.
            If row.Node.IsExpanded Then
                path.MoveTo(cx - s, cy - (s * 0.45F))
                path.LineTo(cx, cy + (s * 0.55F))
                path.LineTo(cx + s, cy - (s * 0.45F))
            Else
                path.MoveTo(cx - (s * 0.45F), cy - s)
                path.LineTo(cx + (s * 0.55F), cy)
                path.LineTo(cx - (s * 0.45F), cy + s)
            End If

            canvas.DrawPath(path, _glyph)

        End Using

    End Sub
    ''' <summary>
    ''' Normal, and any value not listed, map to MelneZaState.None.
    ''' </summary>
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

    Public Sub Dispose() Implements IDisposable.Dispose

        If _disposed Then Return
        _disposed =True

        ' Each disposal sits in its own Try, so a failure in one still lets the others run; the
        ' exceptions go to the silencer instead of propagating.
        Try
            _surface.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\Tree\Rendering\DRAVOLIOTreeRenderer.vb", 281)
        End Try
        Try
            _rowPainter.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\Tree\Rendering\DRAVOLIOTreeRenderer.vb", 286)
        End Try
        Try
            _shadow.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\Tree\Rendering\DRAVOLIOTreeRenderer.vb", 291)
        End Try
        Try
            _glyph.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\Tree\Rendering\DRAVOLIOTreeRenderer.vb", 296)
        End Try
    End Sub
End Class
End Namespace
