' Holds the settings for an optional group box inside a panel shell's content area, and turns them
' into geometry and into a DRAVOLIOGroupBox control. The Use, UseForContentBody,
' UseForScrollableArea and Disable switches return the same instance, so calls can be chained. The
' SetOuterInset and SetPadding setters clamp each value when it is stored. ApplyOuterInset shrinks
' a region by the outer insets, and ResolveInnerContentBoundsPx then removes the header height and
' padding to give the child area. Inset and padding values are also clamped again when they are
' read, so a negative, NaN or infinite value counts as zero. Any rectangle that ends up 1 px or
' less wide or high becomes SKRect.Empty.
Option Strict On

Imports ZenleNor.Controls
Imports SkiaSharp

Namespace ZenleNor.Application
    Friend NotInheritable Class DRAVOLIOApplicationPanelShellContentGroupBox

        ''' <summary>
        ''' ToGroupBoxSurface maps this enum onto DRAVOLIOGroupBoxSurfaceSource, and Acrylic is both
        ''' the default and the fallback for undefined values.
        ''' </summary>
        Friend Enum SurfaceKind
            Acrylic
            Plain
            TransparentFrame
        End Enum

        ''' <summary>
        ''' ToGroupBoxBorderRecipe maps this enum, and any value other than AcrylicSurface becomes
        ''' ListSurface.
        ''' </summary>
        Friend Enum BorderRecipeKind
            ListSurface
            AcrylicSurface
        End Enum

        ''' <summary>
        ''' The explicit values run from 1 to 6, and ToGroupBoxBorderStrength maps them by name. An
        ''' integer cast to this enum outside 1 to 5 ends up as Level6.
        ''' </summary>
        Friend Enum BorderStrengthKind
            Level1 = 1
            Level2 = 2
            Level3 = 3
            Level4 = 4
            Level5 = 5
            Level6 = 6
        End Enum

        ''' <summary>
        ''' Only UseForScrollableArea and UseForContentBody change Placement, and neither the
        ''' geometry helpers nor CreateControl read it.
        ''' </summary>
        Friend Enum PlacementKind
            ' Boc noi dung chung, nay dung gan header/content body trong hinh.
            ContentBody

            ' Vung cuon rieng, nay dung cho Application Picker.
            ScrollableArea
        End Enum


        ''' <summary>
        ''' Starts as False. Use and both UseFor methods set it to True, and Disable sets it back;
        ''' the geometry helpers and CreateControl do not read it.
        ''' </summary>
        Friend Property Enabled As Boolean = False

        ' Tieu de của GroupBox. Khi Enabled = False thì không cần dùng.
        Friend Property Title As String = String.Empty

        ' Bề mặt nền của GroupBox.
        Friend Property Surface As SurfaceKind = SurfaceKind.Acrylic

        ' Loại đường viền dùng cho GroupBox.
        Friend Property BorderRecipe As BorderRecipeKind = BorderRecipeKind.ListSurface

        ' Độ đậm/nhạt của đường viền. Số càng cao thì càng đậm/nổi hơn.
        Friend Property BorderStrength As BorderStrengthKind = BorderStrengthKind.Level3

        ' Cách GroupBox sẽ được đặt trong vùng nội dung.
        Friend Property Placement As PlacementKind = PlacementKind.ContentBody

        ' Vẽ bóng của GroupBox.
        Friend Property DrawShadow As Boolean = False

        ' Vẽ viền của GroupBox.
        Friend Property DrawPremiumBorder As Boolean = True

        ' Vẽ đường kẻ phân tách dưới phần tiêu đề.
        Friend Property DrawSeparator As Boolean = False

        ' Kiểm tra việc luôn dành chỗ cho phần tiêu đề.
        Friend Property ReserveHeaderWhenEmpty As Boolean = False


        ' Khoảng cách bên ngoài so với vùng nội dung chung.
        Friend Property OuterInsetLeftPx As Single = 0

        ''' <summary>
        ''' Assigning these properties directly skips the clamp in SetOuterInset, but
        ''' ApplyOuterInset passes each value through SafeNonNegative again when it reads it.
        ''' </summary>
        Friend Property OuterInsetTopPx As Single = 0

        Friend Property OuterInsetRightPx As Single = 0

        Friend Property OuterInsetBottomPx As Single = 0


        ' Khoảng cách bên trong, từ viền GroupBox tới vùng nội dung con.
        Friend Property PaddingLeftPx As Single = DRAVOLIOApplicationSurfaceSizeTokens.PanelShellContentGroupBoxPaddingHorizontalPx

        ''' <summary>
        ''' Left and right share the horizontal token, while top and bottom each have their own
        ''' token. Values are pixels, and CreateControl divides them by the DPI scale.
        ''' </summary>
        Friend Property PaddingTopPx As Single = DRAVOLIOApplicationSurfaceSizeTokens.PanelShellContentGroupBoxPaddingTopPx

        Friend Property PaddingRightPx As Single = DRAVOLIOApplicationSurfaceSizeTokens.PanelShellContentGroupBoxPaddingHorizontalPx

        Friend Property PaddingBottomPx As Single = DRAVOLIOApplicationSurfaceSizeTokens.PanelShellContentGroupBoxPaddingBottomPx


        ''' <summary>
        ''' Enables the box and replaces Title only when an argument is passed. Nothing keeps the
        ''' current title, but an empty string does overwrite it. Placement is left unchanged.
        ''' </summary>
        Friend Function Use(Optional title As String = Nothing) As DRAVOLIOApplicationPanelShellContentGroupBox
            Enabled = True
            If title IsNot Nothing Then
                Me.Title = title
            End If

            Return Me
        End Function

        ''' <summary>
        ''' Calls Use first, so the title rule is the same, and then forces the scrollable
        ''' placement.
        ''' </summary>
        Friend Function UseForScrollableArea(Optional title As String = Nothing) As DRAVOLIOApplicationPanelShellContentGroupBox
            Use(title)
            Placement = PlacementKind.ScrollableArea
            Return Me
        End Function

        Friend Function UseForContentBody(Optional title As String = Nothing) As DRAVOLIOApplicationPanelShellContentGroupBox
            Use(title)
            Placement = PlacementKind.ContentBody
            Return Me
        End Function

        ''' <summary>
        ''' Only clears Enabled. Title, placement, insets and padding are kept, so a later Use
        ''' brings back the same configuration.
        ''' </summary>
        Friend Function Disable() As DRAVOLIOApplicationPanelShellContentGroupBox
            Enabled = False
            Return Me
        End Function

        Friend Sub SetOuterInset(allPx As Single)
            Me.SetOuterInset(allPx, allPx, allPx, allPx)
        End Sub

        ''' <summary>
        ''' The horizontal value goes to left and right, and the vertical value to top and bottom;
        ''' for example, (8, 4) stores 8, 4, 8, 4.
        ''' </summary>
        Friend Sub SetOuterInset(horizontalPx As Single, verticalPx As Single)
            Me.SetOuterInset(horizontalPx, verticalPx, horizontalPx, verticalPx)
        End Sub

        ''' <summary>
        ''' Every overload ends here, so the clamp lives in one place: -3 or NaN is stored as 0.
        ''' </summary>
        Friend Sub SetOuterInset(leftPx As Single, topPx As Single, rightPx As Single, bottomPx As Single)
            OuterInsetLeftPx = SafeNonNegative(leftPx)
            OuterInsetTopPx = SafeNonNegative(topPx)
            OuterInsetRightPx = SafeNonNegative(rightPx)
            OuterInsetBottomPx = SafeNonNegative(bottomPx)
        End Sub

        Friend Sub SetPadding(allPx As Single)
            Me.SetPadding(allPx, allPx, allPx, allPx)
        End Sub

        Friend Sub SetPadding(horizontalPx As Single, verticalPx As Single)
            Me.SetPadding(horizontalPx, verticalPx, horizontalPx, verticalPx)
        End Sub

        Friend Sub SetPadding(leftPx As Single, topPx As Single, rightPx As Single, bottomPx As Single)
            PaddingLeftPx = SafeNonNegative(leftPx)
            PaddingTopPx = SafeNonNegative(topPx)
            PaddingRightPx = SafeNonNegative(rightPx)
            PaddingBottomPx = SafeNonNegative(bottomPx)
        End Sub


        ''' <summary>
        ''' Example: bounds (0,0,200,100) with 10 on every side gives (10,10,190,90). With left 150
        ''' and right 60 on a width of 200, Right becomes 140, which is less than Left, so the width
        ''' is negative and Empty is returned.
        ''' </summary>
        Friend Function ApplyOuterInset(boundsPx As SKRect) As SKRect
            If Not IsUsableBounds(boundsPx) Then Return SKRect.Empty

            Dim result = New SKRect(
                boundsPx.Left + SafeNonNegative(OuterInsetLeftPx),
                boundsPx.Top + SafeNonNegative(OuterInsetTopPx),
                boundsPx.Right - SafeNonNegative(OuterInsetRightPx),
                boundsPx.Bottom - SafeNonNegative(OuterInsetBottomPx))

            If Not IsUsableBounds(result) Then Return SKRect.Empty

            Return result
        End Function

        ''' <summary>
        ''' The header height is added only on the top edge, before the top padding. Example: with
        ''' no title, ReserveHeaderWhenEmpty False and 12 px padding, (0,0,300,200) gives
        ''' (12,12,288,188). The dpi argument is used as a scale factor.
        ''' </summary>
        Friend Function ResolveInnerContentBoundsPx(groupBoxBoundsPx As SKRect, dpi As Single) As SKRect
            If Not IsUsableBounds(groupBoxBoundsPx) Then Return SKRect.Empty

            Dim scale = NormalizeDpi(dpi)
            ' The header height is 0 unless Title has visible text or ReserveHeaderWhenEmpty is
            ' True.
            Dim headerHeight = ResolveHeaderHeightPx(scale)

            Dim result = New SKRect(
                groupBoxBoundsPx.Left + SafeNonNegative(PaddingLeftPx),
                groupBoxBoundsPx.Top + headerHeight + SafeNonNegative(PaddingTopPx),
                groupBoxBoundsPx.Right - SafeNonNegative(PaddingRightPx),
                groupBoxBoundsPx.Bottom - SafeNonNegative(PaddingBottomPx))

            If Not IsUsableBounds(result) Then Return SKRect.Empty

            Return result
        End Function

        ''' <summary>
        ''' Scales the logical bounds up to pixels, resolves them there and divides back, so the
        ''' pixel padding shrinks in logical units. At scale 2, logical (0,0,150,100) becomes
        ''' (0,0,300,200) px, and 12 px of padding becomes 6 logical units. The size check at entry
        ''' uses logical units.
        ''' </summary>
        Friend Function ResolveInnerContentBoundsLogical(groupBoxBoundsLogical As SKRect, dpi As Single) As SKRect
            If Not IsUsableBounds(groupBoxBoundsLogical) Then Return SKRect.Empty

            Dim scale = NormalizeDpi(dpi)
            Dim boundsPx = New SKRect(
                groupBoxBoundsLogical.Left * scale,
                groupBoxBoundsLogical.Top * scale,
                groupBoxBoundsLogical.Right * scale,
                groupBoxBoundsLogical.Bottom * scale)

            ' The scale is already normalized, so NormalizeDpi inside ResolveInnerContentBoundsPx
            ' leaves it as it is.
            Dim innerPx = ResolveInnerContentBoundsPx(boundsPx, scale)
            If Not IsUsableBounds(innerPx) Then Return SKRect.Empty

            Return New SKRect(
                innerPx.Left / scale,
                innerPx.Top / scale,
                innerPx.Right / scale,
                innerPx.Bottom / scale)
        End Function

        ''' <summary>
        ''' Builds a new control on every call, and a Nothing title becomes an empty string. Padding
        ''' is converted from pixels to logical units, so 12 px at scale 1.5 becomes 8. Outer
        ''' insets, Placement and Enabled are not copied onto the control.
        ''' </summary>
        Friend Function CreateControl(dpi As Single) As DRAVOLIOGroupBox
            Dim scale = NormalizeDpi(dpi)

            Dim result = DRAVOLIOGroupBox.Create(If(Title, String.Empty))
            result.SurfaceSource = ToGroupBoxSurface(Surface)
            result.BorderRecipe = ToGroupBoxBorderRecipe(BorderRecipe)
            result.BorderStrength = ToGroupBoxBorderStrength(BorderStrength)
            result.DrawShadow = DrawShadow
            result.DrawPremiumBorder = DrawPremiumBorder
            result.DrawSeparator = DrawSeparator
            result.ReserveHeaderWhenEmpty = ReserveHeaderWhenEmpty
            result.PaddingLeft = SafeNonNegative(PaddingLeftPx) / scale
            result.PaddingTop = SafeNonNegative(PaddingTopPx) / scale
            result.PaddingRight = SafeNonNegative(PaddingRightPx) / scale
            result.PaddingBottom = SafeNonNegative(PaddingBottomPx) / scale

            Return result
        End Function


        ''' <summary>
        ''' The parameter receives the normalized scale, not a raw DPI. A title of only whitespace
        ''' counts as no title, and in that case only ReserveHeaderWhenEmpty keeps the header
        ''' height.
        ''' </summary>
        Private Function ResolveHeaderHeightPx(dpi As Single) As Single
            If ReserveHeaderWhenEmpty Then Return Values.GroupBoxTokens.HeaderHeight * dpi
            If Not String.IsNullOrWhiteSpace(Title) Then Return Values.GroupBoxTokens.HeaderHeight * dpi
            Return 0
        End Function

        Private Shared Function ToGroupBoxSurface(value As SurfaceKind) As DRAVOLIOGroupBoxSurfaceSource
            Select Case value
                Case SurfaceKind.Plain
                    Return DRAVOLIOGroupBoxSurfaceSource.Plain
                Case SurfaceKind.TransparentFrame
                    Return DRAVOLIOGroupBoxSurfaceSource.TransparentFrame
                ' This branch covers Acrylic and any undefined value.
                Case Else
                    Return DRAVOLIOGroupBoxSurfaceSource.Acrylic
            End Select
        End Function

        Private Shared Function ToGroupBoxBorderRecipe(value As BorderRecipeKind) As DRAVOLIOGroupBoxBorderRecipe
            Select Case value
                Case BorderRecipeKind.AcrylicSurface
                    Return DRAVOLIOGroupBoxBorderRecipe.AcrylicSurface
                Case Else
                    Return DRAVOLIOGroupBoxBorderRecipe.ListSurface
            End Select
        End Function

        Private Shared Function ToGroupBoxBorderStrength(value As BorderStrengthKind) As DRAVOLIOGroupBoxBorderStrength
            Select Case value
                Case BorderStrengthKind.Level1
                    Return DRAVOLIOGroupBoxBorderStrength.Level1
                Case BorderStrengthKind.Level2
                    Return DRAVOLIOGroupBoxBorderStrength.Level2
                Case BorderStrengthKind.Level3
                    Return DRAVOLIOGroupBoxBorderStrength.Level3
                Case BorderStrengthKind.Level4
                    Return DRAVOLIOGroupBoxBorderStrength.Level4
                Case BorderStrengthKind.Level5
                    Return DRAVOLIOGroupBoxBorderStrength.Level5
                ' This branch covers Level6 and any value outside the defined range.
                Case Else
                    Return DRAVOLIOGroupBoxBorderStrength.Level6
            End Select
        End Function


        ''' <summary>
        ''' A negative, NaN or positive or negative infinite value becomes 0, and every other value
        ''' passes through unchanged.
        ''' </summary>
        Private Shared Function SafeNonNegative(value As Single) As Single
            If value < 0 OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0
            Return value
        End Function

        ''' <summary>
        ''' Any value at or below 0, or not finite, becomes 1. This keeps the divisions by scale in
        ''' ResolveInnerContentBoundsLogical and CreateControl away from zero.
        ''' </summary>
        Private Shared Function NormalizeDpi(value As Single) As Single
            If value <= 0 OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 1
            Return value
        End Function

        ''' <summary>
        ''' Width and height must both be strictly greater than 1, so a 1 px strip is rejected. An
        ''' inverted rectangle has a negative width or height and fails too.
        ''' </summary>
        Private Shared Function IsUsableBounds(bounds As SKRect) As Boolean
            Return Not bounds.IsEmpty AndAlso bounds.Width > 1 AndAlso bounds.Height > 1
        End Function

    End Class
End Namespace
