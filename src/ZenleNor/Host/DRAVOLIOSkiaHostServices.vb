' Holds the five host services together so they can be passed as one object and torn down as one.
' The constructor rejects Nothing for any of them. Dispose disposes them in the reverse of the
' constructor's parameter order, from Input back to ThemeHost.
Imports ZenleNor.Controls
Imports ZenleNor.Theming

Namespace ZenleNor.Host
    Friend NotInheritable Class DRAVOLIOSkiaHostServices
        Implements IDisposable

        ''' <summary>
        ''' The services are fixed at construction. The properties are read-only and Dispose does
        ''' not clear them, so they still return the disposed instances afterward.
        ''' </summary>
        Friend ReadOnly Property ThemeHost As ThemeHost
        Friend ReadOnly Property ControlsLayer As ControlsLayer
        Friend ReadOnly Property ControlsWinForms As DRAVOLIOSkiaWinFormsControlsLayer
        Friend ReadOnly Property Runtime As DRAVOLIOSkiaHostRuntime
        Friend ReadOnly Property Input As DRAVOLIOSkiaRootInputCoordinator

        ''' <summary>
        ''' Set before any service is disposed, so a second Dispose call does nothing even if the
        ''' first one hit exceptions.
        ''' </summary>
        Private _disposed As Boolean

        Friend Sub New(themeHost As ThemeHost,
                       controlsLayer As ControlsLayer,
                       controlsWinForms As DRAVOLIOSkiaWinFormsControlsLayer,
                       runtime As DRAVOLIOSkiaHostRuntime,
                       input As DRAVOLIOSkiaRootInputCoordinator)

            If themeHost Is Nothing Then Throw New ArgumentNullException(NameOf(themeHost))
            If controlsLayer Is Nothing Then Throw New ArgumentNullException(NameOf(controlsLayer))
            If controlsWinForms Is Nothing Then Throw New ArgumentNullException(NameOf(controlsWinForms))
            If runtime Is Nothing Then Throw New ArgumentNullException(NameOf(runtime))
            If input Is Nothing Then Throw New ArgumentNullException(NameOf(input))

            Me.ThemeHost = themeHost
            Me.ControlsLayer = controlsLayer
            Me.ControlsWinForms = controlsWinForms
            Me.Runtime = runtime
            Me.Input = input
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            _disposed = True

            ' Each service is disposed in its own Try. An exception from one is passed to
            ' SwallowDiagnosticOnly, and the remaining services are still disposed.
            Try
                Input.Dispose()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing, NameOf(Dispose))
            End Try

            Try
                Runtime.Dispose()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing, NameOf(Dispose))
            End Try

            Try
                ControlsWinForms.Dispose()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing, NameOf(Dispose))
            End Try

            Try
                ControlsLayer.Dispose()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing, NameOf(Dispose))
            End Try

            Try
                ' ThemeHost is disposed last, after the input, the runtime and both controls
                ' layers.
                ThemeHost.Dispose()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing, NameOf(Dispose))
            End Try
        End Sub

    End Class

End Namespace
