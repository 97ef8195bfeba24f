Imports System.Globalization
Imports ZenleNor.Components
Imports ZenleNor.Diagnostics
Imports ZenleNor.Localization
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp

Namespace ZenleNor.Components
    ''' <summary>
    ''' Gom các quy tắc thuần logic cho rating control. Nhóm hàm này được tách riêng
    ''' để việc normalize dữ liệu, hit-test, theme fallback và chính sách scope
    ''' gọn bằng contract Smart Framework.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORatingPolicy
        Private Sub New()
            ' Ngăn tạo instance của utility module thuần logic.
        End Sub

        ''' <summary>
        ''' Chuẩn hóa nhãn trường hiển thị cho rating.
        ''' Những lớp khác cần dùng nhãn đã chuẩn hóa thì nên gọi qua Policy thay vì tự
        ''' xử lý chuỗi rời rạc.
        ''' </summary>
        Friend Shared Function NormalizeLabel(value As String) As String
            Dim normalized As String = If(value, String.Empty).Trim()
            ' Null, empty and whitespace-only labels all become "Rating".
            If normalized.Length = 0 Then Return "Rating"
            Return normalized
        End Function

        ''' <summary>
        ''' Chuẩn hóa giá trị cực đại của rating vào dải hỗ trợ của public API.
        ''' Hàm này giúp mọi tầng đồng bộ cùng một rule giới hạn số sao.
        ''' </summary>
        Friend Shared Function NormalizeMaximum(value As Integer) As Integer
            ' The star count is held to 1..10, and zero or negative counts become 1.
            If value < 1 Then Return 1
            If value > RatingTokens.MaxRatingItems Then Return RatingTokens.MaxRatingItems
            Return value
        End Function

        ''' <summary>
        ''' Chuẩn hóa giá trị rating trong dải [0..Maximum].
        ''' Nếu không cho phép nửa sao thì giá trị sẽ bị lượng tử hóa về bước 1,
        ''' còn khi cho phép nửa sao thì chỉ chấp nhận bội số của 0.5.
        ''' </summary>
        Friend Shared Function NormalizeValue(value As Double, maximum As Integer, allowHalfValues As Boolean) As Double
            Dim normalizedMaximum As Integer = NormalizeMaximum(maximum)
            ' NaN and both infinities become 0, so positive infinity gives 0 rather than Maximum.
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then value = 0.0R
            If value < 0.0R Then value = 0.0R
            ' Clamping runs before rounding, so any value above Maximum lands exactly on Maximum.
            If value > normalizedMaximum Then value = normalizedMaximum

            Dim [step] As Double = If(allowHalfValues, 0.5R, 1.0R)
            ' Rounds to the nearest step, with ties going away from zero. With half values, 2.25 /
            ' 0.5 = 4.5 rounds to 5, giving 2.5. With whole steps, 2.5 becomes 3.
            Dim normalizedValue As Double = Math.Round(value / [step], MidpointRounding.AwayFromZero) * [step]
            If normalizedValue < 0.0R Then Return 0.0R
            If normalizedValue > normalizedMaximum Then Return normalizedMaximum
            Return normalizedValue
        End Function

        ''' <summary>
        ''' Dịch hit-test tại một ngôi sao thành giá trị rating đã chuẩn hóa.
        ''' Hàm này tách logic "vị trí con trỏ -> giá trị sao" ra khỏi control để
        ''' dễ kiểm thử và giảm kích thước lớp giao diện chính.
        ''' </summary>
        Friend Shared Function ValueFromPointer(starIndex As Integer,
                                                localX As Single,
                                                starWidth As Single,
                                                maximum As Integer,
                                                allowHalfValues As Boolean,
                                                isRtl As Boolean) As Double
            Dim normalizedMaximum As Integer = NormalizeMaximum(maximum)
            If starIndex < 0 OrElse starIndex >= normalizedMaximum Then Return 0.0R
            ' When a star is too narrow to hit-test, the raw index plus one is returned as a whole
            ' star, with no RTL mirroring and no half step.
            If starWidth <= 1.0F Then Return NormalizeValue(starIndex + 1, normalizedMaximum, allowHalfValues)

            ' In RTL the index is mirrored: with Maximum 5, star 0 maps to 4 and yields 5.
            Dim visualIndex As Integer = If(isRtl, normalizedMaximum - starIndex - 1, starIndex)
            If Not allowHalfValues Then
                Return NormalizeValue(visualIndex + 1, normalizedMaximum, False)
            End If

            Dim progress As Single = Math.Max(0.0F, Math.Min(1.0F, localX / starWidth))
            ' Progress is flipped in RTL so the half at the start of reading order still gives the
            ' half value.
            If isRtl Then progress = 1.0F - progress
            ' The exact midpoint counts as the half: localX 12 of a 24-wide star gives progress
            ' 0.5, which yields index + 0.5.
            Dim halfStep As Double = If(progress <= 0.5F, 0.5R, 1.0R)
            Return NormalizeValue(visualIndex + halfStep, normalizedMaximum, True)
        End Function

        ''' <summary>
        ''' Chuyển pointerX thành giá trị rating, hỗ trợ cả trường hợp có gap giữa các ngôi sao.
        ''' Nếu trỏ vào khoảng cách giữa hai sao thì hàm sẽ nhấp về ngôi sao gần hơn,
        ''' giúp thao tác click và kéo rê ổn định hơn.
        ''' </summary>
        Friend Shared Function ValueFromPointerTrack(pointerX As Single,
                                                     trackLeft As Single,
                                                     starWidth As Single,
                                                     gapWidth As Single,
                                                     maximum As Integer,
                                                     allowHalfValues As Boolean,
                                                     isRtl As Boolean,
                                                     ByRef visualIndex As Integer) As Double
            ' Stays at -1 on the early returns so callers can tell that no slot was hit.
            visualIndex = -1
            Dim normalizedMaximum As Integer = NormalizeMaximum(maximum)
            If starWidth <= 1.0F Then Return 0.0R

            Dim normalizedGapWidth As Single = Math.Max(0.0F, gapWidth)
            Dim stride As Single = starWidth + normalizedGapWidth
            ' Stars plus the gaps between them, with none after the last star. Maximum 5, star 24
            ' and gap 8 give 5 × 24 + 4 × 8 = 152, and the stride is 32.
            Dim totalTrackWidth As Single = (normalizedMaximum * starWidth) + (Math.Max(0, normalizedMaximum - 1) * normalizedGapWidth)
            If totalTrackWidth <= 1.0F OrElse stride <= 1.0F Then Return 0.0R

            Dim relativeX As Single = pointerX - trackLeft
            If relativeX < 0.0F Then relativeX = 0.0F
            If relativeX > totalTrackWidth Then relativeX = totalTrackWidth
            ' With no gap, floor at the far edge would give Maximum (120 / 24 = 5), one past the
            ' last slot, so the last slot is set directly here.
            If relativeX >= totalTrackWidth Then
                visualIndex = normalizedMaximum - 1
            Else
                ' visualIndex counts slots from trackLeft. ValueFromPointer does the RTL
                ' mirroring, so the ByRef result is never mirrored.
                visualIndex = CInt(Math.Floor(relativeX / stride))
                If visualIndex < 0 Then visualIndex = 0
                If visualIndex >= normalizedMaximum Then visualIndex = normalizedMaximum - 1
            End If

            Dim slotRelativeX As Single = relativeX - (visualIndex * stride)
            If slotRelativeX < 0.0F Then slotRelativeX = 0.0F
            ' A pointer in the gap after a slot is clamped to that slot's right edge. That gives a
            ' full star in LTR. In RTL with half values on, it gives the low half of the mirrored
            ' star.
            If slotRelativeX > starWidth Then slotRelativeX = starWidth

            Return ValueFromPointer(visualIndex, slotRelativeX, starWidth, normalizedMaximum, allowHalfValues, isRtl)
        End Function

        ''' <summary>
        ''' Format chuỗi phản hồi giá trị để dùng trong tooltip, accessibility hoặc overlay debug.
        ''' Hàm này gom rule hiển thị `3 / 5` và `3.5 / 5` về một nơi.
        ''' </summary>
        Friend Shared Function BuildValueText(value As Double, maximum As Integer, allowHalfValues As Boolean) As String
            Dim normalizedValue As Double = NormalizeValue(value, maximum, allowHalfValues)
            ' A decimal is shown only when half values are on and the value has a fraction. 3.5 of
            ' 5 gives "3.5 / 5" and 3 gives "3 / 5". The current culture decides the decimal
            ' separator.
            Dim numericText As String = If(allowHalfValues AndAlso Math.Abs(normalizedValue - Math.Truncate(normalizedValue)) > 0.01R, "0.0", "0")
            ' The maximum is printed after clamping, so a maximum of 12 shows as 10.
            Return normalizedValue.ToString(numericText, CultureInfo.CurrentCulture) & " / " & NormalizeMaximum(maximum).ToString(CultureInfo.CurrentCulture)
        End Function

        ''' <summary>
        ''' Xác định RTL theo contract framework duy nhất của DRAVOLIO.
        ''' Nếu Smart Framework chưa sẵn sàng hoặc ném ngoại lệ ở biên môi trường,
        ''' rating sẽ fallback về LTR để giữ hành vi an toàn và dự đoán được.
        ''' </summary>
        Friend Shared Function ResolveRightToLeft() As Boolean
            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                ' Any exception from the localization call goes to the silencer, and the result
                ' falls back to left-to-right.
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIORatingPolicy.ResolveRightToLeft", NameOf(ResolveRightToLeft))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Chọn accent color cho rating trước khi adapter biến thành màu runtime cụ thể.
        ''' Thứ tự ưu tiên là BrandTheme, rồi SemanticTheme.
        ''' Nếu cả hai đều chưa sẵn sàng, hàm trả một giá trị mặc định nhẹ để giữ
        ''' control tái sử dụng được ngay cả ngoài DRAVOLIOApplicationContext.
        ''' </summary>
        Friend Shared Function ResolveAccentColor(ctx As JalriRexContext) As SKColor
            ' The brand primary wins over the semantic warning colour. The fixed colour is used
            ' only when the context is null or both themes are missing.
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Warning
            Return New SKColor(64, 132, 246)
        End Function

        ''' <summary>
        ''' Resolve màu text chính cho label rating từ text theme trước,
        ''' sau đó mới fallback static color để tránh lộ màu thô trong component.
        ''' </summary>
        Friend Shared Function ResolvePrimaryTextColor(ctx As JalriRexContext) As SKColor
            ' Alpha 232 (about 91 percent) matches the fallback, so themed and unthemed primary
            ' text have the same opacity.
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText.WithAlpha(RatingTokens.TextAlpha)
            Return Color.Text.Primary.WithAlpha(RatingTokens.TextAlpha)
        End Function

        ''' <summary>
        ''' Resolve màu text phụ cho giá trị số của rating.
        ''' Việc truy xuất đi qua token giúp giao diện bám theo theme đang hoạt động.
        ''' </summary>
        Friend Shared Function ResolveMutedTextColor(ctx As JalriRexContext) As SKColor
            ' Alpha 156 (about 61 percent) is used in both branches, so secondary text keeps the
            ' same opacity with or without a theme.
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.SecondaryText.WithAlpha(RatingTokens.MutedTextAlpha)
            Return Color.Text.Secondary.WithAlpha(RatingTokens.MutedTextAlpha)
        End Function

        ''' <summary>
        ''' Annotation guard cho Scope Rating.
        ''' Hàm luôn trả <see langword="True"/>; nếu sau này cần đổi anchor, chỉ cần sửa
        ''' điểm policy kiểm tra này thay vì phải sửa mọi lời gọi trong control.
        ''' </summary>
        Friend Shared Function HasNoReviewStoragePath() As Boolean
            ' Always True. DRAVOLIORatingReadinessManifest.CreateDefault reads this and the following
            ' guards, so returning False from one of them changes the reported status.
            Return True
        End Function

        ''' <summary>
        ''' Annotation guard cho việc Rating chưa được phép nối sang analytics.
        ''' Giữ cấu trúc này giúp tránh tích hợp sai scope và thuận tiện để audit
        ''' bằng gate class khi boundary thay đổi.
        ''' </summary>
        Friend Shared Function HasNoAnalyticsPath() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Annotation guard cho việc Rating chưa được phép tự mở pipeline submit feedback.
        ''' Điều này giữ control nằm đúng vai trò nhập giá trị thay vì kéo theo logic ngoài scope.
        ''' </summary>
        Friend Shared Function HasNoFeedbackSubmissionPath() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Annotation guard cho việc Rating chưa được phép ghi state hoặc snapshot.
        ''' Nếu runtime có nhu cầu đó, cần mở policy mới được tầng gate cho phép.
        ''' </summary>
        Friend Shared Function HasNoPersistencePath() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Annotation guard cho việc Rating chưa được phép mang model recommendation.
        ''' </summary>
        Friend Shared Function HasNoRecommendationModelPath() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Annotation guard cho vạch scope của Rating với focus ring.
        ''' Nếu runtime có nhu cầu mở focus behavior thì phải đi qua control surface
        ''' và contract shared công khai, không truy cập focus internal trực tiếp.
        ''' </summary>
        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function
    End Class
End Namespace
