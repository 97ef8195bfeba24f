Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports JalriRex.Controls
Imports JalriRex.Diagnostics
Imports JalriRex.Host
Imports SkiaSharp

Namespace JalriRex.Controls

    ''' <summary>
    ''' Lớp quản lý nhiều tooltip target trong cùng một root host.
    ''' Ưu tiên dùng DRAVOLIOTooltipFloatService để không bị clipping trong SkiaFixedRootHost và Popup.
    ''' Giữ tương thích nội bộ với DRAVOLIOTooltip legacy để tránh break flow cũ.
    ''' Được hỗ trợ bới AI
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltipCoordinator
        Implements IDisposable

        ''' <summary>
        ''' Pairs a rect provider with a text provider; both are required. They are called on each
        ''' pointer move, so they always report the current geometry and text.
        ''' </summary>
        Friend NotInheritable Class TooltipTarget
            Public ReadOnly Property RectProvider As Func(Of SKRect)
            Public ReadOnly Property TextProvider As Func(Of String)

            Public Sub New(rectProvider As Func(Of SKRect), textProvider As Func(Of String))
                If rectProvider Is Nothing Then
                    Throw New ArgumentNullException(NameOf(rectProvider))
                End If

                If textProvider Is Nothing Then
                    Throw New ArgumentNullException(NameOf(textProvider))
                End If

                Me.RectProvider = rectProvider
                Me.TextProvider = textProvider
            End Sub
        End Class

        ''' <summary>
        ''' The constructors set either _tooltipService or _legacyTooltip, never both, and every
        ''' show, update and hide is routed to whichever is set.
        ''' </summary>
        Private ReadOnly _input As DRAVOLIOSkiaRootInputCoordinator
        Private ReadOnly _tooltipService As DRAVOLIOTooltipFloatService
        Private ReadOnly _legacyTooltip As DRAVOLIOTooltip
        ''' <summary>
        ''' True only when this coordinator created the service itself, which is the only case where
        ''' Dispose also disposes it.
        ''' </summary>
        Private ReadOnly _ownsService As Boolean
        Private ReadOnly _targets As New List(Of TooltipTarget)
        Private _disposed As Boolean

        ''' <summary>
        ''' Khởi tạo coordinator bằng root host và tự tạo DRAVOLIOTooltipFloatService cục bộ cho host đó.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Public Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            _input = rootHost.InputCore
            ' This service is owned here and disposed with the coordinator.
            _tooltipService = New DRAVOLIOTooltipFloatService(rootHost, "DRAVOLIO.RootHost.Tooltip")
            _ownsService = True
            AttachInputEvents()
        End Sub

        ''' <summary>
        ''' Khởi tạo coordinator bằng input path và một DRAVOLIOTooltipFloatService có sẵn.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Public Sub New(input As DRAVOLIOSkiaRootInputCoordinator, tooltipService As DRAVOLIOTooltipFloatService)
            If input Is Nothing Then
                Throw New ArgumentNullException(NameOf(input))
            End If

            If tooltipService Is Nothing Then
                Throw New ArgumentNullException(NameOf(tooltipService))
            End If

            _input = input
            _tooltipService = tooltipService
            _ownsService = False
            AttachInputEvents()
        End Sub

        ''' <summary>
        ''' Khởi tạo coordinator bằng input path và một popup tooltip legacy.
        ''' Được giữ để tương thích với flow tooltip cũ nếu cần.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Public Sub New(input As DRAVOLIOSkiaRootInputCoordinator, tooltip As DRAVOLIOTooltip)
            If input Is Nothing Then
                Throw New ArgumentNullException(NameOf(input))
            End If

            If tooltip Is Nothing Then
                Throw New ArgumentNullException(NameOf(tooltip))
            End If

            _input = input
            _legacyTooltip = tooltip
            _ownsService = False
            AttachInputEvents()
        End Sub

        ''' <summary>
        ''' Thêm một target tooltip gồm một rectProvider và một textProvider.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Public Function AddTarget(
            rectProvider As Func(Of SKRect),
            textProvider As Func(Of String)) As TooltipTarget

            ' After Dispose this returns Nothing instead of throwing, so callers must handle a
            ' Nothing target.
            If _disposed Then
                Return Nothing
            End If

            Dim target As New TooltipTarget(rectProvider, textProvider)
            _targets.Add(target)
            Return target
        End Function

        ''' <summary>
        ''' Thêm tooltip target từ một control implement IMASTooltipProvider.
        ''' rectProvider là bắt buộc vì đây lại là ranh giới absolute geometry của root host.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Public Function AddControlTarget(
            control As ControlsBase,
            rectProvider As Func(Of SKRect)) As TooltipTarget

            If _disposed Then
                Return Nothing
            End If

            If control Is Nothing Then
                Throw New ArgumentNullException(NameOf(control))
            End If

            If rectProvider Is Nothing Then
                Throw New ArgumentNullException(NameOf(rectProvider))
            End If

            ' A control without IMASTooltipProvider gives Nothing, not an exception. The null
            ' checks above still throw first.
            Dim provider = TryCast(control, IMASTooltipProvider)
            If provider Is Nothing Then
                Return Nothing
            End If

            ' The control's Tooltip is read on every hover, so later changes to it show without
            ' adding the target again.
            Return AddTarget(rectProvider, Function() provider.Tooltip)
        End Function

        ''' <summary>
        ''' Gỡ một target khỏi danh sách đang quản lý.
        ''' Nếu không còn target nào thì ẩn tooltip luôn cho sạch layer.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Public Sub RemoveTarget(target As TooltipTarget)
            If _disposed OrElse target Is Nothing Then
                Return
            End If

            ' Removal is by reference. Removing a target that is not in the list does nothing.
            _targets.Remove(target)

            ' The tooltip is hidden only when the list becomes empty. Removing the hovered target
            ' while others remain leaves the tooltip up until the next pointer move.
            If _targets.Count = 0 Then
                HideImmediate()
            End If
        End Sub

        ''' <summary>
        ''' Xóa toàn bộ target đang quản lý và ẩn tooltip ngay lập tức.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Public Sub ClearTargets()
            If _disposed Then
                Return
            End If

            _targets.Clear()
            HideImmediate()
        End Sub

        ''' <summary>
        ''' Gắn đăng ký các input event mà coordinator phụ thuộc vào.
        ''' Đây là geometry walker theo absolute client-space, không trông vào hệ hit-test Z dành riêng cho popup surface.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Private Sub AttachInputEvents()
            ' Each constructor attaches these four handlers once. Dispose detaches the same four.
            AddHandler _input.PointerMoved, AddressOf OnPointerMoved
            AddHandler _input.PointerDown, AddressOf OnPointerDown
            AddHandler _input.PointerLeft, AddressOf OnPointerLeft
            AddHandler _input.HostFocusLost, AddressOf OnHostFocusLost
        End Sub

        ''' <summary>
        ''' Xử lý khi pointer move:
        ''' duyệt target theo thứ tự add vào, lấy rect hiện tại và tìm target đầu tiên chứa điểm hover.
        ''' Target đầu tiên match sẽ được dùng làm owner tooltip và cập nhật bounds viewport hợp lệ.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Private Sub OnPointerMoved(clientX As Single, clientY As Single)
            If _disposed Then
                Return
            End If

            Dim pointer As New SKPoint(clientX, clientY)

            ' Targets are checked in the order they were added. Where rects overlap, the earlier
            ' target wins.
            For Each target In _targets
                Dim rect As SKRect = SKRect.Empty
                Dim text As String = String.Empty

                ' A throwing rect provider counts as having no rect, so one failing target does
                ' not stop the scan of the others.
                Try
                    rect = target.RectProvider.Invoke()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                    rect = SKRect.Empty
                End Try

                ' Collapsed or inverted rects are skipped, so a hidden target never captures
                ' hover.
                If rect.IsEmpty OrElse rect.Width <= 0F OrElse rect.Height <= 0F Then
                    Continue For
                End If

                If Not rect.Contains(pointer) Then
                    Continue For
                End If

                Try
                    text = target.TextProvider.Invoke()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                    text = String.Empty
                End Try

                ' A hovered target with blank text hides the tooltip and stops here. It does not
                ' fall through to a later overlapping target.
                If String.IsNullOrWhiteSpace(text) Then
                    HideImmediate()
                    Return
                End If

                ' The pointer is pushed on every move inside the target, not only when the tooltip
                ' first appears.
                ShowForRect(rect, clientX, clientY, text)
                UpdatePointer(clientX, clientY)
                Return
            Next

            ' No target is under the pointer, so the tooltip is hidden.
            HideImmediate()
        End Sub

        ''' <summary>
        ''' Route yêu cầu show xuống tooltip service nếu có, ngược lại mới dùng legacy tooltip.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Private Sub ShowForRect(
            hoverRectClientPx As SKRect,
            clientX As Single,
            clientY As Single,
            text As String)

            ' The service takes precedence. The legacy tooltip is used only when no service was
            ' given.
            If _tooltipService IsNot Nothing Then
                _tooltipService.ShowForRect(
                hoverRectClientPx,
                clientX,
                clientY,
                text
            )
                Return
            End If

            If _legacyTooltip IsNot Nothing Then
                _legacyTooltip.ShowForRect(
                    hoverRectClientPx,
                    clientX,
                    clientY,
                    text
                )
            End If
        End Sub

        ''' <summary>
        ''' Route update pointer để tooltip service có thể xử lý snap hình học trong popup-space.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Private Sub UpdatePointer(clientX As Single, clientY As Single)
            If _tooltipService IsNot Nothing Then
                _tooltipService.UpdatePointer(clientX, clientY)
                Return
            End If

            If _legacyTooltip IsNot Nothing Then
                _legacyTooltip.UpdatePointer(clientX, clientY)
            End If
        End Sub

        ''' <summary>
        ''' Ẩn tooltip ngay lập tức qua đúng implementation đang chạy.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Private Sub HideImmediate()
            If _tooltipService IsNot Nothing Then
                _tooltipService.HideTooltipImmediate()
                Return
            End If

            If _legacyTooltip IsNot Nothing Then
                _legacyTooltip.HideTooltipImmediate()
            End If
        End Sub

        ''' <summary>
        ''' Ẩn tooltip khi nhấn mouse để tránh còn chồng lớp khi tương tác.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Private Sub OnPointerDown(
            clientX As Single,
            clientY As Single,
            button As MouseButtons)

            ' Any button hides the tooltip. The next pointer move can show it again if the pointer
            ' is still over a target.
            If _disposed Then
                Return
            End If

            HideImmediate()
        End Sub

        ''' <summary>
        ''' Ẩn tooltip khi mouse rời khỏi vùng root host hợp lệ.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Private Sub OnPointerLeft()
            If _disposed Then
                Return
            End If

            HideImmediate()
        End Sub

        ''' <summary>
        ''' Ẩn tooltip khi root host mất focus.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Private Sub OnHostFocusLost()
            If _disposed Then
                Return
            End If

            HideImmediate()
        End Sub

        ''' <summary>
        ''' Giải phóng event đăng ký và ẩn tooltip ngay lập tức.
        ''' Service sẽ chỉ bị dispose nếu coordinator thực sự là owner của nó.
        ''' Được hỗ trợ bới AI
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose

            If _disposed Then
                Return
            End If

            ' The flag is set before teardown so that handlers still firing during Dispose return
            ' early.
            _disposed = True

            ' Each detach has its own Try, so one failure does not leave the other handlers
            ' attached.
            Try
                RemoveHandler _input.PointerMoved, AddressOf OnPointerMoved
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                RemoveHandler _input.PointerDown, AddressOf OnPointerDown
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                RemoveHandler _input.PointerLeft, AddressOf OnPointerLeft
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                RemoveHandler _input.HostFocusLost, AddressOf OnHostFocusLost
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                HideImmediate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            ' A service passed in by the caller is left undisposed, because the caller keeps
            ' ownership of it.
            If _ownsService AndAlso _tooltipService IsNot Nothing Then
                Try
                    _tooltipService.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
            End If

            ' After this, the disposed flag makes every public method a no-op, so the list stays
            ' empty.
            _targets.Clear()
        End Sub

    End Class

End Namespace
