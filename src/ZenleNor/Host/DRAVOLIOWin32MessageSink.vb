' Hooks a control's window through NativeWindow so a supplied handler sees each message first. A
' True result consumes the message; otherwise it goes on to the window's previous procedure. The
' sink follows the control's handle: it assigns on HandleCreated, releases on HandleDestroyed and
' disposes itself when the control is disposed. After Dispose the handler is skipped and messages
' pass straight through.
Option Explicit On
Option Strict On
Option Infer Off

Imports System
Imports System.Windows.Forms
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Host
    Friend NotInheritable Class DRAVOLIOWin32MessageSink
        Inherits NativeWindow
        Implements IDisposable

        Private ReadOnly _control As Control
        ''' <summary>
        ''' Returns True when the message is fully handled and must not reach default processing.
        ''' </summary>
        Private ReadOnly _messageHandler As Func(Of Message, Boolean)
        Private _disposed As Boolean

        Friend Sub New(ByVal control As Control, ByVal messageHandler As Func(Of Message, Boolean))
            If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
            If messageHandler Is Nothing Then Throw New ArgumentNullException(NameOf(messageHandler))

            _control = control
            _messageHandler = messageHandler

            AddHandler _control.HandleCreated, AddressOf OnHandleCreated
            AddHandler _control.HandleDestroyed, AddressOf OnHandleDestroyed
            AddHandler _control.Disposed, AddressOf OnControlDisposed

            ' If the handle already exists, HandleCreated has already fired for it, so the hook is
            ' attached now.
            If _control.IsHandleCreated Then
                AssignHandle(_control.Handle)
            End If
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            If Not _disposed Then
                Dim handled As Boolean = False
                Try
                    handled = _messageHandler(m)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "WndProc")
                    ' A throwing handler counts as unhandled, so the message still reaches default
                    ' processing.
                    handled = False
                End Try

                If handled Then
                    Return
                End If
            End If

            MyBase.WndProc(m)
        End Sub

        Private Sub OnHandleCreated(ByVal sender As Object, ByVal e As EventArgs)
            If Not _disposed Then
                Try
                    AssignHandle(_control.Handle)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "OnHandleCreated")
                End Try
            End If
        End Sub

        Private Sub OnHandleDestroyed(ByVal sender As Object, ByVal e As EventArgs)
            Try
                ' ReleaseHandle restores the original window procedure; a recreated handle is
                ' hooked again by OnHandleCreated.
                ReleaseHandle()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "OnHandleDestroyed")
            End Try
        End Sub

        Private Sub OnControlDisposed(ByVal sender As Object, ByVal e As EventArgs)
            Dispose()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If

            ' The flag is set before unhooking, so a second call, for example from the Disposed
            ' event, returns at once.
            _disposed = True

            Try
                RemoveHandler _control.HandleCreated, AddressOf OnHandleCreated
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "Dispose")
            End Try

            Try
                RemoveHandler _control.HandleDestroyed, AddressOf OnHandleDestroyed
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "Dispose")
            End Try

            Try
                RemoveHandler _control.Disposed, AddressOf OnControlDisposed
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "Dispose")
            End Try

            Try
                ' Released last, after the events are unhooked, so no later HandleCreated can
                ' reassign the handle.
                ReleaseHandle()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "Dispose")
            End Try
        End Sub

    End Class
End Namespace
