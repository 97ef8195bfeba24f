' Tracks the grid's horizontal scroll state. Content and viewport widths are kept as
' floating-point pixels, while position and maximum come from a ScrollModel that works in whole
' integers. Widths are rounded up before they reach the model, and offsets and deltas are rounded
' half away from zero. Every mutating method reports whether the offset or a width moved by more
' than 0.01 px, so callers can skip relayout. Update should run with the current widths before
' scrolling so MaxOffsetPx matches the content.
Imports ZenleNor.Scroll

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIODataGridHorizontalViewport
        Private ReadOnly _model As New ScrollModel()
        Private _contentWidthPx As Single
        Private _viewportWidthPx As Single

        Friend Sub New()
        End Sub

        Friend ReadOnly Property OffsetPx As Single
            Get
                Return _model.Position
            End Get
        End Property

        Friend ReadOnly Property MaxOffsetPx As Single
            Get
                Return _model.MaxPosition
            End Get
        End Property

        Friend ReadOnly Property ContentWidthPx As Single
            Get
                Return _contentWidthPx
            End Get
        End Property

        Friend ReadOnly Property ViewportWidthPx As Single
            Get
                Return _viewportWidthPx
            End Get
        End Property

        ''' <summary>
        ''' The half-pixel tolerance treats near-equal widths as fitting. For example, content 400.4
        ''' with viewport 400 has no overflow.
        ''' </summary>
        Friend ReadOnly Property HasOverflow As Boolean
            Get
                Return _contentWidthPx > _viewportWidthPx + 0.5F
            End Get
        End Property

        ''' <summary>
        ''' This returns true when either width changed or the model's position differs after the
        ''' update, for example when the model adjusts the position for the new extents.
        ''' </summary>
        Friend Function Update(contentWidthPx As Single, viewportWidthPx As Single) As Boolean
            Dim previousOffset = OffsetPx
            Dim previousContentWidth = _contentWidthPx
            Dim previousViewportWidth = _viewportWidthPx
            _contentWidthPx = NormalizeNonNegative(contentWidthPx)
            _viewportWidthPx = NormalizeNonNegative(viewportWidthPx)
            _model.Update(ToScrollModelExtent(_contentWidthPx), ToScrollModelExtent(_viewportWidthPx))
            Return Math.Abs(previousOffset - OffsetPx) > 0.01F OrElse
                   Math.Abs(previousContentWidth - _contentWidthPx) > 0.01F OrElse
                   Math.Abs(previousViewportWidth - _viewportWidthPx) > 0.01F
        End Function

        ''' <summary>
        ''' A negative delta is allowed only when the offset is above 0, and a positive one only
        ''' when it is below the maximum. Deltas within ±0.01 and non-finite deltas return false.
        ''' </summary>
        Friend Function CanScrollBy(deltaPx As Single) As Boolean
            If Not HasOverflow Then
                Return False
            End If

            If Single.IsNaN(deltaPx) OrElse Single.IsInfinity(deltaPx) Then
                Return False
            End If

            If deltaPx < -0.01F Then
                Return OffsetPx > 0.01F
            End If

            If deltaPx > 0.01F Then
                Return OffsetPx < MaxOffsetPx - 0.01F
            End If

            Return False
        End Function

        Friend Function ScrollBy(deltaPx As Single) As Boolean
            If Not CanScrollBy(deltaPx) Then
                Return False
            End If

            Dim previousOffset = OffsetPx
            _model.ScrollBy(ToScrollDelta(deltaPx))
            Return Math.Abs(previousOffset - OffsetPx) > 0.01F
        End Function

        Friend Function ScrollToOffset(offsetPx As Single) As Boolean
            Dim previousOffset = Me.OffsetPx
            ' The target is rounded to a whole pixel before it is assigned; the reported offset is
            ' whatever the model then holds.
            _model.Position = ToScrollDelta(offsetPx)
            Return Math.Abs(previousOffset - Me.OffsetPx) > 0.01F
        End Function

        ''' <summary>
        ''' Without overflow, the offset resets to 0. A range starting left of the view scrolls to
        ''' its left edge. A range overflowing the right aligns its right edge with the viewport,
        ''' but never past its left edge. With offset 100 and viewport 300: [350, 500] gives 200,
        ''' and [350, 800] gives 350.
        ''' </summary>
        Friend Function EnsureVisible(leftPx As Single, rightPx As Single) As Boolean
            If Not HasOverflow Then
                Return ScrollToOffset(0.0F)
            End If

            If rightPx < leftPx Then
                Return False
            End If

            Dim targetOffset = OffsetPx
            If leftPx < OffsetPx Then
                targetOffset = leftPx
            ElseIf rightPx > OffsetPx + _viewportWidthPx Then
                targetOffset = Math.Min(leftPx, rightPx - _viewportWidthPx)
            End If

            Return ScrollToOffset(targetOffset)
        End Function

        Friend Function ScrollToStart() As Boolean
            Return ScrollToOffset(0.0F)
        End Function

        Friend Function ScrollToEnd() As Boolean
            Return ScrollToOffset(MaxOffsetPx)
        End Function

        Private Shared Function NormalizeNonNegative(value As Single) As Single
            Return If(value <= 0.0F OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value), 0.0F, value)
        End Function

        ''' <summary>
        ''' The width is rounded up, so 400.2 becomes 401; values at or beyond Integer.MaxValue
        ''' saturate instead of overflowing CInt.
        ''' </summary>
        Private Shared Function ToScrollModelExtent(value As Single) As Integer
            Dim safeValue = NormalizeNonNegative(value)
            If safeValue >= Integer.MaxValue Then
                Return Integer.MaxValue
            End If

            Return CInt(Math.Ceiling(CDbl(safeValue)))
        End Function

        ''' <summary>
        ''' Non-finite values become 0, and out-of-range values saturate. Otherwise the value rounds
        ''' half away from zero, so 2.5 becomes 3 and -2.5 becomes -3.
        ''' </summary>
        Private Shared Function ToScrollDelta(value As Single) As Integer
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 0
            End If

            If value <= Integer.MinValue Then
                Return Integer.MinValue
            End If

            If value >= Integer.MaxValue Then
                Return Integer.MaxValue
            End If

            Return CInt(Math.Round(CDbl(value), MidpointRounding.AwayFromZero))
        End Function
    End Class
End Namespace
