' Computes desired sizes for layout nodes. Measure dispatches on node kind: it measures controls
' directly and hands composites to their layout classes, which call back into Measure for their
' children. Control sizes come from DRAVOLIOIntrinsicSizeRegistry.Resolve through
' ResolveControlSizeResult, where a size intent on the node takes priority over the control's own
' intent. Two caches, one for measured node sizes and one for raw control results, are keyed by
' node identity and available size. They are used only between BeginPassCache and EndPassCache,
' and both calls clear both caches, so cached results never outlive a pass.
Option Strict On
Option Explicit On

Imports System.Runtime.CompilerServices
Imports SkiaSharp

Namespace ZenleNor.Layout
' Internal per-pass measurement authority. It walks the node graph, asks the
' authoritative DRAVOLIOIntrinsicSizeRegistry for concrete control sizes, and keeps
' composite sizing as a pure function of children + padding + spacing + mode.
' Per-pass caching is opt-in so callers do not leak stale branch results across
' later invalidations or relayouts.
Friend NotInheritable Class DRAVOLIOLayoutMeasureEngine
    ''' <summary>
    ''' Cache key for one node measured against one available size. Nodes and controls are
    ''' compared by reference and hashed with RuntimeHelpers identity hashes, so Equals or
    ''' GetHashCode overrides on them do not affect lookups.
    ''' </summary>
    Private Structure DRAVOLIOLayoutMeasureCacheKey
        Implements IEquatable(Of DRAVOLIOLayoutMeasureCacheKey)

        ''' <summary>
        ''' Holding the references lets Equals compare identity directly, so two distinct nodes that
        ''' share an identity hash still get separate entries.
        ''' </summary>
        Private ReadOnly _node As DRAVOLIOLayoutNode
        Private ReadOnly _control As Object
        ''' <summary>
        ''' Identity hashes feed only GetHashCode; equality relies on the references as well.
        ''' </summary>
        Private ReadOnly _nodeKey As Integer
        Private ReadOnly _controlKey As Integer
        ''' <summary>
        ''' Kind is 0 for a finite size, 1 for +infinity, 2 for -infinity and 3 for NaN. This lets
        ''' unbounded sizes have keys of their own, and a NaN size, which never equals itself, still
        ''' matches a stored NaN key.
        ''' </summary>
        Private ReadOnly _widthKind As Integer
        ''' <summary>
        ''' Units are the size in thousandths, rounded: 100.0004 gives 100000 and 100.0006 gives
        ''' 100001, so sizes within rounding share one entry.
        ''' </summary>
        Private ReadOnly _widthUnits As Integer
        Private ReadOnly _heightKind As Integer
        Private ReadOnly _heightUnits As Integer

        ''' <summary>
        ''' Used only when caching is off, so it is never stored or looked up.
        ''' </summary>
        Friend Shared ReadOnly Empty As DRAVOLIOLayoutMeasureCacheKey = New DRAVOLIOLayoutMeasureCacheKey(Nothing, Nothing, 0, 0, 0, 0, 0, 0)

        Private Sub New(node As DRAVOLIOLayoutNode, control As Object, nodeKey As Integer, controlKey As Integer, widthKind As Integer, widthUnits As Integer, heightKind As Integer, heightUnits As Integer)
            _node = node
            _control = control
            _nodeKey = nodeKey
            _controlKey = controlKey
            _widthKind = widthKind
            _widthUnits = widthUnits
            _heightKind = heightKind
            _heightUnits = heightUnits
        End Sub

        ''' <summary>
        ''' The control is captured when the key is built, so giving a node a different Control
        ''' produces a different key. A null node gives zero identity parts.
        ''' </summary>
        Friend Shared Function FromNode(node As DRAVOLIOLayoutNode, availableSize As SKSize) As DRAVOLIOLayoutMeasureCacheKey
            Dim nodeKey As Integer = 0
            Dim controlKey As Integer = 0
            Dim control As Object = Nothing
            If node IsNot Nothing Then
                control = node.Control
                nodeKey = RuntimeHelpers.GetHashCode(node)
                If node.Control IsNot Nothing Then
                    controlKey = RuntimeHelpers.GetHashCode(node.Control)
                End If
            End If

            Return New DRAVOLIOLayoutMeasureCacheKey(node, control, nodeKey, controlKey, LengthKind(availableSize.Width), LengthUnits(availableSize.Width), LengthKind(availableSize.Height), LengthUnits(availableSize.Height))
        End Function

        Public Overloads Function Equals(other As DRAVOLIOLayoutMeasureCacheKey) As Boolean Implements IEquatable(Of DRAVOLIOLayoutMeasureCacheKey).Equals
            Return ReferenceEquals(_node, other._node) AndAlso
                   ReferenceEquals(_control, other._control) AndAlso
                   _nodeKey = other._nodeKey AndAlso
                   _controlKey = other._controlKey AndAlso
                   _widthKind = other._widthKind AndAlso
                   _widthUnits = other._widthUnits AndAlso
                   _heightKind = other._heightKind AndAlso
                   _heightUnits = other._heightUnits
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is DRAVOLIOLayoutMeasureCacheKey AndAlso Equals(DirectCast(obj, DRAVOLIOLayoutMeasureCacheKey))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Only the integer parts are hashed; the references take part in Equals alone.
            Dim hash As Integer = 17
            hash = Mix(hash, _nodeKey)
            hash = Mix(hash, _controlKey)
            hash = Mix(hash, _widthKind)
            hash = Mix(hash, _widthUnits)
            hash = Mix(hash, _heightKind)
            hash = Mix(hash, _heightUnits)
            Return hash
        End Function

        Private Shared Function LengthKind(value As Single) As Integer
            If Single.IsPositiveInfinity(value) Then Return 1
            If Single.IsNegativeInfinity(value) Then Return 2
            If Single.IsNaN(value) Then Return 3
            Return 0
        End Function

        Private Shared Function LengthUnits(value As Single) As Integer
            ' Non-finite sizes get 0 units, so only their kind tells them apart.
            If LengthKind(value) <> 0 Then Return 0
            Dim scaled As Double = Math.Round(value * 1000.0)
            ' Clamps before CInt so that a huge size cannot overflow; for example, 3e6 scales to
            ' 3e9 and becomes Integer.MaxValue, which means all such sizes share a key.
            If scaled > 2147483647.0 Then Return Integer.MaxValue
            If scaled < -2147483648.0 Then Return Integer.MinValue
            Return CInt(scaled)
        End Function

        Private Shared Function Mix(hash As Integer, value As Integer) As Integer
            ' Multiplying as Long avoids Integer overflow, and masking with Integer.MaxValue
            ' clears the sign bit, so the result is non-negative and fits CInt.
            Return CInt(((hash * 397L) Xor value) And Integer.MaxValue)
        End Function
    End Structure

    ' Per-pass control cache avoids repeated registry calls while arrangement
    ' revisits compound branches inside the same measure sweep.
    Private ReadOnly _measureSizeCache As Dictionary(Of DRAVOLIOLayoutMeasureCacheKey, SkiaSharp.SKSize)
    ''' <summary>
    ''' Nothing results are stored too, so a control that resolved to Nothing is not sent to the
    ''' registry again in the same pass.
    ''' </summary>
    Private ReadOnly _controlResultCache As Dictionary(Of DRAVOLIOLayoutMeasureCacheKey, DRAVOLIOSizeResult)
    ''' <summary>
    ''' True only between BeginPassCache and EndPassCache; while it is false, every Measure and
    ''' Resolve recomputes.
    ''' </summary>
    Private _passCacheEnabled As Boolean

    Public Sub New()
        _measureSizeCache = New Dictionary(Of DRAVOLIOLayoutMeasureCacheKey, SkiaSharp.SKSize)()
        _controlResultCache = New Dictionary(Of DRAVOLIOLayoutMeasureCacheKey, DRAVOLIOSizeResult)()
    End Sub

    ''' <summary>
    ''' Clearing on begin as well as on end means a pass never starts with entries left over from an
    ''' earlier pass.
    ''' </summary>
    Friend Sub BeginPassCache()
        _passCacheEnabled = True
        _measureSizeCache.Clear()
        _controlResultCache.Clear()
    End Sub

    Friend Sub EndPassCache()
        _passCacheEnabled = False
        _measureSizeCache.Clear()
        _controlResultCache.Clear()
    End Sub

    Friend Function Measure(node As DRAVOLIOLayoutNode, context As DRAVOLIOLayoutContext) As SkiaSharp.SKSize
        If node Is Nothing Then Return SkiaSharp.SKSize.Empty
        ' A null context is replaced by an unbounded one, so children are measured with no size
        ' limit.
        If context Is Nothing Then context = New DRAVOLIOLayoutContext(New SkiaSharp.SKRect(0.0!, 0.0!, Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0!, Nothing, Nothing)

        Dim cacheKey As DRAVOLIOLayoutMeasureCacheKey = DRAVOLIOLayoutMeasureCacheKey.Empty
        Dim useCache As Boolean = _passCacheEnabled
        If useCache Then
            ' The key holds only the node and the available size. Within a pass, a node measured
            ' again at the same size under a context that differs in other ways returns the first
            ' result.
            cacheKey = BuildMeasureCacheKey(node, context.AvailableSize)
            Dim cachedSize As SkiaSharp.SKSize = SkiaSharp.SKSize.Empty
            If _measureSizeCache.TryGetValue(cacheKey, cachedSize) Then Return cachedSize
        End If

        Dim size As SkiaSharp.SKSize
        Select Case node.Kind
            Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Control
                size = MeasureControl(node, context.AvailableSize, context)
            Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Grid
                size = DRAVOLIOGridLayout.Measure(node, context, Me)
            Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.SplitPane
                size = DRAVOLIOSplitPaneLayout.Measure(node, context, Me)
            Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Flow
                size = DRAVOLIOFlowLayout.Measure(node, context, Me)
            Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.TileGrid
                size = DRAVOLIOTileGridLayout.Measure(node, context, Me)
            Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Page
                size = DRAVOLIOPageLayout.Measure(node, context, Me)
            Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Section
                size = DRAVOLIOSectionLayout.Measure(node, context, Me)
            Case Else
                size = DRAVOLIOStackLayout.Measure(node, context, Me)
        End Select

        If useCache Then _measureSizeCache(cacheKey) = size
        Return size
    End Function

    ''' <summary>
    ''' The returned size includes the margin. For example, a desired size of 80x24 with
    ''' Margin.Horizontal 8 and Margin.Vertical 8 gives 88x32. Hidden controls measure as empty,
    ''' which stack layouts treat as absent.
    ''' </summary>
    Friend Function MeasureControl(node As DRAVOLIOLayoutNode, availableSize As SkiaSharp.SKSize, context As DRAVOLIOLayoutContext) As SkiaSharp.SKSize
        If node Is Nothing OrElse node.Control Is Nothing Then Return SkiaSharp.SKSize.Empty
        If Not node.Control.Visible Then Return SkiaSharp.SKSize.Empty

        Dim controlAvailable As SkiaSharp.SKSize = AvailableInside(availableSize, node.Margin)

        Dim result As DRAVOLIOSizeResult = ResolveControlSizeResult(node, controlAvailable, context)
        Dim desired As SkiaSharp.SKSize = If(result Is Nothing, SkiaSharp.SKSize.Empty, result.DesiredSize)
        Return New SkiaSharp.SKSize(
            desired.Width + node.Margin.Horizontal,
            desired.Height + node.Margin.Vertical)
    End Function

    Friend Function ResolveControlSizeResult(node As DRAVOLIOLayoutNode, availableSize As SkiaSharp.SKSize, context As DRAVOLIOLayoutContext) As DRAVOLIOSizeResult
        If node Is Nothing OrElse node.Control Is Nothing Then Return Nothing
        If Not node.Control.Visible Then Return Nothing
        ' The fallback context's bounds span exactly the available size.
        If context Is Nothing Then context = New DRAVOLIOLayoutContext(New SkiaSharp.SKRect(0.0!, 0.0!, availableSize.Width, availableSize.Height), DRAVOLIOControlDensity.Default, 1.0!, Nothing, Nothing)

        Dim cacheKey As DRAVOLIOLayoutMeasureCacheKey = DRAVOLIOLayoutMeasureCacheKey.Empty
        Dim useCache As Boolean = _passCacheEnabled
        If useCache Then
            ' The key is built the same way as the measure key, but it lives in its own
            ' dictionary, so a node can have a cached size and a cached control result under equal
            ' keys.
            cacheKey = BuildControlResultCacheKey(node, availableSize)
            Dim cachedResult As DRAVOLIOSizeResult = Nothing
            If _controlResultCache.TryGetValue(cacheKey, cachedResult) Then Return cachedResult
        End If

        Dim result As DRAVOLIOSizeResult = DRAVOLIOIntrinsicSizeRegistry.Resolve(
            node.Control,
            ResolveIntent(node),
            context.ToSizeContext(availableSize))
        If useCache Then _controlResultCache(cacheKey) = result
        Return result
    End Function

    Private Shared Function BuildMeasureCacheKey(node As DRAVOLIOLayoutNode, availableSize As SkiaSharp.SKSize) As DRAVOLIOLayoutMeasureCacheKey
        Return DRAVOLIOLayoutMeasureCacheKey.FromNode(node, availableSize)
    End Function

    Private Shared Function BuildControlResultCacheKey(node As DRAVOLIOLayoutNode, availableSize As SkiaSharp.SKSize) As DRAVOLIOLayoutMeasureCacheKey
        Return DRAVOLIOLayoutMeasureCacheKey.FromNode(node, availableSize)
    End Function

    ''' <summary>
    ''' An intent set on the node is normalized before use, while the control's own intent is
    ''' returned as it is.
    ''' </summary>
    Friend Function ResolveIntent(node As DRAVOLIOLayoutNode) As DRAVOLIOSize
        If node Is Nothing Then Return DRAVOLIOSize.Default
        If node.SizeIntent IsNot Nothing Then Return DRAVOLIOSize.Normalize(node.SizeIntent)
        If node.Control IsNot Nothing Then Return node.Control.SizeIntent
        Return DRAVOLIOSize.Default
    End Function

    Friend Shared Function AvailableInside(context As DRAVOLIOLayoutContext, padding As DRAVOLIOLayoutInset) As SkiaSharp.SKSize
        If context Is Nothing Then Return SkiaSharp.SKSize.Empty
        Return AvailableInside(context.AvailableSize, padding)
    End Function

    ''' <summary>
    ''' NaN, -infinity and negative sizes become 0, +infinity stays unbounded, and finite sizes lose
    ''' the padding with a floor at 0. For example, 100 with Horizontal 24 gives 76, 10 gives 0, and
    ''' infinity stays infinity.
    ''' </summary>
    Friend Shared Function AvailableInside(size As SkiaSharp.SKSize, padding As DRAVOLIOLayoutInset) As SkiaSharp.SKSize
        Dim width As Single = size.Width
        Dim height As Single = size.Height
        If Single.IsNaN(width) OrElse Single.IsNegativeInfinity(width) OrElse width < 0.0! Then width = 0.0!
        If Single.IsNaN(height) OrElse Single.IsNegativeInfinity(height) OrElse height < 0.0! Then height = 0.0!
        If Not Single.IsPositiveInfinity(width) Then width = Math.Max(0.0!, width - padding.Horizontal)
        If Not Single.IsPositiveInfinity(height) Then height = Math.Max(0.0!, height - padding.Vertical)
        Return New SkiaSharp.SKSize(width, height)
    End Function
End Class
End Namespace
