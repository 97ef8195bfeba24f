' Holds the five services that belong to one host: theme host, controls layer, WinForms controls
' layer, runtime and input coordinator. The constructor rejects Nothing for every argument, so
' each property is non-null for the object's lifetime. Dispose tears the services down one at a
' time, from input coordinator to theme host, which is the reverse of the order the properties are
' declared in. A second Dispose call returns immediately.
Option Strict On
Option Explicit On
Option Infer On

Imports JalriRex.Controls
Imports JalriRex.Diagnostics
Imports JalriRex.Theming

Namespace JalriRex.Host
    Friend NotInheritable Class DRAVOLIOSkiaHostServices
        Implements IDisposable

        ''' <summary>
        ''' Holds all host-owned services for a single host instance.
        ''' Provides deterministic construction and teardown of Theming, Controls, and Framework layers.
        ''' </summary>

        Public ReadOnly Property ThemeHost As ThemeHost
        Public ReadOnly Property ControlsLayer As ControlsLayer
        Public ReadOnly Property ControlsWinForms As DRAVOLIOSkiaWinFormsControlsLayer
        Public ReadOnly Property Runtime As DRAVOLIOSkiaHostRuntime
        Public ReadOnly Property Input As DRAVOLIOSkiaRootInputCoordinator

        ''' <summary>
        ''' Makes Dispose idempotent; it guards nothing else, so the properties remain readable
        ''' after disposal.
        ''' </summary>
        Private _disposed As Boolean

        Public Sub New(ByVal themeHost As ThemeHost,
                   ByVal controlsLayer As ControlsLayer,
                   ByVal controlsWinForms As DRAVOLIOSkiaWinFormsControlsLayer,
                   ByVal runtime As DRAVOLIOSkiaHostRuntime,
                   ByVal input As DRAVOLIOSkiaRootInputCoordinator)

            ' All five services are required; a partially populated container cannot be built.
            If themeHost Is Nothing Then Throw New ArgumentNullException(NameOf(themeHost))
            If controlsLayer Is Nothing Then Throw New ArgumentNullException(NameOf(controlsLayer))
            If controlsWinForms Is Nothing Then Throw New ArgumentNullException(NameOf(controlsWinForms))
            If runtime Is Nothing Then Throw New ArgumentNullException(NameOf(runtime))
            If input Is Nothing Then Throw New ArgumentNullException(NameOf(input))

            ' These write the compiler-generated backing fields of the ReadOnly auto-properties,
            ' which only the constructor can assign.
            Me._ThemeHost = themeHost
            Me._ControlsLayer = controlsLayer
            Me._ControlsWinForms = controlsWinForms
            Me._Runtime = runtime
            Me._Input = input
        End Sub

        ''' <summary>
        ''' Each service has its own Try block, so an exception from one is swallowed and the later
        ''' services are still disposed. The properties are not set to Nothing afterwards, so they
        ''' keep returning the disposed instances.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                ' Input goes first, so the runtime and controls layers are still alive while the
                ' input coordinator shuts down.
                Input.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Framework\Host\Composition\DRAVOLIOSkiaHostServices.vb", 71)
            End Try

            Try
                Runtime.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Framework\Host\Composition\DRAVOLIOSkiaHostServices.vb", 77)
            End Try

            Try
                ControlsWinForms.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Framework\Host\Composition\DRAVOLIOSkiaHostServices.vb", 83)
            End Try

            Try
                ControlsLayer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Framework\Host\Composition\DRAVOLIOSkiaHostServices.vb", 89)
            End Try

            Try
                ' ThemeHost is disposed last, after both controls layers and the runtime have
                ' already been disposed.
                ThemeHost.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Framework\Host\Composition\DRAVOLIOSkiaHostServices.vb", 95)
            End Try
        End Sub
    End Class
End Namespace
