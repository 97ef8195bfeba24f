' Ties the DWM shadow to one form's lifetime by reapplying it on the form's events. Attach
' subscribes to handle creation, Shown and FormClosed and applies at once if a handle already
' exists. Closing the form disposes the host, which detaches it for good. Apply copies the host's
' own settings into DRAVOLIODwmShadow's shared state before each call.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIODwmShadowHost
        Implements IDisposable

        Private ReadOnly _form As Form

        ''' <summary>
        ''' The default here is PopupSafe, unlike the shared DRAVOLIODwmShadow.Mode, which defaults
        ''' to SystemDwm.
        ''' </summary>
        Friend Property Mode As DRAVOLIODwmShadow.ShadowMode = DRAVOLIODwmShadow.ShadowMode.PopupSafe
        Friend Property ApplyDelayMs As Integer = 0
        Friend Property UsePulseFix As Boolean = False

        Private _attached As Boolean
        Private _disposed As Boolean

        Friend Sub New(owner As Form)
            If owner Is Nothing Then
                Throw New ArgumentNullException(NameOf(owner))
            End If

            _form = owner
        End Sub

        Friend ReadOnly Property Owner As Form
            Get
                Return _form
            End Get
        End Property

        Friend ReadOnly Property IsAttached As Boolean
            Get
                Return _attached AndAlso Not _disposed
            End Get
        End Property

        ''' <summary>
        ''' Repeated calls are no-ops. The immediate Apply covers a form whose HandleCreated event
        ''' already fired before the handlers were added.
        ''' </summary>
        Friend Sub Attach()
            If _disposed OrElse _attached Then Return

            _attached = True

            AddHandler _form.HandleCreated, AddressOf OnHandleCreated
            AddHandler _form.Shown, AddressOf OnShown
            AddHandler _form.FormClosed, AddressOf OnFormClosed

            If _form.IsHandleCreated AndAlso Not _form.IsDisposed Then

                Apply()

            End If

        End Sub

        ''' <summary>
        ''' After Detach, Attach can subscribe again unless the host has been disposed.
        ''' </summary>
        Friend Sub Detach()
            If Not _attached Then Return

            _attached = False

            Try
                RemoveHandler _form.HandleCreated, AddressOf OnHandleCreated
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
            End Try

            Try
                RemoveHandler _form.Shown, AddressOf OnShown
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
            End Try

            Try
                RemoveHandler _form.FormClosed, AddressOf OnFormClosed
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
            End Try


        End Sub

        ''' <summary>
        ''' The host's settings are copied into DRAVOLIODwmShadow's shared state before Enable, so they
        ''' stay in effect for other callers.
        ''' </summary>
        Friend Sub Apply()
            ' Calls the handle overload directly, so the copied delay does not postpone this
            ' apply. It only affects later Enable(form) calls.
            If _disposed OrElse _form Is Nothing OrElse _form.IsDisposed OrElse Not _form.IsHandleCreated Then Return

            Try

                DRAVOLIODwmShadow.ApplyDelayMs = Math.Max(0, ApplyDelayMs)
                DRAVOLIODwmShadow.UsePulseFix = UsePulseFix
                DRAVOLIODwmShadow.Enable(_form.Handle, Mode)

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
            End Try

        End Sub

        Private Sub OnHandleCreated(sender As Object, e As EventArgs)

            Apply()

        End Sub

        Private Sub OnShown(sender As Object, e As EventArgs)

            Apply()

        End Sub

        ''' <summary>
        ''' Closing disposes the host, so it cannot be attached again afterward.
        ''' </summary>
        Private Sub OnFormClosed(sender As Object, e As FormClosedEventArgs)

            Dispose()

        End Sub

        ''' <summary>
        ''' _disposed is set before Detach, so any Apply reached during teardown returns early.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose

            If _disposed Then Exit Sub
            _disposed = True
            Detach()

        End Sub

    End Class

End Namespace
