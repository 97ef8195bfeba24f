Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace JalriRex.Controls

    ''' <summary>
    ''' Lưu trạng thái runtime nội bộ của tooltip.
    ''' Không vẽ, không tính layout, chỉ giữ dữ liệu state.
    ''' Được hỗ trợ bới AI
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltipState

        ''' <summary>
        ''' All fields are public and mutable. The layout engine writes LastPlacement and
        ''' LastPanelRectPx during layout.
        ''' </summary>
        Public IsOpen As Boolean

        Public Opacity As Single = 0.0F
        Public TargetOpacity As Single = 0.0F

        Public WantsVisible As Boolean

        Public AnchorClientPx As SKPoint
        Public SmoothAnchorClientPx As SKPoint

        Public HasAnchor As Boolean

        Public LastPointerClientPx As SKPoint

        Public HoverRectClientPx As SKRect = SKRect.Empty
        Public HasHoverRect As Boolean

        Public LastPanelRectPx As SKRect = SKRect.Empty
        ''' <summary>
        ''' Top is the first side tried by placement before any tooltip has been laid out.
        ''' </summary>
        Public LastPlacement As DRAVOLIOTooltip.TooltipPlacement = DRAVOLIOTooltip.TooltipPlacement.Top

        Public PendingShow As Boolean
        Public PendingShowText As String = String.Empty
        Public PendingShowStartedUtc As DateTime = DateTime.MinValue

        Public PendingHide As Boolean
        Public PendingHideStartedUtc As DateTime = DateTime.MinValue

        Public VisibleText As String = String.Empty

        Public ViewportBoundsPx As SKRect = SKRect.Empty
        Public HasViewportBoundsPx As Boolean

        ''' <summary>
        ''' Chốt trạng thái ẩn cuối cùng của tooltip.
        ''' Dùng sau animation hide hoặc khi muốn gỡ ngay để tránh panel treo sau controller.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Public Sub CompleteHiddenState()
            ' This does not touch PendingShow, PendingHide, the anchor, the hover rect or the
            ' viewport, which are cleared separately. PendingShowText is emptied while PendingShow
            ' keeps its value.
            IsOpen = False
            TargetOpacity = 0.0F
            Opacity = 0.0F
            VisibleText = String.Empty
            PendingShowText = String.Empty
            LastPanelRectPx = SKRect.Empty
        End Sub

        ''' <summary>
        ''' Xóa rectangle hover đang giữ cho tooltip hiện tại.
        ''' Nhờ vậy khi tooltip đang ẩn dần thì anchor không bị kéo theo controller cũ nữa.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Public Sub ClearHoverRect()
            HasHoverRect = False
            HoverRectClientPx = SKRect.Empty
        End Sub

        ''' <summary>
        ''' Gán viewport hợp lệ cho tooltip theo coordinate cùng hệ với layout tooltip.
        ''' Nếu bounds không hợp lệ thì chuyển về trạng thái không có viewport.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Public Sub SetViewportBoundsPx(boundsPx As SKRect)
            ' This uses the same more-than-1 px threshold as ResolveViewportPx, so a stored
            ' viewport always passes that check.
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then
                HasViewportBoundsPx = False
                ViewportBoundsPx = SKRect.Empty
                Return
            End If

            HasViewportBoundsPx = True
            ViewportBoundsPx = boundsPx
        End Sub

        ''' <summary>
        ''' Xóa trạng thái viewport.
        ''' Layout tooltip sẽ fallback về ownerPixelBounds nếu chưa có viewport hợp lệ.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Public Sub ClearViewportBoundsPx()
            HasViewportBoundsPx = False
            ViewportBoundsPx = SKRect.Empty
        End Sub

        ''' <summary>
        ''' Trả nội dung tooltip đang được hiển thị.
        ''' Ưu tiên VisibleText nếu có; nếu chưa có mà đang pending show thì trả PendingShowText.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Public Function GetRenderedTooltipText() As String
            ' Non-blank VisibleText wins. PendingShowText is returned only while PendingShow is
            ' set, and it may be blank.
            If Not String.IsNullOrWhiteSpace(VisibleText) Then
                Return VisibleText
            End If

            If PendingShow Then
                Return PendingShowText
            End If

            Return String.Empty
        End Function

    End Class

End Namespace
