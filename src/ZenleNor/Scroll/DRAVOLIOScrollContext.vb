' Bundles the scrollbar metrics, layout and painter built for one rendering context. The layout
' and painter receive the same ScrollMetrics instance, so a later UpdateDpi changes the sizes that
' both of them see. The three accessors throw once the context is disposed, and Dispose releases
' only the painter.
Imports ZenleNor.Theming
Imports ZenleNor.Architecture
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Scroll
Friend NotInheritable Class DRAVOLIOScrollContext
    Implements IDisposable

    Private ReadOnly _ctx As JalriRexContext
    Private ReadOnly _metrics As ScrollMetrics
    Private ReadOnly _layout As ScrollbarLayout
    Private ReadOnly _painterSkia As ScrollbarPainter

    Private _disposed As Boolean

    Friend Sub New(context As JalriRexContext)
        If context Is Nothing Then
            Throw New ArgumentNullException(NameOf(context))
        End If

        _ctx = context

        Dim dpi As Single = context.Dpi
        ' A zero, negative, NaN or infinite DPI is replaced with a scale of 1.0.
        If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
            dpi = 1.0F
        End If

        _metrics = New ScrollMetrics(dpi)
        _layout = New ScrollbarLayout(_metrics)
        _painterSkia = New ScrollbarPainter(
            _metrics,
            _ctx,
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOScrollBarContract))
        )
    End Sub

    ''' <summary>
    ''' Calls made after disposal are silently ignored, whereas the property accessors throw
    ''' ObjectDisposedException.
    ''' </summary>
    Friend Sub UpdateDpi(dpi As Single)
        If Not _disposed Then
            _metrics.UpdateDpi(dpi)
        End If
    End Sub

    Friend ReadOnly Property Metrics As ScrollMetrics
        Get
            ThrowIfDisposed()
            Return _metrics
        End Get
    End Property

    Friend ReadOnly Property Layout As ScrollbarLayout
        Get
            ThrowIfDisposed()
            Return _layout
        End Get
    End Property

    Friend ReadOnly Property PainterSkia As ScrollbarPainter
        Get
            ThrowIfDisposed()
            Return _painterSkia
        End Get
    End Property

    Private Sub ThrowIfDisposed()
        If _disposed Then
            Throw New ObjectDisposedException(NameOf(DRAVOLIOScrollContext))
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then
            Return
        End If

        ' The flag is set before the painter is disposed, so a second Dispose returns early even
        ' if the painter throws. Errors during cleanup are passed to the silencer instead of
        ' propagating.
        _disposed = True

        Try
            _painterSkia.Dispose()
        Catch ex As Exception
            Call DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\Scroll\DRAVOLIOScrollContext.vb", 77)
        End Try
    End Sub
End Class
End Namespace
