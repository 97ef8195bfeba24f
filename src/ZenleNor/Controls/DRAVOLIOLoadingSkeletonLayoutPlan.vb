Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.Controls

  Friend NotInheritable Class DRAVOLIOLoadingSkeletonLayoutPlan


    '============================================================
    '$ 欄位定義 - Resolved geometry values | Backing values for row rectangles and derived geometry
    '############################################################

    Private _RowRects() As SKRect
    Private _RowHeightPx As Single
    Private _RowGapPx As Single

    ''' <summary>
    ''' RowRects are stored exactly as given. The clamped height and gap are not applied to them, so
    ''' the rectangles can disagree with RowHeightPx and RowGapPx.
    ''' </summary>
    Friend Sub New(rowRects() As SKRect, rowHeightPx As Single, rowGapPx As Single)
      ' Nothing becomes an empty array, so painters can loop over RowRects without a null check.
      ' The caller's array is kept by reference, so later changes to it show through.
      _RowRects = If(rowRects IsNot Nothing, rowRects, Array.Empty(Of SKRect)())
      ' Height is clamped to at least one pixel: 0 or -3 becomes 1. Gap is clamped to zero: -2
      ' becomes 0.
      _RowHeightPx = Math.Max(1.0F, rowHeightPx)
      _RowGapPx = Math.Max(0.0F, rowGapPx)
    End Sub

    Friend ReadOnly Property RowRects() As SKRect()
      Get
        '--------------------------------------------------------------------------
        'EN: Return resolved line rectangles consumed by the Skia painter.
        'TW: 回傳交給 Skia painter 使用的 resolved line rectangles。
        '--------------------------------------------------------------------------
        Return _RowRects
      End Get
    End Property

    Friend ReadOnly Property RowHeightPx() As Single
      Get
        '--------------------------------------------------------------------
        'EN: Return the resolved line height after bounds normalization.
        'TW: 回傳 skeleton bounds 解析後實際使用的 line height。
        '--------------------------------------------------------------------
        Return _RowHeightPx
      End Get
    End Property

    Friend ReadOnly Property RowGapPx() As Single
      Get
        '-----------------------------------------------------------------------------
        'EN: Return the resolved line gap used to separate stacked skeleton lines.
        'TW: 回傳 skeleton stack 的 line gap 值，用來分隔多行 skeleton line。
        '-----------------------------------------------------------------------------
        Return _RowGapPx
      End Get
    End Property
  End Class

End Namespace
