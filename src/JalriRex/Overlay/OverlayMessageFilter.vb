Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms
Imports SkiaSharp

Namespace JalriRex.Overlay
    ''' <summary>
    ''' Application-wide filter that, while an interactive overlay is shown, hands mouse-button
    ''' presses on windows other than the host to the overlay service.
    ''' </summary>
    Friend NotInheritable Class OverlayMessageFilter
        Implements IMessageFilter, IDisposable

        Private ReadOnly _hostWindow As IWin32Window
        Private ReadOnly _overlay As OverlayService
        Private ReadOnly _toSurfacePx As Func(Of Integer, Integer, Boolean, SKPoint)

        Private _disposed As Boolean

        Private Const WM_LBUTTONDOWN As Integer = &H201
        Private Const WM_RBUTTONDOWN As Integer = &H204
        Private Const WM_MBUTTONDOWN As Integer = &H207

        Public Sub New(hostWindow As IWin32Window, overlay As OverlayService, toSurfacePx As Func(Of Integer, Integer, Boolean, SKPoint))
            If hostWindow Is Nothing Then Throw New ArgumentNullException(NameOf(hostWindow))
            If overlay Is Nothing Then Throw New ArgumentNullException(NameOf(overlay))
            If toSurfacePx Is Nothing Then Throw New ArgumentNullException(NameOf(toSurfacePx))

            _hostWindow = hostWindow
            _overlay = overlay
            _toSurfacePx = toSurfacePx
        End Sub

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            ' Returning False lets the message go on to its window; only a True from the overlay
            ' service consumes it.
            If _disposed Then Return False
            If _overlay Is Nothing OrElse Not _overlay.HasInteractiveOverlay Then Return False

            Select Case m.Msg
                Case WM_LBUTTONDOWN, WM_RBUTTONDOWN, WM_MBUTTONDOWN
                    Return HandlePointerDownMessage(m)
                Case Else
                    Return False
            End Select
        End Function

        Private Function HandlePointerDownMessage(m As Message) As Boolean
            If _disposed Then Return False
            If _overlay Is Nothing OrElse Not _overlay.HasInteractiveOverlay Then Return False

            ' Serviro solo come salvagente contro input fuori superficie.
            If IsHostMessage(m) Then Return False

            Dim buttons As MouseButtons = ResolveButton(m.Msg)

            Dim sp As Point
            Try
                ' Reads screen coordinates when the filter runs, not from the message's lParam,
                ' which is relative to whichever window received it.
                sp = Cursor.Position
            Catch
                Return False
            End Try

            Dim surface As SKPoint
            Try
                surface = _toSurfacePx(sp.X, sp.Y, True)
            Catch
                ' A failed conversion still reports the press, with NaN coordinates, instead of
                ' dropping it.
                surface = New SKPoint(Single.NaN, Single.NaN)
            End Try

            Try
                Return _overlay.PointerDownOutside(surface, buttons)
            Catch
                ' If the overlay service throws, the press is consumed so it does not reach the
                ' clicked window.
                Return True
            End Try
        End Function

        Private Function IsHostMessage(m As Message) As Boolean
            Try
                ' Intercetto solo eventi reali del host.
                Return m.HWnd = _hostWindow.Handle
            Catch
                ' If the host handle cannot be read, the message is not treated as the host's and
                ' goes on to the overlay.
                Return False
            End Try
        End Function

        Private Shared Function ResolveButton(msg As Integer) As MouseButtons
            Select Case msg
                Case WM_RBUTTONDOWN
                    Return MouseButtons.Right
                Case WM_MBUTTONDOWN
                    Return MouseButtons.Middle
                Case Else
                    ' Only the three button-down messages reach here, so this branch means
                    ' WM_LBUTTONDOWN.
                    Return MouseButtons.Left
            End Select
        End Function

        Private Shared Sub GetXYFromLParam(lParam As IntPtr, ByRef x As Integer, ByRef y As Integer)
            x = 0
            y = 0

            Try
                If lParam = IntPtr.Zero Then Return

                Dim value As Long = lParam.ToInt64()

                Dim rawX As Integer = CInt(value And &HFFFFL)
                Dim rawY As Integer = CInt((value >> 16) And &HFFFFL)

                ' Both words are signed 16-bit values, e.g. 0xFFF6 becomes -10.
                If rawX >= &H8000 Then rawX -= &H10000
                If rawY >= &H8000 Then rawY -= &H10000

                x = rawX
                y = rawY
            Catch
                x = 0
                y = 0
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Only stops handling; the filter stays registered until removed with
            ' Application.RemoveMessageFilter.
            _disposed = True
        End Sub
    End Class
End Namespace
