' Turns a DRAVOLIOApplicationStartupShellOptions instance into a panel shell spec, draws or
' measures it through DRAVOLIOApplicationPanelShellChrome, and lets a form be dragged by the drawn
' header. Draw insets the canvas by a dpi-scaled margin, builds the spec from the options and
' stores the returned result. MouseDown hit-tests against that stored result, so a press can only
' start a drag over the header of the most recent Draw that reached the spec stage. MouseMove then
' moves the form, and MouseUp or CancelDrag ends the drag. Options are cloned on the way in and on
' the way out, so outside edits take effect only through the Options setter.
Imports System.ComponentModel
Imports ZenleNor.Diagnostics
Imports ZenleNor.Rendering
Imports SkiaSharp

Namespace ZenleNor.Application
''' <summary>
''' Draws the startup dialog frame through DRAVOLIOApplicationPanelShellChrome and keeps the last result.
''' That result drives the header hit test for dragging and the logical geometry getters.
''' </summary>
<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOApplicationStartupShellChrome

    ''' <summary>
    ''' _options always holds a private clone, set by the constructor or the setter, and _lastResult
    ''' holds the result of the latest Draw that got past its argument checks.
    ''' </summary>
    Private _options As DRAVOLIOApplicationStartupShellOptions
    Private _lastResult As DRAVOLIOApplicationPanelShellChromeResult = DRAVOLIOApplicationPanelShellChromeResult.Empty
    Private _isDragging As Boolean
    ''' <summary>
    ''' The cursor's offset from the form's outer top-left corner in screen pixels, taken at
    ''' MouseDown and held fixed for the whole drag.
    ''' </summary>
    Private _dragOffsetScreen As Point

#Region "Constructor"

    ''' <summary>
    ''' A Nothing argument falls back to the StartupDialog defaults, and the clone keeps later
    ''' changes to the caller's object from reaching this instance.
    ''' </summary>
    Friend Sub New(Optional options As DRAVOLIOApplicationStartupShellOptions = Nothing)
        _options = If(options, DRAVOLIOApplicationStartupShellOptions.StartupDialog()).Clone()
    End Sub

#End Region

    Friend Shared Function StartupDialog(Optional title As String = "DRAVOLIO") As DRAVOLIOApplicationStartupShellChrome
        Return New DRAVOLIOApplicationStartupShellChrome(
            DRAVOLIOApplicationStartupShellOptions.StartupDialog(title))
    End Function

#Region "State"

    Friend Property Options As DRAVOLIOApplicationStartupShellOptions
        Get
            ' Returns a copy, so changing the returned object changes nothing here until it is
            ' assigned back through the setter.
            Return _options.Clone()
        End Get
        Set(value As DRAVOLIOApplicationStartupShellOptions)
            _options = If(value, DRAVOLIOApplicationStartupShellOptions.StartupDialog()).Clone()
            ' Passing Nothing clears the drag flag without releasing mouse capture, because there
            ' is no form to release it on.
            CancelDrag(Nothing)
        End Set
    End Property

    Friend ReadOnly Property LastResult As DRAVOLIOApplicationPanelShellChromeResult
        Get
            Return If(_lastResult, DRAVOLIOApplicationPanelShellChromeResult.Empty)
        End Get
    End Property

    Friend ReadOnly Property IsDragging As Boolean
        Get
            Return _isDragging
        End Get
    End Property

#End Region

#Region "Draw - API"

    Friend Function Draw(
    canvas As SKCanvas,
    width As Integer,
    height As Integer,
    context As DRAVOLIOApplicationLayeredSceneContext
) As DRAVOLIOApplicationPanelShellChromeResult

        ' These three early returns leave _lastResult as it was, so the header hit test keeps
        ' using the previous frame's geometry.
        If canvas Is Nothing Then Return DRAVOLIOApplicationPanelShellChromeResult.Empty
        If context Is Nothing Then Return DRAVOLIOApplicationPanelShellChromeResult.Empty
        If width <= 0 OrElse height <= 0 Then Return DRAVOLIOApplicationPanelShellChromeResult.Empty

        Dim current As DRAVOLIOApplicationStartupShellOptions = If(_options, DRAVOLIOApplicationStartupShellOptions.StartupDialog())

        If current.ClearCanvasBeforeDraw Then
            canvas.Clear(SKColors.Transparent)
        End If

        ' Example: width 400, height 300, Dpi 1.5 and the default margin of 18 give a 27 px inset
        ' and bounds (27, 27, 373, 273).
        Dim dpi As Single = NormalizeDpi(context.Dpi)
        Dim boundsPx As SKRect = ResolveShellBoundsPx(width, height, dpi, current)

        ' Unlike the earlier guards, a shell too small to draw resets _lastResult to Empty, so
        ' later hit tests and getters see Empty rather than the previous frame.
        If Not HasArea(boundsPx) Then
            _lastResult = DRAVOLIOApplicationPanelShellChromeResult.Empty
            Return _lastResult
        End If

        Dim spec As DRAVOLIOPanelShellSpec = CreatePanelShellSpec(boundsPx, current)
        _lastResult = DRAVOLIOApplicationPanelShellChrome.Draw(canvas, context, spec)

        Return _lastResult

    End Function

#End Region

#Region "TitleBar Drag - API"

    ''' <summary>
    ''' Returns True only when a drag starts: a left press, header drag allowed, a stored result
    ''' with a header, and a point inside that header.
    ''' </summary>
    Friend Function MouseDown(owner As Form, e As MouseEventArgs) As Boolean

        If owner Is Nothing Then Return False
        If e Is Nothing Then Return False
        If e.Button <> MouseButtons.Left Then Return False
        If _options Is Nothing OrElse Not _options.AllowHeaderDrag Then Return False
        If _lastResult Is Nothing OrElse Not _lastResult.HasHeader Then Return False

        Dim pt As New SKPoint(e.X, e.Y)

        If Not _lastResult.IsInsideHeader(pt, False) Then
            Return False
        End If

        ' Both values are in screen coordinates, which makes the offset independent of the form's
        ' border. Example: form at (100, 50) and cursor at screen (130, 85) give an offset of (30,
        ' 35).
        Dim screenPoint As Point = owner.PointToScreen(New Point(e.X, e.Y))
        _dragOffsetScreen = New Point(screenPoint.X - owner.Left, screenPoint.Y - owner.Top)
        _isDragging = True
        ' Capture keeps mouse messages reaching the form when the cursor moves outside its bounds
        ' during the drag.
        owner.Capture = True
        Return True

    End Function

    Friend Function MouseMove(owner As Form, e As MouseEventArgs) As Boolean
        If owner Is Nothing Then Return False
        If e Is Nothing Then Return False
        If Not _isDragging Then Return False

        Dim screenPoint As Point = owner.PointToScreen(New Point(e.X, e.Y))
        ' Subtracting the fixed offset keeps the grabbed point under the cursor: continuing the
        ' example, a cursor at (230, 185) moves the form to (200, 150).
        owner.Location = New Point(screenPoint.X - _dragOffsetScreen.X, screenPoint.Y - _dragOffsetScreen.Y)
        Return True
    End Function

    Friend Function MouseUp(owner As Form, e As MouseEventArgs) As Boolean
        ' Any button release ends a drag that is running; capture is released only when a form is
        ' passed.
        If Not _isDragging Then Return False

        _isDragging = False
        If owner IsNot Nothing Then owner.Capture = False
        Return True
    End Function

    Friend Function MouseLeave(owner As Form, e As EventArgs) As Boolean
        ' Only reports whether a drag is running; leaving the form does not end it, since capture
        ' keeps moves arriving.
        Return _isDragging
    End Function

    Friend Sub CancelDrag(owner As Form)
        _isDragging = False
        If owner IsNot Nothing Then
            ' An exception while releasing capture is handed to DRAVOLIOExceptionSilencer instead
            ' of reaching the caller.
            Try
                owner.Capture = False
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                ex,
                NameOf(DRAVOLIOApplicationStartupShellChrome) & "." & NameOf(CancelDrag),
                NameOf(DRAVOLIOApplicationStartupShellChrome.CancelDrag),
                "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Application\Layered\StartupShell\DRAVOLIOApplicationStartupShellChrome.vb", 306)
            End Try

        End If
    End Sub

#End Region

#Region "Geometry - Getter"

    ''' <summary>
    ''' Reads the stored result instead of recomputing, so it reflects the size of the last Draw;
    ''' the dpi passed here must match that draw's for the logical rect to line up.
    ''' </summary>
    Friend Function GetContentRectLogical(dpi As Single) As SKRect
        Dim scale As Single = NormalizeDpi(dpi)

        If _lastResult Is Nothing OrElse Not _lastResult.HasContent Then
            Return SKRect.Empty
        End If

        Return ToLogicalRect(_lastResult.ContentRectPx, scale)
    End Function

    ''' <summary>
    ''' Runs the same bounds and spec steps as Draw but through Measure, with no canvas and without
    ''' changing _lastResult, so a content rect can be found for any size.
    ''' </summary>
    Friend Function MeasureContentRectLogical(width As Integer, height As Integer, dpi As Single) As SKRect

        If width <= 0 OrElse height <= 0 Then
            Return SKRect.Empty
        End If

        Dim scale As Single = NormalizeDpi(dpi)
        Dim current As DRAVOLIOApplicationStartupShellOptions = If(_options, DRAVOLIOApplicationStartupShellOptions.StartupDialog())
        Dim boundsPx As SKRect = ResolveShellBoundsPx(width, height, scale, current)

        If Not HasArea(boundsPx) Then
            Return SKRect.Empty
        End If

        Dim spec As DRAVOLIOPanelShellSpec = CreatePanelShellSpec(boundsPx, current)
        Dim result As DRAVOLIOApplicationPanelShellChromeResult =
        DRAVOLIOApplicationPanelShellChrome.Measure(scale, spec)

        If result Is Nothing OrElse Not result.HasContent Then
            Return SKRect.Empty
        End If

        Return ToLogicalRect(result.ContentRectPx, scale)

    End Function

    ''' <summary>
    ''' Unlike GetContentRectLogical there is no content check, so this converts BaseRectPx of
    ''' whatever result is stored, Empty included.
    ''' </summary>
    Friend Function GetBaseRectLogical(dpi As Single) As SKRect
        Dim scale As Single = NormalizeDpi(dpi)

        If _lastResult Is Nothing Then
            Return SKRect.Empty
        End If

        Return ToLogicalRect(_lastResult.BaseRectPx, scale)
    End Function

#End Region

#Region "Spec Builders"

    ''' <summary>
    ''' Blank titles and keys fall back to the same values the options use as defaults, so every
    ''' spec gets a title, a style key and a material key.
    ''' </summary>
    Private Shared Function CreatePanelShellSpec(boundsPx As SKRect, opts As DRAVOLIOApplicationStartupShellOptions) As DRAVOLIOPanelShellSpec
        Dim title As String = If(opts.Title, String.Empty).Trim()
        If title.Length = 0 Then title = "DRAVOLIO"
        Dim subtitle As String = If(opts.Subtitle, String.Empty).Trim()

        Dim surfaceStyleKey As String = If(opts.SurfaceVisualStyleKey, String.Empty).Trim()
        If surfaceStyleKey.Length = 0 Then
            surfaceStyleKey = "platform.dialog-frame"
        End If

        Dim materialKey As String = If(opts.SurfaceMaterialKey, String.Empty).Trim()
        If materialKey.Length = 0 Then
            materialKey = "auto"
        End If

        ' Copy receives the five Draw flags from the options as its trailing arguments; the other
        ' arguments are passed exactly as written.
        Dim headerSpec As DRAVOLIOPanelShellHeaderSpec =
            DRAVOLIOPanelShellHeaderSpec.Create(
                title,
                subtitle,
                opts.IconKind,
                opts.ShowIcon,
                opts.ShowCloseButton,
                opts.HeaderSize,
                opts.Density).Copy(
                        Nothing,
                        Nothing,
                        Nothing,
                        Nothing,
                        Nothing,
                        Nothing,
                        Nothing,
                        Nothing,
                        False,
                        Nothing,
                        Nothing,
                        Nothing,
                        opts.DrawSeparator,
                        opts.DrawGloss,
                        opts.DrawCrown,
                        opts.DrawSeam,
                        opts.DrawInnerRim)

        ' The bounds are already in pixels, while padding is passed on in dip as stored in the
        ' options.
        Return DRAVOLIOPanelShellSpec.Create(boundsPx).WithDensity(
            opts.Density).WithHeader(
                headerSpec).WithPadding(
                    opts.PaddingLeftDip,
                    opts.PaddingTopDip,
                    opts.PaddingRightDip,
                    opts.PaddingBottomDip).WithStrengths(opts.BorderStrength, opts.SurfaceStrength).WithSurfaceVisualStyleKey(
                        surfaceStyleKey).WithSurfaceMaterialKey(
                            materialKey).Build()
    End Function

#End Region

#Region "Geometry Helpers"

    ''' <summary>
    ''' The margin is given in logical units and scaled to pixels. Right and bottom are clamped to
    ''' the margin, so a canvas narrower than two margins yields a zero-width rect instead of an
    ''' inverted one: width 40 at scale 1.5 gives marginPx 27 and right Max(27, 13) = 27.
    ''' </summary>
    Private Shared Function ResolveShellBoundsPx(width As Integer, height As Integer, dpi As Single, opts As DRAVOLIOApplicationStartupShellOptions) As SKRect
        Dim scale As Single = NormalizeDpi(dpi)
        Dim marginPx As Single = Math.Max(0.0F, opts.ShellMarginLogical * scale)

        Return New SKRect(
            marginPx,
            marginPx,
            Math.Max(marginPx, width - marginPx),
            Math.Max(marginPx, height - marginPx))
    End Function

    ''' <summary>
    ''' The value is used as a scale multiplier. Non-positive, NaN and infinite input becomes 1, and
    ''' anything below 0.75 is raised to 0.75. Normalizing twice gives the same value, so getters
    ''' that normalize before calling ToLogicalRect are unaffected.
    ''' </summary>
    Private Shared Function NormalizeDpi(value As Single) As Single
        If value <= 0.0F OrElse
           Single.IsNaN(value) OrElse
           Single.IsInfinity(value) Then
            Return 1.0F
        End If

        Return Math.Max(0.75F, value)
    End Function

    Private Shared Function HasArea(rect As SKRect) As Boolean
        ' Needs more than one pixel in each direction, so a 1 px sliver counts as having no area.
        Return rect.Width > 1.0F AndAlso rect.Height > 1.0F
    End Function

    ''' <summary>
    ''' Divides each pixel edge by the scale: a right edge of 300 px at scale 1.5 becomes 200
    ''' logical units.
    ''' </summary>
    Private Shared Function ToLogicalRect(rectPx As SKRect, dpi As Single) As SKRect
        Dim scale As Single = NormalizeDpi(dpi)

        Return New SKRect(
            rectPx.Left / scale,
            rectPx.Top / scale,
            rectPx.Right / scale,
            rectPx.Bottom / scale)
    End Function

#End Region

End Class
End Namespace
