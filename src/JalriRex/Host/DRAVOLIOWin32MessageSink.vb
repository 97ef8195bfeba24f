' Hooks a WinForms control's native window so a supplied callback sees each window message before
' default processing, and a True result consumes that message. The sink follows the control's
' handle: it attaches when the handle is created, including one that already exists at
' construction, releases it when the handle is destroyed, and disposes itself when the control is
' disposed. A callback that throws counts as not handled, and errors while attaching or detaching
' go to the exception silencer.
Imports System.Windows.Forms

Namespace JalriRex.Host

    Friend NotInheritable Class DRAVOLIOWin32MessageSink
        Inherits NativeWindow
        Implements IDisposable

        Private ReadOnly _control As Control
        Private ReadOnly _messageHandler As Func(Of Message, Boolean)
        Private _disposed As Boolean

        Public Sub New(control As Control, messageHandler As Func(Of Message, Boolean))
            If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
            If messageHandler Is Nothing Then Throw New ArgumentNullException(NameOf(messageHandler))
            _control = control
            _messageHandler = messageHandler
            AddHandler _control.HandleCreated, AddressOf OnHandleCreated
            AddHandler _control.HandleDestroyed, AddressOf OnHandleDestroyed
            AddHandler _control.Disposed, AddressOf OnControlDisposed
            ' The events are subscribed before this check, so a handle created later is still
            ' attached.
            If _control.IsHandleCreated Then AssignHandle(_control.Handle)
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            If Not _disposed Then
                Dim handled As Boolean = False
                Try
                    ' Message is a structure passed by value here, so changes the callback makes
                    ' to its copy do not reach m.
                    handled = _messageHandler(m)
                Catch
                    handled = False
                End Try

                If handled Then Return
            End If

            ' Runs after disposal, for unhandled messages, and when the callback threw.
            MyBase.WndProc(m)
        End Sub

        Private Sub OnHandleCreated(sender As Object, e As EventArgs)
            If _disposed Then Return

            Try
                AssignHandle(_control.Handle)
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
            End Try
        End Sub

        Private Sub OnHandleDestroyed(sender As Object, e As EventArgs)
            Try
                ReleaseHandle()
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
            End Try
        End Sub

        Private Sub OnControlDisposed(sender As Object, e As EventArgs)
            Dispose()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' Setting the flag first makes repeated calls return at once and stops WndProc from
            ' calling the handler.
            _disposed = True
            Try
                RemoveHandler _control.HandleCreated, AddressOf OnHandleCreated
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
            End Try
            Try
                RemoveHandler _control.HandleDestroyed, AddressOf OnHandleDestroyed
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
            End Try
            Try
                RemoveHandler _control.Disposed, AddressOf OnControlDisposed
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
            End Try

            ' Detaching last means messages stop routing through this object only after all event
            ' links are gone.
            Try
                ReleaseHandle()
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing)
            End Try
        End Sub
    End Class

End Namespace
