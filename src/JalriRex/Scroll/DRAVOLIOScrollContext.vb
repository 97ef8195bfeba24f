' Gathers the DPI-scaled sizes and helper objects that a custom scrollbar needs. ScrollMetrics
' converts fixed DIP sizes into whole pixels for a scale factor. ScrollModel keeps a scroll
' position clamped to the range that content and viewport allow. DRAVOLIOScrollContext creates one
' ScrollMetrics and passes that same instance to both a ScrollbarLayout and a ScrollbarPainter.
' After Dispose, the context's getters throw while UpdateDpi silently returns.
Imports JalriRex.Architecture
Imports JalriRex.Theming

Namespace JalriRex.Scroll
''' <summary>
''' The DIP sizes are fixed at construction, and only the scale changes afterwards; the public pixel
''' sizes are recomputed from them.
''' </summary>
Friend NotInheritable Class ScrollMetrics

    Public Property TrackThickness As Integer
    Public Property ThumbMinSize As Integer

    Private ReadOnly _trackThicknessDip As Single
    Private ReadOnly _thumbMinSizeDip As Single
    Private _dpi As Single = 1.0F

    Public Sub New(dpi As Single,
                   Optional trackThicknessDip As Single = 10.0F,
                   Optional thumbMinSizeDip As Single = 36.0F)

        ' Non-positive, NaN or infinite DIP sizes fall back to the 10 and 36 defaults.
        _trackThicknessDip = SafeDip(trackThicknessDip, 10.0F)
        _thumbMinSizeDip = SafeDip(thumbMinSizeDip, 36.0F)
        UpdateDpi(dpi)

    End Sub

    ''' <summary>
    ''' Invalid scales become 1.0, and both pixel sizes are recomputed on each call. For example, a
    ''' scale of 1.5 gives a 15 px track and a 54 px minimum thumb.
    ''' </summary>
    Public Sub UpdateDpi(dpi As Single)
        Dim d As Single = dpi
        If d <= 0.0F OrElse Single.IsNaN(d) OrElse Single.IsInfinity(d) Then
            d = 1.0F
        End If
        _dpi = d

        TrackThickness = Px(_trackThicknessDip, _dpi)
        ThumbMinSize = Px(_thumbMinSizeDip, _dpi)
    End Sub

    Private Shared Function SafeDip(value As Single, fallback As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
            Return fallback
        End If
        Return value
    End Function

    ''' <summary>
    ''' CInt rounds to nearest with ties to even, so 10 DIP at a scale of 1.25 (12.5) becomes 12 px.
    ''' </summary>
    Private Shared Function Px(v As Single, dpi As Single) As Integer
        Return CInt(v * dpi)
    End Function

End Class

''' <summary>
''' Position stays between 0 and MaxPosition. Content and viewport sizes change only through Update
''' and are floored at zero.
''' </summary>
Friend NotInheritable Class ScrollModel

    Public Property ContentSize As Integer
        Private Set(value As Integer)
            _ContentSize = Math.Max(0, value)
        End Set
        Get
            Return _ContentSize
        End Get
    End Property
    Dim _ContentSize As Integer
    Public Property ViewportSize As Integer
        Private Set(value As Integer)
            _ViewportSize = Math.Max(0, value)
        End Set
        Get
            Return _ViewportSize
        End Get
    End Property
    Dim _ViewportSize As Integer
    Public Property Position As Integer
        Get
            Return _Position
        End Get
        Set(value As Integer)
            ' Clamps against the stored maximum, so before the first Update any position is forced
            ' to 0.
            _Position = Clamp(value, 0, _MaxPosition)
        End Set
    End Property
    Dim _Position As Integer
    Public ReadOnly Property MaxPosition As Integer
        Get
            Return _MaxPosition
        End Get
    End Property
    Dim _MaxPosition As Integer

    ''' <summary>
    ''' The maximum must be recomputed before Position is reassigned, so the current position is
    ''' re-clamped to the new range. For example, content 1000 and viewport 300 give a maximum of
    ''' 700, and a position of 900 drops to 700. Content no larger than the viewport gives 0.
    ''' </summary>
    Public Sub Update(content As Integer, viewport As Integer)
        ContentSize = content
        ViewportSize = viewport
        _MaxPosition = Math.Max(0, ContentSize - ViewportSize)
        Position = _Position
    End Sub

    Public Sub ScrollBy(delta As Integer)
        Position += delta
    End Sub

    Private Shared Function Clamp(value As Integer, minValue As Integer, maxValue As Integer) As Integer
        If value < minValue Then Return minValue
        If value > maxValue Then Return maxValue
        Return value
    End Function

End Class

Friend NotInheritable Class DRAVOLIOScrollContext
    Implements IDisposable

    Private ReadOnly _ctx As ThemeContext
    Private ReadOnly _metrics As ScrollMetrics
    Private ReadOnly _layout As ScrollbarLayout
    Private ReadOnly _painterSkia As ScrollbarPainter
    Private _disposed As Boolean

    ''' <summary>
    ''' The scale is sanitized here as well, so ScrollMetrics starts from a usable value. The
    ''' painter also receives a contract resolved through
    ''' DRAVOLIOArchitectureRuntime.ResolveContractOrThrow.
    ''' </summary>
    Friend Sub New(context As ThemeContext)
        If context Is Nothing Then Throw New ArgumentNullException(NameOf(context))
        _ctx = context

        Dim dpi As Single = context.Dpi
        If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F

        _metrics = New ScrollMetrics(dpi)
        _layout = New ScrollbarLayout(_metrics)
        _painterSkia = New ScrollbarPainter(_metrics, _ctx, DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOScrollBarContract)))
    End Sub

    ''' <summary>
    ''' Changes the shared ScrollMetrics instance in place. Once disposed, the call is ignored
    ''' instead of throwing.
    ''' </summary>
    Public Sub UpdateDpi(dpi As Single)

        If _disposed Then Return
        _metrics.UpdateDpi(dpi)

    End Sub

    Public ReadOnly Property Metrics As ScrollMetrics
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
        If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOScrollContext))
    End Sub

    ''' <summary>
    ''' Only sets the disposed flag; repeated calls return early.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return

        _disposed = True

    End Sub

End Class
End Namespace
