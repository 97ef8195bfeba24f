' Bridges the four render phases of a Skia root host to application-level events, and offers
' guarded drawing helpers for the handlers of those events. The constructor subscribes one private
' handler per host phase. Each handler wraps the canvas, image info and theme context in a new
' render context, raises the matching event and swallows any exception, so one failing subscriber
' does not break the pass. The Draw methods take that render context and return silently when this
' object is disposed or the canvas, theme or size is missing; otherwise they delegate to the card
' painter, the surface treatment renderer, a background or a top bar. Dispose detaches the four
' handlers and releases the card painter, which this object creates and owns.
Imports System.ComponentModel
Imports ZenleNor.Components
Imports ZenleNor.Diagnostics
Imports ZenleNor.Host
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Application

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOApplicationWindowRendering
        Implements IDisposable

        ''' <summary>
        ''' Signature shared by the four phase events; subscribers receive a new context object each
        ''' time a phase is raised.
        ''' </summary>
        Friend Delegate Sub DRAVOLIOApplicationRenderHandler(context As DRAVOLIOApplicationRenderContext)

        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        ''' <summary>
        ''' Created in the constructor and disposed in Dispose, so it lives exactly as long as this
        ''' object.
        ''' </summary>
        Private ReadOnly _cardPainter As DRAVOLIOCardSurfacePainter
        ''' <summary>
        ''' Checked at the top of every handler and Draw method, so nothing draws after disposal
        ''' even if the host still raises a phase.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' These events fire in whatever order the host raises its phases; this class adds no
        ''' ordering of its own.
        ''' </summary>
        Friend Event BeforeControls As DRAVOLIOApplicationRenderHandler
        Friend Event AfterControls As DRAVOLIOApplicationRenderHandler
        Friend Event BeforeOverlay As DRAVOLIOApplicationRenderHandler
        Friend Event AfterOverlay As DRAVOLIOApplicationRenderHandler

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))

            _rootHost = rootHost
            _cardPainter = New DRAVOLIOCardSurfacePainter()

            ' Each subscription is undone one by one in Dispose. The handler names there must
            ' match these, or the host's delegate keeps a reference to this object.
            AddHandler _rootHost.RenderBeforeControls, AddressOf OnRootBeforeControls
            AddHandler _rootHost.RenderAfterControls, AddressOf OnRootAfterControls
            AddHandler _rootHost.RenderBeforeOverlay, AddressOf OnRootBeforeOverlay
            AddHandler _rootHost.RenderAfterOverlay, AddressOf OnRootAfterOverlay
        End Sub

        Friend ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        ''' <summary>
        ''' Draws a card surface into a pixel rectangle. A dpi of zero or below, including the
        ''' default 0, is replaced by the render context's Dpi before the painter is called.
        ''' </summary>
        Friend Sub DrawCardSurface(renderContext As DRAVOLIOApplicationRenderContext,
                                   boundsPx As SKRect,
                                   Optional visualStyle As DRAVOLIOCardVisualStyle = DRAVOLIOCardVisualStyle.Default,
                                   Optional dpi As Single = 0.0!,
                                   Optional surfaceMaterialKey As String = Nothing)

            If _disposed Then Return
            If renderContext Is Nothing OrElse Not renderContext.HasCanvas() Then Return
            ' Rectangles one pixel wide or high, or smaller, are skipped, so a 1 x 40 strip draws
            ' nothing.
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

            Dim themeContext As JalriRexContext = renderContext.ThemeContext
            If themeContext Is Nothing Then Return

            Dim resolvedDpi As Single = dpi
            If resolvedDpi <= 0.0F Then
                resolvedDpi = renderContext.Dpi
            End If

            _cardPainter.Draw(renderContext.Canvas, themeContext, boundsPx, resolvedDpi, visualStyle, surfaceMaterialKey)
        End Sub

        ''' <summary>
        ''' Draws only when showBackground is True, and always with the default card style; the
        ''' guards are those of DrawCardSurface.
        ''' </summary>
        Friend Sub DrawCommandBackground(renderContext As DRAVOLIOApplicationRenderContext,
                                         boundsPx As SKRect,
                                         showBackground As Boolean,
                                         Optional dpi As Single = 0.0!,
                                         Optional surfaceMaterialKey As String = Nothing)

            If showBackground Then
                DrawCardSurface(renderContext, boundsPx, DRAVOLIOCardVisualStyle.Default, dpi, surfaceMaterialKey)
            End If
        End Sub

        ''' <summary>
        ''' Resolves a named surface visual style from the registry and draws it through the surface
        ''' treatment renderer as application chrome. The corner radius is given in
        ''' device-independent units and scaled by the resolved dpi, and both strength levels are
        ''' clamped to 1 through 6 before use.
        ''' </summary>
        Friend Sub DrawSurfaceVisualStyle(renderContext As DRAVOLIOApplicationRenderContext,
                                          boundsPx As SKRect,
                                          styleKey As String,
                                          Optional cornerRadiusDip As Single = 12.0!,
                                          Optional borderStrengthLevel As Integer = 4,
                                          Optional surfaceStrengthLevel As Integer = 4,
                                          Optional dpi As Single = 0.0!)

            If _disposed Then Return
            If renderContext Is Nothing OrElse Not renderContext.HasCanvas() Then Return
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

            Dim themeContext As JalriRexContext = renderContext.ThemeContext
            If themeContext Is Nothing Then Return

            Dim resolvedDpi As Single = dpi
            ' A non-finite or non-positive dpi falls back to the context value, and to 1.0 if that
            ' is also unusable, so the radius scale is always a finite positive number.
            If resolvedDpi <= 0.0F OrElse Single.IsNaN(resolvedDpi) OrElse Single.IsInfinity(resolvedDpi) Then
                resolvedDpi = renderContext.Dpi
            End If
            If resolvedDpi <= 0.0F OrElse Single.IsNaN(resolvedDpi) OrElse Single.IsInfinity(resolvedDpi) Then resolvedDpi = 1.0F

            ' Null becomes an empty string so Trim cannot fail; a blank key, or "auto" in any
            ' casing, selects the dialog frame style.
            Dim key As String = (If(styleKey, String.Empty)).Trim()
            If key.Length = 0 OrElse String.Equals(key, "auto", StringComparison.OrdinalIgnoreCase) Then
                key = "platform.dialog-frame"
            End If

            Dim visualStyle As DRAVOLIOSurfaceVisualStyle = DRAVOLIOSurfaceVisualStyleRegistry.Resolve(key)
            ' When the registry returns nothing, the call draws nothing rather than throwing.
            If visualStyle Is Nothing Then Return

            ' Negative, NaN or infinite radii become 0. With the default 12 and a resolved dpi of
            ' 1.5, the radius is 18 pixels.
            Dim cornerRadiusPx As Single = SafeNonNegative(cornerRadiusDip) * resolvedDpi

            ' The border level feeds both the numeric border strength and the frame strength enum.
            ' A borderStrengthLevel of 9 becomes 6 and Level6, and 0 becomes 1 and Level1.
            DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.TryDrawRuntimeSurfaceVisual(
                renderContext.Canvas,
                themeContext,
                boundsPx,
                DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface,
                visualStyle.SurfaceMaterialKey,
                resolvedDpi,
                cornerRadiusPx,
                1.0F,
                visualStyle.SurfaceRole,
                ClampLevel(surfaceStrengthLevel),
                ClampLevel(borderStrengthLevel),
                ToFrameStrength(ClampLevel(borderStrengthLevel)),
                False,
                True)
        End Sub

        ''' <summary>
        ''' Renders the background across the whole context size, WidthPx by HeightPx, rather than
        ''' across a rectangle given by the caller.
        ''' </summary>
        Friend Sub DrawBackground(renderContext As DRAVOLIOApplicationRenderContext, background As DRAVOLIOBackground)
            If _disposed Then Return
            If renderContext Is Nothing OrElse Not renderContext.HasCanvas() OrElse background Is Nothing Then Return

            Dim themeContext As JalriRexContext = renderContext.ThemeContext
            If themeContext Is Nothing Then Return

            background.Render(renderContext.Canvas, themeContext, renderContext.WidthPx, renderContext.HeightPx)
        End Sub

        ''' <summary>
        ''' Unlike the card helpers, this skips only zero or negative sizes, so a one-pixel bar
        ''' still renders; elapsedSeconds is passed to the top bar unchanged.
        ''' </summary>
        Friend Sub DrawTopBar(renderContext As DRAVOLIOApplicationRenderContext, topBar As DRAVOLIOTopBarComponent, boundsPx As SKRect, elapsedSeconds As Single)
            If _disposed Then Return
            If renderContext Is Nothing OrElse Not renderContext.HasCanvas() OrElse topBar Is Nothing Then Return
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 0.0F OrElse boundsPx.Height <= 0.0F Then Return

            Dim themeContext As JalriRexContext = renderContext.ThemeContext
            If themeContext Is Nothing Then Return

            topBar.Render(renderContext.Canvas, themeContext, boundsPx, elapsedSeconds)
        End Sub

        Private Shared Function SafeNonNegative(value As Single) As Single
            ' Infinities and NaN are treated like negatives, so a bad radius cannot poison the
            ' pixel math.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

        ''' <summary>
        ''' Confines levels to 1 through 6, matching the six frame strength values.
        ''' </summary>
        Private Shared Function ClampLevel(value As Integer) As Integer
            If value < 1 Then Return 1
            If value > 6 Then Return 6
            Return value
        End Function

        Private Shared Function ToFrameStrength(value As Integer) As DRAVOLIOSurfaceFrameStrength
            ' Clamps again so that any integer maps to a value: 4 gives Level4, and every value
            ' above 5 reaches Case Else.
            Select Case ClampLevel(value)
                Case 1 : Return DRAVOLIOSurfaceFrameStrength.Level1
                Case 2 : Return DRAVOLIOSurfaceFrameStrength.Level2
                Case 3 : Return DRAVOLIOSurfaceFrameStrength.Level3
                Case 4 : Return DRAVOLIOSurfaceFrameStrength.Level4
                Case 5 : Return DRAVOLIOSurfaceFrameStrength.Level5
                Case Else : Return DRAVOLIOSurfaceFrameStrength.Level6
            End Select
        End Function

        ''' <summary>
        ''' Builds the context from the host's canvas, info and theme context; the other three
        ''' handlers repeat this pattern. Exceptions from subscribers are swallowed as a render
        ''' fallback, so the host's paint pass continues.
        ''' </summary>
        Private Sub OnRootBeforeControls(canvas As SKCanvas, info As SKImageInfo, ctx As JalriRexContext)
            If _disposed Then Return
            Try
                RaiseEvent BeforeControls(New DRAVOLIOApplicationRenderContext(canvas, info, ctx))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, "DRAVOLIOApplicationWindow.Rendering.BeforeControls", "OnRootBeforeControls", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationWindowRendering.vb", 248)
            End Try
        End Sub

        Private Sub OnRootAfterControls(canvas As SKCanvas, info As SKImageInfo, ctx As JalriRexContext)
            If _disposed Then Return
            Try
                RaiseEvent AfterControls(New DRAVOLIOApplicationRenderContext(canvas, info, ctx))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, "DRAVOLIOApplicationWindow.Rendering.AfterControls", "OnRootAfterControls", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationWindowRendering.vb", 259)
            End Try
        End Sub

        Private Sub OnRootBeforeOverlay(canvas As SKCanvas, info As SKImageInfo, ctx As JalriRexContext)
            If _disposed Then Return
            Try
                RaiseEvent BeforeOverlay(New DRAVOLIOApplicationRenderContext(canvas, info, ctx))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, "DRAVOLIOApplicationWindow.Rendering.BeforeOverlay", "OnRootBeforeOverlay", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationWindowRendering.vb", 270)
            End Try
        End Sub

        Private Sub OnRootAfterOverlay(canvas As SKCanvas, info As SKImageInfo, ctx As JalriRexContext)
            If _disposed Then Return
            Try
                RaiseEvent AfterOverlay(New DRAVOLIOApplicationRenderContext(canvas, info, ctx))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, "DRAVOLIOApplicationWindow.Rendering.AfterOverlay", "OnRootAfterOverlay", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationWindowRendering.vb", 281)
            End Try
        End Sub

        ''' <summary>
        ''' Safe to call more than once. The flag is set first, so handlers that fire during
        ''' teardown return immediately.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            ' Each removal has its own Try, so one failure does not leave later handlers attached
            ' or the painter undisposed.
            Try
                RemoveHandler _rootHost.RenderBeforeControls, AddressOf OnRootBeforeControls
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationWindowRendering.vb", 292)
            End Try

            Try
                RemoveHandler _rootHost.RenderAfterControls, AddressOf OnRootAfterControls
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationWindowRendering.vb", 298)
            End Try

            Try
                RemoveHandler _rootHost.RenderBeforeOverlay, AddressOf OnRootBeforeOverlay
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationWindowRendering.vb", 304)
            End Try

            Try
                RemoveHandler _rootHost.RenderAfterOverlay, AddressOf OnRootAfterOverlay
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationWindowRendering.vb", 310)
            End Try

            Try
                _cardPainter.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationWindowRendering.vb", 316)
            End Try
        End Sub
    End Class

End Namespace
