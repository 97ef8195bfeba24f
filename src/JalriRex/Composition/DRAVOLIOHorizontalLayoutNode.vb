' Lays out visible children left to right in a single row without wrapping. Measure reports a
' natural size: the sum of child widths, margins and gaps by the tallest child with its margins,
' both plus padding. Arrange first totals what non-fill children and all margins need, then splits
' the remaining width among Fill children by weight. Finally it places each child at a running x,
' with its height resolved and aligned inside the padded row. Items, Spacing and Padding come from
' the base class.
Imports SkiaSharp

Namespace JalriRex.Composition

    ''' <summary>
    ''' Horizontal flow and stack layout for controls and generic child layout nodes. It supports linear
    ''' ordering, MarginSpacing, and fixed/auto/fill sizing, and does not wrap.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOHorizontalLayoutNode
        Inherits DRAVOLIOLayoutNodeBase

        ''' <summary>
        ''' Children, spacing, padding and default alignment are held by the base class; this type
        ''' adds only horizontal measuring and placing.
        ''' </summary>
        Public Sub New(children As IEnumerable(Of DRAVOLIOLayoutItem),
                       Optional spacing As Single = 0.0F,
                       Optional padding As DRAVOLIOLayoutThickness = Nothing,
                       Optional defaultAlignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch)
            MyBase.New(children, spacing, padding, defaultAlignment)
        End Sub

        Public Overrides Function Measure(context As DRAVOLIOLayoutMeasureContext) As SKSize
            If context Is Nothing Then
                ' A missing context is replaced by one with an empty available size, so children
                ' are measured against zero space.
                context = New DRAVOLIOLayoutMeasureContext(SKSize.Empty, Nothing, Nothing)
            End If
            ValidateCommon(context, "DRAVOLIOHorizontalLayoutNode")

            ' Non-finite available sizes become zero before padding is removed, and the result
            ' cannot go negative: width 300 with horizontal padding 20 leaves 280 for children.
            Dim avail = New SKSize(Math.Max(0.0F, FiniteOrZero(context.AvailableSize.Width) - Padding.Horizontal),
                                   Math.Max(0.0F, FiniteOrZero(context.AvailableSize.Height) - Padding.Vertical))
            Dim totalW As Single = 0.0F
            Dim maxH As Single = 0.0F
            Dim visibleCount As Integer = 0

            For Each item In Items
                ' Null and hidden items are skipped here and in Arrange, so they take neither
                ' space nor a gap.
                If item IsNot Nothing AndAlso item.IsVisibleForLayout Then
                    Dim size = ChildPreferredSize(item, avail, context)
                    totalW += size.Width + item.Margin.Horizontal
                    maxH = Math.Max(maxH, size.Height + item.Margin.Vertical)
                    visibleCount += 1
                End If
            Next
            ' Gaps fall only between visible children: three visible children with spacing 8 add
            ' 16.
            If visibleCount > 1 Then totalW += Spacing * (visibleCount - 1)
            Return New SKSize(totalW + Padding.Horizontal, maxH + Padding.Vertical)
        End Function

        Public Overrides Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult
            Dim result As New DRAVOLIOLayoutArrangeResult()
            ' A null context or empty bounds gives an empty result with no placements.
            If context Is Nothing OrElse context.BoundsLogical.IsEmpty Then Return result

            Dim content As New SKRect(context.BoundsLogical.Left + SafeLeft(Padding),
                                      context.BoundsLogical.Top + SafeTop(Padding),
                                      context.BoundsLogical.Right - SafeRight(Padding),
                                      context.BoundsLogical.Bottom - SafeBottom(Padding))
            ' When padding consumes the whole bounds there is no room, so nothing is placed.
            If content.Width <= 0.0F OrElse content.Height <= 0.0F Then Return result

            Dim visible As New List(Of DRAVOLIOLayoutItem)()
            For Each item In Items
                If item IsNot Nothing AndAlso item.IsVisibleForLayout Then visible.Add(item)
            Next
            If visible.Count = 0 Then Return result

            ' In Arrange, negative spacing counts as zero.
            Dim safeSpacing As Single = Math.Max(0.0F, Me.Spacing)
            Dim totalSpacing As Single = If(visible.Count > 1, safeSpacing * (visible.Count - 1), 0.0F)
            Dim fixedWidth As Single = 0.0F
            Dim totalFillWeight As Single = 0.0F
            ' First pass: non-fill children use their resolved width plus margins, and fill
            ' children add weight and their margins.
            For Each item In visible
                ' Fill children add only their weight and margins in this pass, so their width
                ' comes out of what the others leave; a Stretch width resolves to the whole
                ' content width here.
                If item.WidthPolicy.Kind = DRAVOLIOSizePolicyKind.Fill Then
                    totalFillWeight += item.WidthPolicy.SafeWeight()
                    fixedWidth += item.Margin.Horizontal
                Else
                    ' Non-fill children are measured against the full content area, not against
                    ' the width still left.
                    Dim preferred = ChildPreferredSize(item, New SKSize(content.Width, content.Height), New DRAVOLIOLayoutMeasureContext(New SKSize(content.Width, content.Height), context.ThemeContext, context.Diagnostics))
                    fixedWidth += ResolveLength(item.WidthPolicy, preferred.Width, content.Width) + item.Margin.Horizontal
                End If
            Next
            ' Example: content 400, gaps totalling 10, and fixed widths plus margins of 90 leave
            ' 300, which fill weights 1 and 2 turn into 100 and 200; if the fixed part exceeds the
            ' content, the fill share is zero.
            Dim fillWidth As Single = Math.Max(0.0F, content.Width - totalSpacing - fixedWidth)
            Dim x As Single = content.Left

            For Each item In visible
                ' The left margin is added before the child, and the right margin plus spacing
                ' after it, so x stays at the next child's outer left edge.
                x += item.Margin.Left
                ' Measured again here because the first pass keeps no sizes.
                Dim preferred = ChildPreferredSize(item, New SKSize(content.Width, content.Height), New DRAVOLIOLayoutMeasureContext(New SKSize(content.Width, content.Height), context.ThemeContext, context.Diagnostics))
                Dim w As Single
                If item.WidthPolicy.Kind = DRAVOLIOSizePolicyKind.Fill Then
                    w = If(totalFillWeight > 0.0F, fillWidth * (item.WidthPolicy.SafeWeight() / totalFillWeight), 0.0F)
                Else
                    w = ResolveLength(item.WidthPolicy, preferred.Width, content.Width)
                End If
                Dim availH As Single = Math.Max(0.0F, content.Height - item.Margin.Vertical)
                Dim h As Single = ResolveLength(item.HeightPolicy, preferred.Height, availH)
                ' Stretch alignment or a Stretch or Fill height policy makes the child fill the
                ' row height minus its vertical margins; otherwise its resolved height is capped
                ' at that.
                If item.Alignment = DRAVOLIOLayoutAlignment.Stretch OrElse item.HeightPolicy.Kind = DRAVOLIOSizePolicyKind.Stretch OrElse item.HeightPolicy.Kind = DRAVOLIOSizePolicyKind.Fill Then
                    h = availH
                Else
                    h = Math.Min(h, availH)
                End If
                ' The vertical offset starts below the top margin; Center and End alignment shift
                ' the child down within availH.
                Dim y As Single = ResolveAlignedY(content.Top + item.Margin.Top, availH, h, item.Alignment)
                Dim bounds As New SKRect(x, y, x + w, y + h)
                ArrangeChild(item, bounds, context, result)
                x += w + item.Margin.Right + safeSpacing
            Next
            Return result
        End Function

        ''' <summary>
        ''' Turns a policy into a length no larger than the available space: null means Auto, Fixed
        ''' uses its value, Range clamps the preferred length, Fill and Stretch take everything, and
        ''' any other kind uses the preferred length. Example: Range 50..120 with preferred 200 and
        ''' available 100 gives 100.
        ''' </summary>
        Private Shared Function ResolveLength(policy As DRAVOLIOSizePolicy, preferred As Single, available As Single) As Single
            If policy Is Nothing Then policy = DRAVOLIOSizePolicy.Auto()
            Select Case policy.Kind
                Case DRAVOLIOSizePolicyKind.Fixed
                    Return Math.Min(DRAVOLIOSizePolicy.SanitizeNonNegative(policy.Value), Math.Max(0.0F, available))
                Case DRAVOLIOSizePolicyKind.Range
                    Return Math.Min(DRAVOLIOSizePolicy.Clamp(preferred, policy.Min, policy.Max), Math.Max(0.0F, available))
                Case DRAVOLIOSizePolicyKind.Fill, DRAVOLIOSizePolicyKind.Stretch
                    Return Math.Max(0.0F, available)
                Case Else
                    Return Math.Min(DRAVOLIOSizePolicy.SanitizeNonNegative(preferred), Math.Max(0.0F, available))
            End Select
        End Function

        ''' <summary>
        ''' Center example: available 40 and height 20 give top + 10. A child taller than the space
        ''' stays at top because the offset is clamped at zero, and any alignment other than Center
        ''' or End uses top.
        ''' </summary>
        Private Shared Function ResolveAlignedY(top As Single, available As Single, height As Single, alignment As DRAVOLIOLayoutAlignment) As Single
            Select Case alignment
                Case DRAVOLIOLayoutAlignment.Center
                    Return top + Math.Max(0.0F, (available - height) / 2.0F)
                Case DRAVOLIOLayoutAlignment.[End]
                    Return top + Math.Max(0.0F, available - height)
                Case Else
                    Return top
            End Select
        End Function
    End Class

End Namespace
