' Turns top-bar requests into actions on one WinForms Form: dragging, minimizing, toggling
' maximize and restore, and closing. Dragging is handed to the system through user32 calls, so
' only BeginDrag does any work and the move and end callbacks stay empty. Every action first
' checks the disposed flag and does nothing after Dispose. Any exception the form throws is passed
' to the exception silencer instead of propagating to the caller.
Imports System.Runtime.InteropServices
Imports SkiaSharp
Imports JalriRex.Diagnostics

Namespace JalriRex.Components

    Friend NotInheritable Class TopBarNativeWindowAdapter
        Implements IDisposable
        Implements ITopBarHostActions

        Private ReadOnly _form As Form
        Private _disposed As Boolean

        ''' <summary>
        ''' Rejects a null form, so every later action can use _form without checking it.
        ''' </summary>
        Public Sub New(form As Form)
            If form Is Nothing Then
                Throw New ArgumentNullException(NameOf(form))
            End If
            _form = form
        End Sub

        Public ReadOnly Property Form As Form
            Get
                Return _form
            End Get
        End Property

        ''' <summary>
        ''' ForForm and Create both build a new adapter each time; neither caches one per form.
        ''' </summary>
        Public Shared Function ForForm(form As Form) As TopBarNativeWindowAdapter
            Return New TopBarNativeWindowAdapter(form)
        End Function

        Public Shared Function Create(form As Form) As TopBarNativeWindowAdapter
            Return ForForm(form)
        End Function

        ''' <summary>
        ''' Clears the form's own capture before the native call, so the drag the system runs
        ''' receives the mouse.
        ''' </summary>
        Public Sub BeginDrag(screenPt As SKPoint) Implements ITopBarHostActions.BeginDrag
            If _disposed Then Return

            Try
                _form.Capture = False
                NativeDrag()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "BeginDrag",
                                             "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarNativeWindowAdapter.vb",
                                             54)
            End Try
        End Sub

        Public Sub DragTo(screenPt As SKPoint) Implements ITopBarHostActions.DragTo
            If _disposed Then Return

            ' Native path owns drag; no per-move work needed.
        End Sub

        Public Sub EndDrag() Implements ITopBarHostActions.EndDrag
            If _disposed Then Return

            ' Native path has no internal drag state to reset.
        End Sub

        Public Sub Minimize()
            If _disposed Then Return

            Try
                _form.WindowState = FormWindowState.Minimized
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Minimize",
                                             "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarNativeWindowAdapter.vb",
                                             73)
            End Try
        End Sub

        ''' <summary>
        ''' Maximized goes to Normal; any other state, including Minimized, goes to Maximized.
        ''' </summary>
        Public Sub ToggleMaximizeRestore()
            If _disposed Then Return

            Try
                _form.WindowState =
                    If(_form.WindowState = FormWindowState.Maximized, FormWindowState.Normal, FormWindowState.Maximized)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "ToggleMaximizeRestore",
                                             "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarNativeWindowAdapter.vb",
                                             86)
            End Try
        End Sub

        Public Sub CloseWindow()
            If _disposed Then Return

            Try
                _form.Close()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "CloseWindow",
                                             "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarNativeWindowAdapter.vb",
                                             95)
            End Try
        End Sub

        ''' <summary>
        ''' ReleaseCapture must run first so that no window still holds the mouse when the message
        ''' reaches the form's handle.
        ''' </summary>
        Private Sub NativeDrag()
            NativeMethods.ReleaseCapture()
            NativeMethods.SendMessage(_form.Handle, &HA1, 2, 0)
        End Sub

        ''' <summary>
        ''' Only sets the flag and leaves the form open and undisposed, because the adapter never
        ''' owns the form.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Not _disposed Then
                _disposed = True
            End If
        End Sub

        Private NotInheritable Class NativeMethods
            <DllImport("user32.dll", EntryPoint:="ReleaseCapture")>
            Public Shared Function ReleaseCapture() As Boolean
            End Function

            <DllImport("user32.dll", EntryPoint:="SendMessage")>
            Public Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As Integer, lParam As Integer) _
            As IntPtr
            End Function

        End Class

    End Class

End Namespace
