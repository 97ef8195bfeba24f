' Owns the shadow state shared by both chrome facades for one form. The DwmShadowHost is created
' lazily on the first UseSoftShadow call, reconfigured and attached on each later call, and
' released by Clear. After Clear a fresh host is built when UseSoftShadow is next called. Dispose
' marks the controller disposed and then clears it. After that only UseSoftShadow throws, while
' Apply and Clear quietly do nothing.
Imports System.Windows.Forms
Imports JalriRex.Components

Namespace JalriRex.Application

    Friend NotInheritable Class DRAVOLIOWindowChromeController
        Implements IDisposable

        Private ReadOnly _owner As Form
        ''' <summary>
        ''' The name placed in ObjectDisposedException, so that the exception identifies the facade
        ''' the caller used.
        ''' </summary>
        Private ReadOnly _disposedOwnerName As String
        ''' <summary>
        ''' Nothing until the first UseSoftShadow call and again after Clear; HasShadow reads False
        ''' in both states.
        ''' </summary>
        Private _shadowHost As Components.DwmShadowHost
        Private _disposed As Boolean

        Friend Sub New(owner As Form, disposedOwnerName As String)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            _owner = owner
            ' A null or whitespace name falls back to this class's own name.
            _disposedOwnerName = If(String.IsNullOrWhiteSpace(disposedOwnerName),
                                    "DRAVOLIOWindowChromeController",
                                    disposedOwnerName)
        End Sub

        Friend ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Friend ReadOnly Property HasShadow As Boolean
            Get
                Return _shadowHost IsNot Nothing AndAlso _shadowHost.IsAttached
            End Get
        End Property

        Friend Sub UseSoftShadow(options As DRAVOLIOWindowChromeOptions)
            ThrowIfDisposed()

            ' Nothing means the SoftRounded preset.
            Dim resolvedOptions As DRAVOLIOWindowChromeOptions = If(options, DRAVOLIOWindowChromeOptions.SoftRounded())
            EnsureShadowHost()
            _shadowHost.Mode = ToInternalShadowMode(resolvedOptions.ShadowMode)
            ' A negative delay is clamped; for example, -50 becomes 0.
            _shadowHost.ApplyDelayMs = Math.Max(0, resolvedOptions.ApplyDelayMs)
            _shadowHost.UsePulseFix = resolvedOptions.UsePulseFix
            ' Called on every request, so that changed settings are attached to the same reused
            ' host.
            _shadowHost.Attach()
        End Sub

        Friend Sub Apply()
            If _disposed OrElse _shadowHost Is Nothing Then Return
            _shadowHost.Apply()
        End Sub

        ''' <summary>
        ''' Does not check _disposed, because Dispose relies on it to release the host.
        ''' </summary>
        Friend Sub Clear()
            If _shadowHost Is Nothing Then Return

            Try
                _shadowHost.Dispose()
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Clear))
            Finally
                ' The reference is cleared even if the host's Dispose throws, so no half-disposed
                ' host is reused.
                _shadowHost = Nothing
            End Try
        End Sub

        Private Sub EnsureShadowHost()
            If _shadowHost Is Nothing Then
                _shadowHost = New Components.DwmShadowHost(_owner)
            End If
        End Sub

        ''' <summary>
        ''' SystemDwm and Classic map one to one. Every other value, PopupSafe included, maps to
        ''' PopupSafe.
        ''' </summary>
        Friend Shared Function ToInternalShadowMode(mode As DRAVOLIOWindowShadowMode) As DwmShadow.ShadowMode
            Select Case mode
                Case DRAVOLIOWindowShadowMode.SystemDwm
                    Return DwmShadow.ShadowMode.SystemDwm
                Case DRAVOLIOWindowShadowMode.Classic
                    Return DwmShadow.ShadowMode.Classic
                Case Else
                    Return DwmShadow.ShadowMode.PopupSafe
            End Select
        End Function

        Private Sub ThrowIfDisposed()
            If _disposed Then Throw New ObjectDisposedException(_disposedOwnerName)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' The flag is set before Clear so that a later UseSoftShadow or Apply cannot bring the
            ' shadow back.
            _disposed = True
            Clear()
        End Sub

    End Class

End Namespace
