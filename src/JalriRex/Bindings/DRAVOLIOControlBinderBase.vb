' Wraps one ControlsBase instance and ties it to a ThemeHost and a redraw callback. A derived
' class must call SetControl before anyone calls AttachTo. AttachTo passes the host and callback
' on to the control, and it re-attaches when either one changes. Bounds, Visible and Enabled read
' and write the control directly, and return empty or False while no control is set. Detach and
' Dispose send any exception from the control to the exception silencer so that teardown keeps
' going. Dispose also disposes the control and clears every reference.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp
Imports JalriRex.Theming
Imports JalriRex.Controls
Imports JalriRex.Diagnostics

Namespace JalriRex.Bindings
    Friend MustInherit Class DRAVOLIOControlBinderBase
        Implements IDisposable

        Private _control As ControlsBase
        Private _host As ThemeHost
        ''' <summary>
        ''' Callback received in AttachTo and cleared by Detach, so InvalidateVisual does nothing
        ''' while detached.
        ''' </summary>
        Private _invalidateVisual As Action
        ''' <summary>
        ''' Set once by Dispose, after which AttachTo and SetControl throw and InvalidateVisual
        ''' returns early.
        ''' </summary>
        Private _disposed As Boolean

        Protected Sub New()
        End Sub

        Public ReadOnly Property Control As ControlsBase
            Get
                Return _control
            End Get
        End Property

        Protected ReadOnly Property Host As ThemeHost
            Get
                Return _host
            End Get
        End Property

        Protected ReadOnly Property IsAttached As Boolean
            Get
                ' Dispose clears both fields, so this reads False after disposal as well as before
                ' the first AttachTo.
                Return (_host IsNot Nothing AndAlso _control IsNot Nothing)
            End Get
        End Property

        Public Sub AttachTo(ByVal host As ThemeHost, ByVal invalidateVisual As Action)
            If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOControlBinderBase))
            If host Is Nothing Then Throw New ArgumentNullException(NameOf(host))
            If invalidateVisual Is Nothing Then Throw New ArgumentNullException(NameOf(invalidateVisual))
            ' SetControl must already have run, because attaching is delegated entirely to the
            ' control.
            If _control Is Nothing Then Throw New InvalidOperationException("Control not initialized.")

            ' Allow re-attach if host changes or invalidate delegate changes.
            If _host IsNot Nothing Then
                ' The same host and the same delegate instance make the call a no-op. A new
                ' delegate that wraps the same method is a different reference, so it triggers a
                ' full detach and re-attach.
                If ReferenceEquals(_host, host) AndAlso ReferenceEquals(_invalidateVisual, invalidateVisual) Then
                    Return
                End If

                ' The control is detached from the old host before it is attached to the new one,
                ' so it never holds both.
                Detach()
            End If

            _host = host
            _invalidateVisual = invalidateVisual

            _control.Attach(host, invalidateVisual)
        End Sub

        ''' <summary>
        ''' Has no disposed check and keeps _control, so it can be called repeatedly, and a later
        ''' AttachTo can re-attach the same control.
        ''' </summary>
        Public Sub Detach()
            If _control IsNot Nothing Then
                Try
                    _control.Detach()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Detach", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Framework\Bindings\DRAVOLIOControlBinderBase.vb", 72)
                End Try
            End If

            _host = Nothing
            _invalidateVisual = Nothing
        End Sub

        Protected Sub SetControl(ByVal ctrl As ControlsBase)
            If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOControlBinderBase))
            If ctrl Is Nothing Then Throw New ArgumentNullException(NameOf(ctrl))
            ' Passing the same instance again is accepted, while a different one throws, so a
            ' binder owns exactly one control for its lifetime.
            If _control IsNot Nothing AndAlso Not ReferenceEquals(_control, ctrl) Then
                Throw New InvalidOperationException("Control is already initialized.")
            End If

            _control = ctrl
        End Sub

        Public Property Bounds As SKRect
            Get
                ' With no control set, the getter yields SKRect.Empty and the setter silently
                ' drops the value, which matches Visible and Enabled below.
                If _control Is Nothing Then Return SKRect.Empty
                Return _control.BoundsLogical
            End Get
            Set(ByVal value As SKRect)
                If _control IsNot Nothing Then _control.BoundsLogical = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                If _control Is Nothing Then Return False
                Return _control.Visible
            End Get
            Set(ByVal value As Boolean)
                If _control IsNot Nothing Then _control.Visible = value
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                If _control Is Nothing Then Return False
                Return _control.Enabled
            End Get
            Set(ByVal value As Boolean)
                If _control IsNot Nothing Then _control.Enabled = value
            End Set
        End Property

        Protected Sub InvalidateVisual()
            If _disposed Then Return
            ' Copied to a local so that a Detach that clears the field between the null check and
            ' Invoke cannot cause a null call.
            Dim cb As Action = _invalidateVisual
            If cb Is Nothing Then Return
            Try
                cb.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "InvalidateVisual", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Framework\Bindings\DRAVOLIOControlBinderBase.vb", 143)
            End Try
        End Sub

        ''' <summary>
        ''' The control is detached first and then disposed, each step in its own Try, so a failing
        ''' Detach still lets Dispose run. The fields are cleared only after both steps.
        ''' </summary>
        Public Overridable Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            If _control IsNot Nothing Then
                Try
                    _control.Detach()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Framework\Bindings\DRAVOLIOControlBinderBase.vb", 159)
                End Try

                Try
                    _control.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Framework\Bindings\DRAVOLIOControlBinderBase.vb", 165)
                End Try
            End If

            _host = Nothing
            _invalidateVisual = Nothing
            _control = Nothing
        End Sub
    End Class
End Namespace
