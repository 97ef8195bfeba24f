#Region "Header"
' ============================================================
' ZenleNor — MI (Framework)
' File: src/ZenleNor/Bindings/DRAVOLIOControlBinderBase.vb
' ------------------------------------------------------------
' Contract:
'   - Internal binder base for DRAVOLIO
'       * Bridges public DRAVOLIO properties and/or events to internal Control logic
'       * Hosts control lifetime, attach/detach, and invalidation
'       * One binder instance per public control
'   - Runtime notes:
'       * Keep this base binder minimal and contract-only
'       * Concrete binders MUST inherit from this base
'       * Instance-level only; no global state
' ============================================================
#End Region

Option Strict On
Option Explicit On
Option Infer Off

Imports ZenleNor.Controls.DRAVOLIOControlBase
Imports ZenleNor.Diagnostics
Imports ZenleNor.Performance
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Bindings

    ''' <summary>
    ''' Holds one control, the theme host it is attached to and the invalidation callback. A derived
    ''' binder must call SetControl before AttachTo. Detach keeps the control so it can be attached
    ''' again, while Dispose releases everything for good.
    ''' </summary>
    Friend MustInherit Class DRAVOLIOControlBinderBase
        Implements IDisposable

        Private _control As Controls.DRAVOLIOControlBase
        Private _host As ThemeHost
        Private _invalidateVisual As Action
        ''' <summary>
        ''' Once set by Dispose it is never cleared, so AttachTo, SetControl and InvalidateVisual
        ''' stay unusable afterwards.
        ''' </summary>
        Private _disposed As Boolean

        Protected Sub New()
        End Sub

        Friend ReadOnly Property Control As Controls.DRAVOLIOControlBase
            Get
                Return _control
            End Get
        End Property

        Protected ReadOnly Property Host As ThemeHost
            Get
                Return _host
            End Get
        End Property

        ''' <summary>
        ''' True only between a successful AttachTo and the next Detach or Dispose, because those
        ''' are the only places that set or clear _host.
        ''' </summary>
        Protected ReadOnly Property IsAttached As Boolean
            Get
                Return _host IsNot Nothing AndAlso _control IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Needs SetControl to have run first, otherwise it throws InvalidOperationException. A
        ''' repeat call with the same host and the same callback instance does nothing. A different
        ''' host or callback first detaches, then attaches the control to the new pair.
        ''' </summary>
        Friend Sub AttachTo(host As ThemeHost, invalidateVisual As Action)
            If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOControlBinderBase))
            If host Is Nothing Then Throw New ArgumentNullException(NameOf(host))
            If invalidateVisual Is Nothing Then Throw New ArgumentNullException(NameOf(invalidateVisual))

            If _control Is Nothing Then
                Throw New InvalidOperationException("Control not initialized.")
            End If

            If _host IsNot Nothing Then
                If ReferenceEquals(_host, host) AndAlso ReferenceEquals(_invalidateVisual, invalidateVisual) Then
                    Return
                End If

                ' Detaching first stops the control from staying hooked to the old host before it
                ' is attached to the new one.
                Detach()
            End If

            _host = host
            _invalidateVisual = invalidateVisual

            _control.Attach(host, invalidateVisual)
        End Sub

        ''' <summary>
        ''' Any exception from the control's own Detach is swallowed, so the host and callback are
        ''' always cleared. The control reference survives, so a later AttachTo can rebind it.
        ''' </summary>
        Friend Sub Detach()
            If _control IsNot Nothing Then
                Try
                    _control.Detach()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
                End Try
            End If

            _host = Nothing
            _invalidateVisual = Nothing
        End Sub

        ''' <summary>
        ''' Passing the same instance again is accepted. Passing a different one after a control is
        ''' set throws, so one binder owns at most one control.
        ''' </summary>
        Protected Sub SetControl(ctrl As Controls.DRAVOLIOControlBase)
            If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOControlBinderBase))
            If ctrl Is Nothing Then Throw New ArgumentNullException(NameOf(ctrl))

            If _control IsNot Nothing AndAlso Not ReferenceEquals(_control, ctrl) Then
                Throw New InvalidOperationException("Control is already initialized.")
            End If

            _control = ctrl
        End Sub

        ''' <summary>
        ''' Before SetControl, the getter returns SKRect.Empty and the setter silently ignores the
        ''' value. The same no-op pattern applies to Visible and Enabled.
        ''' </summary>
        Friend Property Bounds As SKRect
            Get
                If _control Is Nothing Then Return SKRect.Empty
                Return _control.BoundsLogical
            End Get
            Set(value As SKRect)
                If _control Is Nothing Then Return
                _control.SetLocalLayoutBoundsInternal(value)
            End Set
        End Property

        Friend Property Visible As Boolean
            Get
                If _control Is Nothing Then Return False
                Return _control.Visible
            End Get
            Set(value As Boolean)
                If _control Is Nothing Then Return
                _control.Visible = value
            End Set
        End Property

        Friend Property Enabled As Boolean
            Get
                If _control Is Nothing Then Return False
                Return _control.Enabled
            End Get
            Set(value As Boolean)
                If _control Is Nothing Then Return
                _control.Enabled = value
            End Set
        End Property

        ''' <summary>
        ''' Does nothing once disposed or while detached. The invalidation is recorded with the
        ''' performance system before the callback runs, so it is counted even if the callback
        ''' throws, and that exception is swallowed.
        ''' </summary>
        Protected Sub InvalidateVisual()
            If _disposed OrElse _invalidateVisual Is Nothing Then Return

            DRAVOLIOPerformanceSystem.RecordConsumerInvalidation(
                DRAVOLIOPerformanceConsumerKind.Control,
                "DRAVOLIOControlBinderBase.InvalidateVisual")

            Try
                _invalidateVisual.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Safe to call twice thanks to _disposed. The control's Detach and Dispose each sit in
        ''' their own Try, so a failing Detach still lets Dispose run. Clearing all three fields
        ''' afterwards leaves IsAttached false.
        ''' </summary>
        Public Overridable Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            If _control IsNot Nothing Then
                Try
                    _control.Detach()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
                End Try

                Try
                    _control.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
                End Try
            End If

            _host = Nothing
            _invalidateVisual = Nothing
            _control = Nothing
        End Sub


    End Class

End Namespace
