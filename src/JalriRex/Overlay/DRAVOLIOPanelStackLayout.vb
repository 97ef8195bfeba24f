Namespace JalriRex.Overlay

''' <summary>
''' Vertical stack layout manager for overlay panels.
''' Hands out full-width rows one below the other.
''' </summary>
Public NotInheritable Class DRAVOLIOPanelStackLayout
    Private ReadOnly _bounds As SkiaSharp.SKRect
    Private _spacing As Single = 8.0F
    Private _paddingLeft As Single = 0.0F
    Private _paddingTop As Single = 0.0F
    Private _paddingRight As Single = 0.0F
    Private _paddingBottom As Single = 0.0F
    ''' <summary>
    ''' This is the top of the next row before PaddingTop is added. It starts at bounds.Top.
    ''' </summary>
    Private _currentY As Single

    Public Sub New(bounds As SkiaSharp.SKRect)
        _bounds = bounds
        _currentY = bounds.Top
    End Sub

    Public Property Spacing As Single
        Get
            Return _spacing
        End Get
        Set(value As Single)
            _spacing = Math.Max(0.0F, value)
        End Set
    End Property

    Public Property PaddingLeft As Single
        Get
            Return _paddingLeft
        End Get
        Set(value As Single)
            _paddingLeft = Math.Max(0.0F, value)
        End Set
    End Property

    Public Property PaddingTop As Single
        Get
            Return _paddingTop
        End Get
        Set(value As Single)
            _paddingTop = Math.Max(0.0F, value)
        End Set
    End Property

    Public Property PaddingRight As Single
        Get
            Return _paddingRight
        End Get
        Set(value As Single)
            _paddingRight = Math.Max(0.0F, value)
        End Set
    End Property

    Public Property PaddingBottom As Single
        Get
            Return _paddingBottom
        End Get
        Set(value As Single)
            _paddingBottom = Math.Max(0.0F, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets the next full-width row of the given height and advances the cursor.
    ''' </summary>
    Public Function NextRect(height As Single) As SkiaSharp.SKRect
        ' Rows are at least 1 high. The width always spans the bounds minus the side padding.
        ' Example: bounds 0..300 with padding 12 on each side gives 12..288.
        Dim rowHeight = Math.Max(1.0F, height)
        Dim left = _bounds.Left + _paddingLeft
        Dim top = _currentY + _paddingTop
        Dim right = _bounds.Right - _paddingRight
        Dim bottom = top + rowHeight

        Dim rect As New SkiaSharp.SKRect(left, top, right, bottom)
        ' Spacing is added after every row, including the last one handed out.
        _currentY = bottom - _paddingTop + _spacing

        Return rect
    End Function

    ''' <summary>
    ''' Gets the next square of the given size, aligned left, and advances the cursor.
    ''' </summary>
    Public Function NextSquare(size As Single) As SkiaSharp.SKRect
        ' The width is the given size rather than the row width, so PaddingRight plays no part.
        Dim side = Math.Max(1.0F, size)
        Dim left = _bounds.Left + _paddingLeft
        Dim top = _currentY + _paddingTop

        Dim rect As New SkiaSharp.SKRect(left, top, left + side, top + side)
        _currentY = rect.Bottom - _paddingTop + _spacing

        Return rect
    End Function

    ''' <summary>
    ''' Peeks at the next row without advancing the cursor.
    ''' </summary>
    Public Function PeekRect(height As Single) As SkiaSharp.SKRect
        Dim savedY = _currentY
        Dim rect = NextRect(height)
        _currentY = savedY
        Return rect
    End Function

    ''' <summary>
    ''' Adds extra vertical space before the next row.
    ''' </summary>
    Public Sub AddGap(size As Single)
        ' A negative gap is ignored, so the cursor never moves up.
        _currentY += Math.Max(0.0F, size)
    End Sub

    ''' <summary>
    ''' Resets the cursor to the top of the bounds.
    ''' </summary>
    Public Sub Reset()
        _currentY = _bounds.Top
    End Sub

    Public Shared Function Create(bounds As SkiaSharp.SKRect) As DRAVOLIOPanelStackLayout
        Return New DRAVOLIOPanelStackLayout(bounds)
    End Function

    Public Shared Function CreateCompact(bounds As SkiaSharp.SKRect) As DRAVOLIOPanelStackLayout
        ' Compact uses spacing 6 and Relaxed uses 12, against the default of 8.
        Return New DRAVOLIOPanelStackLayout(bounds) With {.Spacing = 6.0F}
    End Function

    Public Shared Function CreateRelaxed(bounds As SkiaSharp.SKRect) As DRAVOLIOPanelStackLayout
        Return New DRAVOLIOPanelStackLayout(bounds) With {.Spacing = 12.0F}
    End Function
End Class

End Namespace
