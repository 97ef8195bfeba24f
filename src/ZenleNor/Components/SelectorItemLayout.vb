Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Namespace ZenleNor.Components
    ' =========================================================================================
    '  SelectorItemLayout
    '
    '  CommandSelector의 카테고리 행 배치를
    '  계량적(metrics-driven)으로 계산하는 전용 레이아웃 모듈.
    '
    '  === 설계 원칙 ===
    '  1. **단 하나의 출처(single source of truth)** - 렌더링과 히트 테스트가 
    '     동일한 [Metrics] 구조체를 사용합니다.
    '  2. **dp 기반 치수** - 행 높이 42dp, 간격 7dp, 좌우 여백 12dp 등을 
    '     dp(density-independent pixel)로 명시하고 런타임에 dpi를 곱해 px로 변환합니다.
    '  3. **Top Anchor + Scroll 지원** - 스크롤 오프셋을 받아 
    '     행 rect를 반환하는 <see cref="ComputeCategoryRawRect"/>를 제공합니다.
    ' =========================================================================================
    Friend NotInheritable Class SelectorItemLayout

        ' ----- 레이아웃 파라미터 컨테이너 -----
        Friend Structure Metrics
            '' 바깥 카드, 안쪽 카드 (CardR/InnerR)
            Friend CardR As SKRect
            Friend InnerR As SKRect
            '' 리스트 영역(InnerR 기준)
            Friend ListR As SKRect
            '' 행 기하
            Friend RowH As Single  ' 각 카테고리 행의 높이(px)
            Friend Gap As Single  ' 행 사이 간격(px)
            Friend Stride As Single  ' RowH + Gap
            Friend XPad As Single  ' 양 옆 수평 패딩(px)
            Friend RowInsetX As Single  ' 행이 ListR에서 인셋되는 양
            Friend RowInsetY As Single  ' 행 상하 여백
            '' 행 내부 구성요소
            Friend IconBox As Single  ' 아이콘 사각형 한 변 (정사각)
            Friend IconInset As Single  ' 아이콘과 행 모서리 사이 거리
            Friend BadgeH As Single  ' 배지 높이
            Friend TextGap As Single  ' 아이콘 박스와 라벨 시작 사이 거리
            Friend HairW As Single  ' 헤어라인 굵기
            Friend ScrollStripW As Single  ' 스크롤 스트립 폭(스크롤 필요 시)
            Friend ScrollStripGap As Single  ' 스크롤 스트립과 콘텐츠 사이 간격
            '' 콘텐츠(행 절대 합계, 스크롤과 독립)
            Friend ContentH As Single
            Friend TopSpacer As Single  ' 상단 앵커 보상 공간
            '' 콘텐츠 스케일(행 높이에 비례)
            Friend ContentScale As Single
        End Structure

        ' ----- 설계 파라미터(dp) -----
        Friend Property GapDp As Single = Values.SelectorItemTokens.RowGap
        Friend Property PrefRowDp As Single = Values.SelectorItemTokens.PreferredRowHeight
        Friend Property MinRowDp As Single = Values.SelectorItemTokens.MinRowHeight
        Friend Property MaxRowDp As Single = Values.SelectorItemTokens.MaxRowHeight
        Friend Property ContentPadMinDp As Single = 12.0F
        Friend Property TopAnchorEnabled As Boolean = True
        Friend Property TopAnchorMinDp As Single = 2.0F
        Friend Property TopAnchorMaxDp As Single = 8.0F
        Friend Property TopAnchorRowFactor As Single = 0.18F
        Friend Property TopAnchorFreeSpaceFactor As Single = 0.16F
        Friend Property TopAnchorMaxShareOfList As Single = 0.12F

        ' ----- 계량 계산 -----
        ''' <summary>
        ''' 선택자의 계량 레이아웃을 계산합니다. <paramref name="fullBoundsPx"/>은 
        ''' 물리적 카드 rect 입니다.
        '''
        ''' 반환값의 cardR/innerR은 계산 과정에서 에지 스냅(반정수 정렬)되고, listR/행 rect는 
        ''' listR에 대해 측정됩니다.
        ''' </summary>
        Friend Function Compute(ByVal fullBoundsPx As SKRect,
                                ByVal dpi As Single,
                                ByVal itemCount As Integer,
                                ByVal contentPadXLogical As Single) As Metrics

            Dim lay As New Metrics() With {
                .CardR = fullBoundsPx,
                .InnerR = SKRect.Empty,
                .ListR = SKRect.Empty,
                .RowH = 0.0F,
                .Gap = 0.0F,
                .Stride = 0.0F,
                .XPad = 0.0F,
                .RowInsetX = 0.0F,
                .RowInsetY = 0.0F,
                .IconBox = 0.0F,
                .IconInset = 0.0F,
                .BadgeH = 0.0F,
                .TextGap = 0.0F,
                .HairW = 0.0F,
                .ScrollStripW = 0.0F,
                .ScrollStripGap = 0.0F,
                .ContentH = 0.0F,
                .TopSpacer = 0.0F,
                .ContentScale = 1.0F
            }

            ' 입력 유효성
            If fullBoundsPx.IsEmpty OrElse fullBoundsPx.Width <= 1.0F OrElse fullBoundsPx.Height <= 1.0F Then
                ' Invalid bounds return the defaults with Stride 0 and an empty ListR. The other
                ' methods treat that as "no rows".
                Return lay
            End If
            ' An invalid dpi falls back to 1, so dp values are used as px.
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F

            Dim px As Single = dpi

            ' 1) 카드 rect는 에지 스냅 처리(0.5px 단위 정렬)
            lay.CardR = SnapRectHalf(fullBoundsPx)
            lay.InnerR = lay.CardR  ' innerR = cardR
            lay.ListR = lay.InnerR
            ' Snapping to half pixels can shrink a thin card below 1 px.
            If lay.ListR.Width <= 1.0F OrElse lay.ListR.Height <= 1.0F Then Return lay

            ' 2) 기하 수식 (dp -> px)
            lay.HairW = QuantizeHalf(Math.Max(1.0F, 1.0F * px))
            lay.XPad = QuantizeHalf(Math.Max(ContentPadMinDp * px, contentPadXLogical * px))
            ' The gap stays between 1 and 8 dp whatever GapDp is set to.
            lay.Gap = QuantizeHalf(ClampSingle(GapDp * px, Values.SelectorItemTokens.RowGapMin * px, Values.SelectorItemTokens.RowGapMax * px))
            lay.RowH = QuantizeHalf(ClampSingle(PrefRowDp * px, MinRowDp * px, MaxRowDp * px))
            ' RowH and Gap are already multiples of 0.5, so this quantization leaves their sum
            ' unchanged.
            lay.Stride = QuantizeHalf(lay.RowH + lay.Gap)

            ' 행 콘텐츠 절대 높이
            If itemCount > 0 Then
                ' There are n rows and n-1 gaps, with no trailing gap. For example, 5 rows of 42
                ' px with 7 px gaps give 230.
                lay.ContentH = QuantizeHalf(lay.RowH * itemCount + lay.Gap * Math.Max(0, itemCount - 1))
            Else
                lay.ContentH = 0.0F
            End If

            ' 상단 앵커 스페이서(행 콘텐츠가 리스트에 맞아 여유 공간이 있을 때만)
            lay.TopSpacer = ComputeTopAnchorSpacer(lay.ListR.Height, lay.ContentH, lay.RowH, px,
                                                   TopAnchorEnabled, TopAnchorMinDp, TopAnchorMaxDp,
                                                   TopAnchorRowFactor, TopAnchorFreeSpaceFactor, TopAnchorMaxShareOfList)

            ' 행 인셋(행 프레임 rect와 리스트 에지 사이의 시각적 여백)
            lay.RowInsetX = QuantizeHalf(ClampSingle(lay.RowH * 0.06F, 5.0F * px, 9.0F * px))
            lay.RowInsetY = QuantizeHalf(ClampSingle(lay.RowH * 0.045F, 2.0F * px, 4.0F * px))

            ' ContentScale(행 높이에 선형 비례)
            Dim hLogical As Single = lay.RowH / px
            ' This maps row heights of 36 to 50 logical px linearly onto a scale of 1.05 to 1.10.
            ' For example, a 42 px row gives 1.05 + 6/14*0.05, about 1.071.
            lay.ContentScale = ClampSingle(1.05F + (hLogical - 36.0F) / 14.0F * 0.05F, 1.05F, 1.1F)

            ' 행 파트 치수를 contentScale에서 직접 파생합니다.
            lay.IconBox = QuantizeHalf(ClampSingle(lay.RowH * (0.82F * lay.ContentScale), 24.0F * px, Math.Min(40.0F * px, lay.RowH * 0.9F)))
            lay.IconInset = QuantizeHalf(ClampSingle(lay.IconBox * 0.14F, 1.5F * px, 5.0F * px))
            lay.BadgeH = QuantizeHalf(ClampSingle(lay.RowH * (0.4F * lay.ContentScale), 16.0F * px, 26.0F * px))
            lay.TextGap = QuantizeHalf(10.0F * px)

            ' 스크롤 스트립 기하(스크롤 필요 시 행이 사용하는 오른쪽 거터)
            lay.ScrollStripW = QuantizeHalf(ClampSingle(14.0F * px, 12.0F * px, 18.0F * px))
            lay.ScrollStripGap = QuantizeHalf(ClampSingle(8.0F * px, 6.0F * px, 12.0F * px))

            Return lay
        End Function

        '' 사용 가능 세로 자유 공간에 따른 행 상단 앵커 스페이서 계산.
        '' 행 콘텐츠가 리스트에 맞을 때만 작고 제한된 오프셋 적용.
        '' 다른 모든 상태는 0 반환(행이 리스트 상단에서 시작).
        Private Shared Function ComputeTopAnchorSpacer(ByVal listHeightPx As Single,
                                                       ByVal contentHeightPx As Single,
                                                       ByVal rowHeightPx As Single,
                                                       ByVal dpi As Single,
                                                       ByVal enabled As Boolean,
                                                       ByVal minDp As Single,
                                                       ByVal maxDp As Single,
                                                       ByVal rowFactor As Single,
                                                       ByVal freeSpaceFactor As Single,
                                                       ByVal maxShareOfList As Single) As Single
            If Not enabled Then Return 0.0F
            If listHeightPx <= 1.0F Then Return 0.0F
            If contentHeightPx <= 0.0F Then Return 0.0F

            Dim freeSpace As Single = Math.Max(0.0F, listHeightPx - contentHeightPx)
            If freeSpace <= 0.0F Then Return 0.0F

            Const PX_PER_DP As Single = 1.0F

            Dim resolvedDpi As Single = If(dpi > 0.0F, dpi, PX_PER_DP)
            Dim minPx As Single = Math.Max(0.0F, minDp * resolvedDpi)
            ' maxPx is never below minPx, even if the dp settings are inverted.
            Dim maxPx As Single = Math.Max(minPx, maxDp * resolvedDpi)
            Dim rowBasedPx As Single = rowHeightPx * Math.Max(0.0F, rowFactor)
            Dim freeSpacePx As Single = freeSpace * Math.Max(0.0F, freeSpaceFactor)
            Dim maxShareOfListPx As Single = listHeightPx * ClampSingle(maxShareOfList, 0.0F, 1.0F)

            Dim targetPx As Single = Math.Min(rowBasedPx, maxPx)
            targetPx = Math.Min(targetPx, maxShareOfListPx)
            ' The spacer is at least minPx and at most targetPx, but never more than freeSpacePx
            ' plus minPx, and never more than the free space. Example at dpi 1 with 5 rows in a
            ' 400 px list: ContentH 230 and free space 170 give a target of min(42*0.18, 8, 48) =
            ' 7.56, so the spacer is 7.56, quantized to 7.5.
            Dim spacerPx As Single = Math.Min(freeSpace,
                                              Math.Max(minPx, Math.Min(targetPx, freeSpacePx + minPx)))

            ' The final clamp keeps the spacer within the free space, so rows that fit without
            ' scrolling still fit after the offset.
            Return QuantizeHalf(ClampSingle(spacerPx, 0.0F, Math.Min(freeSpace, maxPx)))
        End Function

        '' === Math / snap helpers ===
        Private Shared Function ClampSingle(ByVal v As Single, ByVal lo As Single, ByVal hi As Single) As Single
            If v < lo Then Return lo
            If v > hi Then Return hi
            Return v
        End Function

        Private Shared Function QuantizeHalf(ByVal v As Single) As Single
            ' Math.Round defaults to round-half-to-even, so an exact quarter pixel can round down.
            ' For example, 0.25 becomes 0.0, while 0.75 becomes 1.0.
            Return CSng(Math.Round(CDbl(v * 2.0F)) / 2.0D)
        End Function

        Private Shared Function SnapRectHalf(ByVal r As SKRect) As SKRect
            Return New SKRect(QuantizeHalf(r.Left),
                              QuantizeHalf(r.Top),
                              QuantizeHalf(r.Right),
                              QuantizeHalf(r.Bottom))
        End Function

        ''' <summary>
        ''' 카테고리 index의 행 rect 사각형 계산(물리적 px). 스크롤 오프셋만큼 이동하며 
        ''' 스크롤이 필요 없을 때 top anchor 사용. 
        ''' 행이 ListR과 세로로 겹치지 않으면 Empty 반환.
        ''' </summary>
        Friend Shared Function ComputeCategoryRawRect(ByVal lay As Metrics,
                                                      ByVal index As Integer,
                                                      ByVal scrollOffset As Single,
                                                      ByVal contentShiftX As Single,
                                                      ByVal needScroll As Boolean) As SKRect
            If lay.ListR.IsEmpty OrElse index < 0 Then Return SKRect.Empty

            ' The top spacer applies only when there is no scrolling. This same expression is
            ' repeated in TryComputeVisibleIndexRange and HitCategoryIndex, and all three must
            ' stay identical or painting and hit testing will disagree.
            Dim listTopPx As Single = lay.ListR.Top + If(needScroll, 0.0F, lay.TopSpacer)
            ' A negative scroll offset is treated as 0, so rows never move below their resting
            ' position.
            Dim safeScrollOffset As Single = Math.Max(0.0F, scrollOffset)
            Dim rowTopPx As Single = listTopPx + index * lay.Stride - safeScrollOffset
            Dim rowBottomPx As Single = rowTopPx + lay.RowH

            ' The overlap test uses the row before insets are applied, so a partly visible row is
            ' returned unclipped.
            If rowBottomPx < lay.ListR.Top OrElse rowTopPx > lay.ListR.Bottom Then Return SKRect.Empty

            ' contentShiftX moves only the left edge; the right edge stays at ListR.Right.
            Dim rawRowR As New SKRect(lay.ListR.Left + contentShiftX, rowTopPx, lay.ListR.Right, rowBottomPx)
            rawRowR.Inflate(-lay.RowInsetX, -lay.RowInsetY)
            Return SnapRectHalf(rawRowR)
        End Function

        ''' <summary>
        ''' 리스트 영역과 겹치는 index 범위 계산. 뷰포트 밖 행을 
        ''' 페인팅 루프에서 건너뛰기 위해 사용.
        ''' </summary>
        Friend Shared Function TryComputeVisibleIndexRange(ByVal lay As Metrics,
                                                           ByVal scrollOffset As Single,
                                                           ByVal count As Integer,
                                                           ByVal needScroll As Boolean,
                                                           ByRef firstIndex As Integer,
                                                           ByRef lastIndex As Integer) As Boolean
            firstIndex = -1
            lastIndex = -1
            If count <= 0 OrElse lay.ListR.IsEmpty OrElse lay.Stride <= 0.1F Then Return False

            Dim listTopPx As Single = lay.ListR.Top + If(needScroll, 0.0F, lay.TopSpacer)
            Dim safeScrollOffset As Single = Math.Max(0.0F, scrollOffset)
            ' The range is widened by one row on each side so that rows cut by the list edges are
            ' still painted. Rows in the widened range may get an Empty rect from
            ' ComputeCategoryRawRect.
            Dim rawFirstIdx As Integer = CInt(Math.Floor((lay.ListR.Top - listTopPx + safeScrollOffset) / lay.Stride)) - 1
            Dim rawLastIdx As Integer = CInt(Math.Floor((lay.ListR.Bottom - listTopPx + safeScrollOffset) / lay.Stride)) + 1

            firstIndex = Math.Max(0, rawFirstIdx)
            lastIndex = Math.Min(count - 1, rawLastIdx)
            Return firstIndex <= lastIndex
        End Function

        ''' <summary>
        ''' 포인터(px)에서 행 index 계산. 페인트와 동일한 행 rect 수식을 사용하여 
        ''' 히트와 페인트 Bounds의 불일치를 제거.
        ''' </summary>
        Friend Shared Function HitCategoryIndex(ByVal lay As Metrics,
                                                ByVal ptPx As SKPoint,
                                                ByVal scrollOffset As Single,
                                                ByVal count As Integer,
                                                ByVal needScroll As Boolean,
                                                Optional ByVal contentShiftX As Single = 0.0F) As Integer
            If count <= 0 OrElse lay.ListR.IsEmpty OrElse lay.Stride <= 0.1F Then Return -1
            If Not lay.ListR.Contains(ptPx.X, ptPx.Y) Then Return -1

            Dim listTopPx As Single = lay.ListR.Top + If(needScroll, 0.0F, lay.TopSpacer)
            Dim rawYInContentPx As Single = ptPx.Y - listTopPx + Math.Max(0.0F, scrollOffset)
            ' A point inside the top spacer, above the first row, hits nothing.
            If rawYInContentPx < 0.0F Then Return -1

            ' A point in the gap between rows still floors to an index here. The rect check below
            ' then rejects it.
            Dim rawIndex As Integer = CInt(Math.Floor(rawYInContentPx / lay.Stride))
            If rawIndex < 0 OrElse rawIndex >= count Then Return -1

            Dim categoryBounds As SKRect = ComputeCategoryRawRect(lay, rawIndex, scrollOffset, contentShiftX, needScroll)
            ' This rejects points in the gaps, in the row insets, and to the left of
            ' contentShiftX, so a hit always matches a painted row.
            If categoryBounds.IsEmpty OrElse Not categoryBounds.Contains(ptPx.X, ptPx.Y) Then Return -1
            Return rawIndex
        End Function

    End Class

End Namespace
