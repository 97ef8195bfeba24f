' Supplies the data and measurements the property-grid renderer uses.
' DRAVOLIOPropertyGridRenderRow is an immutable snapshot of one row with its pixel rectangles
' already laid out. DRAVOLIOPropertyGridTokens holds the DIP constants, the DIP-to-pixel
' conversion, the grid-rectangle rule shared with the renderer, and scroll clamping.
' DRAVOLIOPropertyGridLayoutPlan resolves a responsive profile, derives a metric DPI from it, and
' computes the grid rectangle through the same token rule, returning an empty rect when the
' control is collapsed or too small.
Imports SkiaSharp
Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOPropertyGridRenderRow
        Private ReadOnly _IsCategory As Boolean
        Private ReadOnly _EntryIndex As Integer
        Private ReadOnly _Category As String
        Private ReadOnly _Name As String
        Private ReadOnly _ValueText As String
        Private ReadOnly _KindName As String
        Private ReadOnly _IsEditable As Boolean
        Private ReadOnly _RowRectPx As SKRect
        Private ReadOnly _NameRectPx As SKRect
        Private ReadOnly _ValueRectPx As SKRect
        Private ReadOnly _CategoryItemCount As Integer
        Private ReadOnly _IsCategoryCollapsed As Boolean

        ''' <summary>
        ''' Null strings are stored as empty strings and a negative item count becomes 0; the three
        ''' rects are stored in pixels exactly as given, with no snapping or validation.
        ''' </summary>
        Friend Sub New(isCategory As Boolean, entryIndex As Integer, category As String, name As String, valueText As String, kindName As String, isEditable As Boolean, rowRectPx As SKRect, nameRectPx As SKRect, valueRectPx As SKRect, Optional categoryItemCount As Integer = 0, Optional isCategoryCollapsed As Boolean = False)
            _IsCategory = isCategory
            _EntryIndex = entryIndex
            _Category = If(category, String.Empty)
            _Name = If(name, String.Empty)
            _ValueText = If(valueText, String.Empty)
            _KindName = If(kindName, String.Empty)
            _IsEditable = isEditable
            _RowRectPx = rowRectPx
            _NameRectPx = nameRectPx
            _ValueRectPx = valueRectPx
            _CategoryItemCount = Math.Max(0, categoryItemCount)
            _IsCategoryCollapsed = isCategoryCollapsed
        End Sub

        Friend ReadOnly Property IsCategory As Boolean
            Get
                Return _IsCategory
            End Get
        End Property

        Friend ReadOnly Property EntryIndex As Integer
            Get
                Return _EntryIndex
            End Get
        End Property

        Friend ReadOnly Property Category As String
            Get
                Return _Category
            End Get
        End Property

        Friend ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Friend ReadOnly Property ValueText As String
            Get
                Return _ValueText
            End Get
        End Property

        Friend ReadOnly Property KindName As String
            Get
                Return _KindName
            End Get
        End Property

        Friend ReadOnly Property IsEditable As Boolean
            Get
                Return _IsEditable
            End Get
        End Property

        Friend ReadOnly Property RowRectPx As SKRect
            Get
                Return _RowRectPx
            End Get
        End Property

        Friend ReadOnly Property NameRectPx As SKRect
            Get
                Return _NameRectPx
            End Get
        End Property

        Friend ReadOnly Property ValueRectPx As SKRect
            Get
                Return _ValueRectPx
            End Get
        End Property

        Friend ReadOnly Property CategoryItemCount As Integer
            Get
                Return _CategoryItemCount
            End Get
        End Property

        Friend ReadOnly Property IsCategoryCollapsed As Boolean
            Get
                Return _IsCategoryCollapsed
            End Get
        End Property
    End Class

    Friend NotInheritable Class DRAVOLIOPropertyGridTokens
        Friend Const SurfaceRadiusDip As Single = 13.0F
        Friend Const HeaderHeightDip As Single = 38.0F
        Friend Const CategoryHeightDip As Single = 25.0F
        Friend Const RowHeightDip As Single = 29.0F
        Friend Const ContentInsetDip As Single = 10.0F
        Friend Const NameColumnWidthDip As Single = 145.0F
        Friend Const CellInsetDip As Single = 8.0F
        Friend Const SplitterStrokeDip As Single = 1.0F

        Friend Shared ReadOnly DesiredSizeDip As New SKSize(360.0F, 420.0F)
        Friend Shared ReadOnly MinimumSizeDip As New SKSize(260.0F, 220.0F)

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Any NaN, infinite, zero or negative DPI is treated as 1, so the DIP value passes through
        ''' unchanged; valid input simply multiplies, e.g. 29 DIP at 1.25 gives 36.25 px.
        ''' </summary>
        Friend Shared Function ToPx(valueDip As Single, dpi As Single) As Single
            If Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) OrElse dpi <= 0.0F Then dpi = 1.0F
            Return valueDip * dpi
        End Function

        ''' <summary>
        ''' No check for inverted results here; both this file's layout plan and the renderer test
        ''' the width and height afterwards.
        ''' </summary>
        Friend Shared Function ResolveGridRect(boundsPx As SKRect, dpi As Single) As SKRect
            Dim inset As Single = ToPx(ContentInsetDip, dpi)
            Dim headerHeight As Single = ToPx(HeaderHeightDip, dpi)
            Return New SKRect(boundsPx.Left + inset, boundsPx.Top + headerHeight, boundsPx.Right - inset, boundsPx.Bottom - inset)
        End Function

        ''' <summary>
        ''' NaN, infinite or negative offsets reset to 0; otherwise the offset is capped at content
        ''' height minus viewport height, e.g. content 500, viewport 300, offset 260 gives 200, and
        ''' content shorter than the viewport always gives 0.
        ''' </summary>
        Friend Shared Function NormalizeScrollOffset(offsetPx As Single, totalContentHeightPx As Single, viewportHeightPx As Single) As Single
            If Single.IsNaN(offsetPx) OrElse Single.IsInfinity(offsetPx) OrElse offsetPx < 0.0F Then Return 0.0F
            Dim maxOffset As Single = Math.Max(0.0F, totalContentHeightPx - Math.Max(0.0F, viewportHeightPx))
            If offsetPx > maxOffset Then Return maxOffset
            Return offsetPx
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOPropertyGridLayoutPlan
        ''' <summary>
        ''' Built once and shared; the desired and minimum sizes come from the token sizes so both
        ''' stay in step.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            DRAVOLIOPropertyGridTokens.DesiredSizeDip.Width,
            DRAVOLIOPropertyGridTokens.DesiredSizeDip.Height,
            320.0F,
            300.0F,
            DRAVOLIOPropertyGridTokens.MinimumSizeDip.Width,
            DRAVOLIOPropertyGridTokens.MinimumSizeDip.Height,
            150.0F,
            96.0F)

        Private ReadOnly _ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Private ReadOnly _PixelDpi As Single
        Private ReadOnly _MetricDpi As Single
        Private ReadOnly _GridRectPx As SKRect

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
            Get
                Return _ResponsiveProfile
            End Get
        End Property

        Friend ReadOnly Property PixelDpi As Single
            Get
                Return _PixelDpi
            End Get
        End Property

        Friend ReadOnly Property MetricDpi As Single
            Get
                Return _MetricDpi
            End Get
        End Property

        Friend ReadOnly Property GridRectPx As SKRect
            Get
                Return _GridRectPx
            End Get
        End Property

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile, metricDpi As Single, gridRectPx As SKRect)
            ' A null profile is replaced by one resolved from an empty context and empty size with
            ' the default size intent.
            Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            _ResponsiveProfile = resolvedProfile
            _PixelDpi = resolvedProfile.DpiScale
            ' Metric DPI is floored at 0.25, and the grid rect goes through SanitizeRect so thin
            ' rects become empty.
            _MetricDpi = Math.Max(0.25F, metricDpi)
            _GridRectPx = SanitizeRect(gridRectPx)
        End Sub

        Friend Shared Function Create(ctx As JalriRexContext, boundsPx As SKRect, sizeIntent As DRAVOLIOSize) As DRAVOLIOPropertyGridLayoutPlan
            Dim responsiveProfile As DRAVOLIOResponsiveLayoutProfile = DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, boundsPx, sizeIntent, Thresholds)
            ' Metric DPI is the profile's DPI scale times the mean of chrome and content scale,
            ' clamped to 0.64–1.2; DpiScale 1.5 with scales 0.9 and 0.7 gives 1.5 × 0.8 = 1.2.
            Dim metricDpi As Single = responsiveProfile.DpiScale * ClampScale((responsiveProfile.ChromeScale + responsiveProfile.ContentScale) * 0.5F, 0.64F, 1.2F)
            Dim gridRect As SKRect = DRAVOLIOPropertyGridTokens.ResolveGridRect(boundsPx, metricDpi)
            ' A collapsed profile empties the grid even when the bounds would fit one.
            If responsiveProfile.IsCollapsed OrElse gridRect.Width <= 1.0F OrElse gridRect.Height <= 1.0F Then
                gridRect = SKRect.Empty
            End If

            Return New DRAVOLIOPropertyGridLayoutPlan(responsiveProfile, metricDpi, gridRect)
        End Function

        Private Shared Function ClampScale(value As Single, minValue As Single, maxValue As Single) As Single
            ' Invalid or non-positive input yields 1.0 instead of being clamped to the range.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return Math.Max(minValue, Math.Min(maxValue, value))
        End Function

        Private Shared Function SanitizeRect(rect As SKRect) As SKRect
            ' Empty rects and rects of 1 pixel or less in either side normalize to SKRect.Empty.
            If rect.IsEmpty OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return SKRect.Empty
            Return rect
        End Function
    End Class
End Namespace
