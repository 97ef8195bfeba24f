' Adapts a JalriRex.Controls.ControlsLayer so it can be shown as float content. It reports a name
' and input policy, draws the layer into the float's pixel rectangle, and forwards routed pointer,
' keyboard, text and IME input to the layer. Before each render, the float's pixel bounds are
' converted to logical units with the context's Dpi and assigned to every root control, so roots
' lay out against the current float rectangle. Repaint requests from the layer pass through
' RequestInvalidate to the supplied action. After Dispose, every input and render entry point does
' nothing and returns False where a result is expected.
Imports SkiaSharp
Imports System.Windows.Forms
Imports JalriRex.Theming

Namespace JalriRex.FloatRuntime
Friend NotInheritable Class DRAVOLIOFloatControlsContent
    Implements IMASFloatContent
    Implements IMASFloatInputPolicy
    Implements IMASFloatRenderableContent
    Implements IMASFloatRoutedInputContent
    Implements IDisposable

    Private ReadOnly _layer As JalriRex.Controls.ControlsLayer
    Private ReadOnly _name As String
    Private ReadOnly _invalidate As Action
    Private ReadOnly _themeHost As JalriRex.Theming.ThemeHost

    Private _session As IMASFloatSession
    Private _disposed As Boolean

    ''' <summary>
    ''' Only themeHost is required. A null name becomes an empty string, and a null invalidate
    ''' action is accepted, in which case RequestInvalidate drops the layer's repaint requests. The
    ''' layer gets RequestInvalidate as its callback before SetHost runs, so any invalidation raised
    ''' while the host is attached already goes through the disposed and null checks.
    ''' </summary>
    Friend Sub New(name As String, themeHost As JalriRex.Theming.ThemeHost, invalidate As Action)

        If themeHost Is Nothing Then
            Throw New ArgumentNullException(NameOf(themeHost))
        End If

        _name = If(name, String.Empty)
        _themeHost = themeHost
        _invalidate = invalidate
        _layer = New JalriRex.Controls.ControlsLayer(AddressOf Me.RequestInvalidate)
        _layer.SetHost(_themeHost)

    End Sub


    Friend ReadOnly Property Layer As JalriRex.Controls.ControlsLayer
        Get
            Return _layer
        End Get
    End Property

    Public ReadOnly Property Name As String Implements IMASFloatContent.Name
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property Session As IMASFloatSession
        Get
            Return _session
        End Get
    End Property

    ''' <summary>
    ''' Defaults are pointer and keyboard input on and text input off, with CloseOnOutsidePointer,
    ''' SwallowOutsidePointer and CloseOnEscape all True. Each can be changed per instance.
    ''' </summary>
    Public Property AcceptsPointerInput As Boolean = True Implements IMASFloatInputPolicy.AcceptsPointerInput

    Public Property AcceptsKeyboardInput As Boolean = True Implements IMASFloatInputPolicy.AcceptsKeyboardInput

    Public Property AcceptsTextInput As Boolean = False Implements IMASFloatInputPolicy.AcceptsTextInput

    Public Property CloseOnOutsidePointer As Boolean = True Implements IMASFloatInputPolicy.CloseOnOutsidePointer

    Public Property SwallowOutsidePointer As Boolean = True Implements IMASFloatInputPolicy.SwallowOutsidePointer

    Public Property CloseOnEscape As Boolean = True Implements IMASFloatInputPolicy.CloseOnEscape

    ''' <summary>
    ''' The disposed check comes before the null check, so after Dispose even Add(Nothing) returns
    ''' quietly instead of throwing.
    ''' </summary>
    Public Sub Add(root As JalriRex.Controls.ControlsBase)

        If _disposed Then
            Return
        End If

        If root Is Nothing Then
            Throw New ArgumentNullException(NameOf(root))
        End If

        _layer.Add(root)

    End Sub

    ''' <summary>
    ''' A second call replaces the stored session without telling the previous one. After Dispose
    ''' the call is ignored.
    ''' </summary>
    Public Sub AttachSession(session As IMASFloatSession) Implements IMASFloatContent.AttachSession

        If _disposed Then
            Return
        End If

        If session Is Nothing Then
            Throw New ArgumentNullException(NameOf(session))
        End If

        _session = session

    End Sub

    ''' <summary>
    ''' There is no disposed check here; the method only clears the stored session reference.
    ''' </summary>
    Public Sub DetachSession() Implements IMASFloatContent.DetachSession
        _session = Nothing
    End Sub

    Public Sub RenderFloat(canvas As SkiaSharp.SKCanvas,
                           ctx As ThemeContext,
                           boundsPx As SKRect) Implements IMASFloatRenderableContent.RenderFloat

        If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then
            Return
        End If

        ' Bounds are assigned to the roots before drawing, so a float that was moved or resized is
        ' laid out at its new size in the same render.
        Me.UpdateRootBoundsLogical(ctx, boundsPx)
        _layer.Render(canvas, ctx)

    End Sub

    Public Function HitTestFloat(ctx As ThemeContext,
                                 boundsPx As SKRect,
                                 ptPx As SKPoint) As Boolean Implements IMASFloatRoutedInputContent.HitTestFloat

        If _disposed Then
            Return False
        End If

        If ctx Is Nothing Then
            Return False
        End If

        ' Only the float rectangle is tested, not the controls inside it. Any point within
        ' boundsPx counts as a hit, even over empty space.
        Return boundsPx.Contains(ptPx.X, ptPx.Y)

    End Function

    Public Sub PointerMoveFloat(ctx As ThemeContext,
                                ptPx As SKPoint) Implements IMASFloatRoutedInputContent.PointerMoveFloat

        If _disposed OrElse ctx Is Nothing Then
            Return
        End If

        _layer.MouseMoveSurface(ctx, ptPx)

    End Sub

    Public Function PointerDownFloat(ctx As ThemeContext,
                                     ptPx As SKPoint,
                                     button As MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerDownFloat

        If _disposed Then
            Return False
        End If

        If ctx Is Nothing Then
            Return False
        End If

        ' The MouseButtons value is passed to the layer as its integer value. True is returned
        ' whenever the event reaches the layer, whatever the layer did with it.
        _layer.MouseDownSurface(ctx, ptPx, CInt(button))

        Return True

    End Function

    Public Function PointerUpFloat(ctx As ThemeContext,
                                   ptPx As SKPoint,
                                   button As MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerUpFloat

        If _disposed Then
            Return False
        End If

        If ctx Is Nothing Then
            Return False
        End If

        _layer.MouseUpSurface(ctx, ptPx, CInt(button))

        Return True

    End Function

    Public Function PointerWheelFloat(ctx As ThemeContext,
                                      ptPx As SKPoint,
                                      delta As Integer) As Boolean Implements IMASFloatRoutedInputContent.PointerWheelFloat

        If _disposed Then
            Return False
        End If

        If ctx Is Nothing Then
            Return False
        End If

        _layer.MouseWheelSurface(ctx, ptPx, delta)

        Return True

    End Function

    Public Function KeyDownFloat(ctx As ThemeContext,
                                 keyCode As Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyDownFloat

        If _disposed Then
            Return False
        End If

        If ctx Is Nothing Then
            Return False
        End If

        ' Unlike pointer events, key results come from the layer, so a key the layer does not
        ' handle is reported back as its False.
        Return _layer.KeyDown(ctx, keyCode)

    End Function

    Public Function KeyUpFloat(ctx As ThemeContext,
                               keyCode As Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyUpFloat

        If _disposed Then
            Return False
        End If

        If ctx Is Nothing Then
            Return False
        End If

        Return _layer.KeyUp(ctx, keyCode)

    End Function

    Public Function TextInputFloat(ctx As ThemeContext,
                                   text As String) As Boolean Implements IMASFloatRoutedInputContent.TextInputFloat

        If _disposed Then
            Return False
        End If

        If ctx Is Nothing Then
            Return False
        End If

        ' Null or empty text returns False before the layer is reached.
        If String.IsNullOrEmpty(text) Then
            Return False
        End If

        Return _layer.TextInput(ctx, text)

    End Function

    Public Function Win32ImeMessageFloat(ctx As ThemeContext,
                                         hwnd As IntPtr,
                                         message As Integer,
                                         wParam As IntPtr,
                                         lParam As IntPtr) As Boolean Implements IMASFloatRoutedInputContent.Win32ImeMessageFloat

        If _disposed Then
            Return False
        End If

        If ctx Is Nothing Then
            Return False
        End If

        Return _layer.Win32ImeMessage(ctx,
                                      hwnd,
                                      message,
                                      wParam,
                                      lParam)

    End Function

    Private Sub UpdateRootBoundsLogical(ctx As ThemeContext,
                                        boundsPx As SKRect)

        If ctx Is Nothing Then
            Return
        End If

        ' Dpi is used as the pixels-per-logical-unit factor. Zero, negative, NaN or infinite
        ' values fall back to 1, so the divisions below never divide by zero or NaN. For example,
        ' a Dpi of 1.5 and boundsPx (30, 60, 330, 360) give logical bounds (20, 40, 220, 240).
        Dim scale = ctx.Dpi
        If scale <= 0! OrElse Single.IsNaN(scale) OrElse Single.IsInfinity(scale) Then
            scale = 1.0!
        End If

        Dim boundsLogical As New SKRect(
            boundsPx.Left / scale,
            boundsPx.Top / scale,
            boundsPx.Right / scale,
            boundsPx.Bottom / scale)

        ' Every non-null root receives the same rectangle, so each root spans the whole float.
        Dim roots = _layer.GetSnapshot()

        For Each root In roots
            If root Is Nothing Then
                Continue For
            End If

            ' Roots already within 0.001 logical units on every edge are skipped, so their
            ' BoundsLogical setter does not run on each render when nothing moved.
            If SameRectLogical(root.BoundsLogical, boundsLogical) Then
                Continue For
            End If

            root.BoundsLogical = boundsLogical
        Next

    End Sub

    Private Shared Function SameRectLogical(left As SKRect, right As SKRect) As Boolean

        Return Math.Abs(left.Left - right.Left) <= 0.001! AndAlso
               Math.Abs(left.Top - right.Top) <= 0.001! AndAlso
               Math.Abs(left.Right - right.Right) <= 0.001! AndAlso
               Math.Abs(left.Bottom - right.Bottom) <= 0.001!

    End Function

    ''' <summary>
    ''' This is the layer's repaint callback. It does nothing after Dispose or when no action was
    ''' supplied. Any exception from the action is caught and passed to
    ''' DRAVOLIOExceptionSilencer.Swallow.
    ''' </summary>
    Private Sub RequestInvalidate()

        If _disposed OrElse _invalidate Is Nothing Then
            Return
        End If

        Try
            _invalidate()
        Catch ex As Exception
            Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex)
        End Try

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose

        If _disposed Then
            Return
        End If

        ' The flag is set before the layer is disposed, so any invalidation the layer raises while
        ' tearing down is dropped by RequestInvalidate. A second Dispose returns at the check
        ' above.
        _disposed = True
        _session = Nothing

        Try
            _layer.Dispose()
        Catch ex As Exception
            Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex)
        End Try

    End Sub


End Class
End Namespace
