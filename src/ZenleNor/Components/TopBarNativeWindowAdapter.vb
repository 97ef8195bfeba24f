' Carries out top bar window actions on a WinForms form: starting a window drag, minimizing,
' toggling between maximized and normal, and closing. BeginDrag hands the drag to Windows through
' a title-bar mouse message, so the system moves the window itself; DragTo and EndDrag do nothing
' beyond the disposed check. Every action returns at once after Dispose, which only sets a flag.
' Exceptions from the form or native calls go to the silencer instead of reaching the caller.
Imports System.Runtime.InteropServices
Imports SkiaSharp

Namespace ZenleNor.Components

    Friend NotInheritable Class TopBarNativeWindowAdapter
        Implements IDisposable
        Implements ITopBarHostActions

        Private ReadOnly _form As Form
        Private _disposed As Boolean

        Friend Sub New(hostForm As Form)
            If hostForm Is Nothing Then
                Throw New ArgumentNullException("form")
            End If
            _form = hostForm
        End Sub

        Friend ReadOnly Property Form As Form
            Get
                Return _form
            End Get
        End Property

        Friend Shared Function ForForm(hostForm As Form) As TopBarNativeWindowAdapter
            Return New TopBarNativeWindowAdapter(hostForm)
        End Function

        ' Compatibility wrapper for older internal call sites.
        Friend Shared Function Create(hostForm As Form) As TopBarNativeWindowAdapter
            Return ForForm(hostForm)
        End Function

        Public Sub BeginDrag(screenPt As SKPoint) Implements ITopBarHostActions.BeginDrag
            If _disposed Then
                Return
            End If

            Try
                ' Capture is cleared on the form and then released natively, so no control holds
                ' the mouse press and the non-client message can start the system move loop.
                _form.Capture = False
                NativeDrag()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
            End Try
        End Sub

        Public Sub DragTo(screenPt As SKPoint) Implements ITopBarHostActions.DragTo
            If _disposed Then
                Return
            End If
        End Sub

        Public Sub EndDrag() Implements ITopBarHostActions.EndDrag
            If _disposed Then
                Return
            End If
        End Sub

        Friend Sub Minimize()
            If _disposed Then
                Return
            End If

            Try
                _form.WindowState = FormWindowState.Minimized
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
            End Try
        End Sub

        Friend Sub ToggleMaximizeRestore()
            If _disposed Then
                Return
            End If

            Try
                ' Maximized goes to Normal; Normal or Minimized both go to Maximized.
                _form.WindowState = If(_form.WindowState = FormWindowState.Maximized,
                    FormWindowState.Normal,
                    FormWindowState.Maximized)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
            End Try
        End Sub

        Friend Sub CloseWindow()
            If _disposed Then
                Return
            End If

            Try
                _form.Close()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
            End Try
        End Sub

        Private Sub NativeDrag()
            ' Sending WM_NCLBUTTONDOWN with HTCAPTION tells Windows the press landed on the title
            ' bar, so the system moves the window until the button is released.
            Const HTCAPTION As Integer = &H2
            Const WM_NCLBUTTONDOWN As Integer = &HA1

            NativeMethods.ReleaseCapture()
            ' SendMessage is synchronous, so this call returns only after the system drag has
            ' finished.
            NativeMethods.SendMessage(_form.Handle, WM_NCLBUTTONDOWN, HTCAPTION, 0)
        End Sub

        Private NotInheritable Class NativeMethods

            <DllImport("user32.dll")>
            Friend Shared Function ReleaseCapture() As Boolean
            End Function

            <DllImport("user32.dll")>
            Friend Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As Integer, lParam As Integer) As IntPtr
            End Function

        End Class

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If

            ' The form is neither closed nor disposed here; later calls on this adapter simply
            ' stop acting on it.
            _disposed = True
        End Sub

    End Class

End Namespace
