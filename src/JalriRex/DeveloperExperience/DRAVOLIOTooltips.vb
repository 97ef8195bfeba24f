' Provides one tooltip for a root host and lets callers either register hover targets or show the
' tooltip directly. The constructor builds the tooltip, binds it to the host's theme, overlay and
' repaint callback, and then hands it to a coordinator that listens to the host's input.
' Registered targets go to the coordinator, while ShowAt and Hide drive the tooltip directly and
' then ask the host to repaint.
Imports SkiaSharp
Imports JalriRex.Controls
Imports JalriRex.Host
Imports JalriRex.Theming

Namespace JalriRex.DeveloperExperience
Public NotInheritable Class DRAVOLIOTooltips
    Implements IDisposable

    Private ReadOnly _rootHost As JalriRex.Host.DRAVOLIOSkiaRootHost
    Private ReadOnly _tooltip As JalriRex.Controls.DRAVOLIOTooltip
    Private ReadOnly _coordinator As JalriRex.Controls.DRAVOLIOTooltipCoordinator
    Private _disposed As Boolean

    Friend Sub New(rootHost As JalriRex.Host.DRAVOLIOSkiaRootHost)
        If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
        _rootHost = rootHost
        _tooltip = New JalriRex.Controls.DRAVOLIOTooltip()
        ' Passing the host's invalidate method lets the tooltip request repaints on its own, not
        ' only when this wrapper calls RequestInvalidate.
        _tooltip.BindAdornerHost(_rootHost.ThemeHost, _rootHost.Overlay, AddressOf _rootHost.RequestInvalidate)
        _coordinator = New JalriRex.Controls.DRAVOLIOTooltipCoordinator(_rootHost.Input, _tooltip)
    End Sub

    ''' <summary>
    ''' Takes delegates rather than fixed values, and rejects null for either one before the
    ''' coordinator sees it.
    ''' </summary>
    Public Sub AddTarget(rectProvider As Func(Of SKRect), textProvider As Func(Of String))
        ThrowIfDisposed()
        If rectProvider Is Nothing Then Throw New ArgumentNullException(NameOf(rectProvider))
        If textProvider Is Nothing Then Throw New ArgumentNullException(NameOf(textProvider))
        _coordinator.AddTarget(rectProvider, textProvider)
    End Sub

    Public Sub ShowAt(clientX As Single, clientY As Single, text As String)
        ThrowIfDisposed()
        _tooltip.ShowAt(clientX, clientY, text)
        _rootHost.RequestInvalidate()
    End Sub

    ''' <summary>
    ''' After disposal Hide and ClearTargets silently do nothing, while AddTarget and ShowAt throw
    ''' ObjectDisposedException.
    ''' </summary>
    Public Sub Hide()
        If _disposed Then Return
        _tooltip.HideTooltipImmediate()
        _rootHost.RequestInvalidate()
    End Sub

    Public Sub ClearTargets()
        If _disposed Then Return
        _coordinator.ClearTargets()
        _rootHost.RequestInvalidate()
    End Sub

    Public ReadOnly Property [IsOpen] As Boolean
        Get
            If _disposed Then Return False
            Return _tooltip.[IsOpen]
        End Get
    End Property

    Private Sub ThrowIfDisposed()
        If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOTooltips))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        ' The coordinator holds the tooltip, so it is disposed first, before the tooltip it
        ' drives.
        _coordinator.Dispose()
        _tooltip.Dispose()
    End Sub
End Class
End Namespace
