' Stacks visible children top to bottom in a single column without wrapping. Measure reports a
' natural size: the widest child with its margins, by the sum of child heights, margins and gaps,
' both plus padding. Arrange first totals what non-fill children and all margins need vertically,
' then divides the remaining height among Fill children by weight. Finally it places each child at
' a running y, with its width resolved and aligned inside the padded column. Items, Spacing and
' Padding come from the base class.
Imports SkiaSharp

Namespace JalriRex.Composition

    ''' <summary>
    ''' Vertical flow and stack layout for controls and generic child layout nodes. It supports linear
    ''' ordering, MarginSpacing, and fixed/auto/fill sizing, and does not wrap.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOVerticalLayoutNode
        Inherits DRAVOLIOLayoutNodeBase

        ''' <summary>
        ''' All constructor arguments go to the base class; this type supplies only the vertical
        ''' measuring and placing.
        ''' </summary>
        Public Sub New(children As IEnumerable(Of DRAVOLIOLayoutItem),
                       Optional spacing As Single = 0.0F,
                       Optional padding As DRAVOLIOLayoutThickness = Nothing,
                       Optional defaultAlignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch)
            MyBase.New(children, spacing, padding, defaultAlignment)
        End Sub

        Public Overrides Function Measure(context As DRAVOLIOLayoutMeasureContext) As SKSize
            If context Is Nothing Then
                ' Without a context, children are measured against an empty available size.
                context = New DRAVOLIOLayoutMeasureContext(SKSize.Empty, Nothing, Nothing)
            End If
            ValidateCommon(context, "DRAVOLIOVerticalLayoutNode")

            ' Infinite or NaN available sizes count as zero, and padding is subtracted with a
            ' floor of zero: height 500 with vertical padding 40 leaves 460.
            Dim avail = New SKSize(Math.Max(0.0F, FiniteOrZero(context.AvailableSize.Width) - Padding.Horizontal),
                                   Math.Max(0.0F, FiniteOrZero(context.AvailableSize.Height) - Padding.Vertical))
            Dim maxW As Single = 0.0F
            Dim totalH As Single = 0.0F
            Dim visibleCount As Integer = 0

            For Each item In Items
                ' Null or hidden items are ignored here and in Arrange, so they reserve no height
                ' and add no gap.
                If item IsNot Nothing AndAlso item.IsVisibleForLayout Then
                    Dim size = ChildPreferredSize(item, avail, context)
                    maxW = Math.Max(maxW, size.Width + item.Margin.Horizontal)
                    totalH += size.Height + item.Margin.Vertical
                    visibleCount += 1
                End If
            Next
            ' Only gaps between visible children count: four visible children with spacing 6 add
            ' 18.
            If visibleCount > 1 Then totalH += Spacing * (visibleCount - 1)
            Return New SKSize(maxW + Padding.Horizontal, totalH + Padding.Vertical)
        End Function

        Public Overrides Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult
            Dim result As New DRAVOLIOLayoutArrangeResult()
            ' A null context or empty bounds yields no placements.
            If context Is Nothing OrElse context.BoundsLogical.IsEmpty Then Return result

            Dim content As New SKRect(context.BoundsLogical.Left + SafeLeft(Padding),
                                      context.BoundsLogical.Top + SafeTop(Padding),
                                      context.BoundsLogical.Right - SafeRight(Padding),
                                      context.BoundsLogical.Bottom - SafeBottom(Padding))
            ' Padding that leaves no positive width or height means nothing is placed.
            If content.Width <= 0.0F OrElse content.Height <= 0.0F Then Return result

            Dim visible As New List(Of DRAVOLIOLayoutItem)()
            For Each item In Items
                If item IsNot Nothing AndAlso item.IsVisibleForLayout Then visible.Add(item)
            Next
            If visible.Count = 0 Then Return result

            ' In Arrange, negative spacing is treated as zero.
            Dim safeSpacing As Single = Math.Max(0.0F, Me.Spacing)
            Dim totalSpacing As Single = If(visible.Count > 1, safeSpacing * (visible.Count - 1), 0.0F)
            Dim fixedHeight As Single = 0.0F
            Dim totalFillWeight As Single = 0.0F
            ' First pass: non-fill children use their resolved height plus margins, and fill
            ' children add weight and their margins.
            For Each item In visible
                ' Fill children contribute only weight and margins in this pass, so their heights
                ' are taken from the leftover space; a Stretch height resolves to the full content
                ' height here.
                If item.HeightPolicy.Kind = DRAVOLIOSizePolicyKind.Fill Then
                    totalFillWeight += item.HeightPolicy.SafeWeight()
                    fixedHeight += item.Margin.Vertical
                Else
                    ' Each non-fill child is measured against the full content area, regardless of
                    ' how much height earlier children used.
                    Dim preferred = ChildPreferredSize(item, New SKSize(content.Width, content.Height), New DRAVOLIOLayoutMeasureContext(New SKSize(content.Width, content.Height), context.ThemeContext, context.Diagnostics))
                    fixedHeight += ResolveLength(item.HeightPolicy, preferred.Height, content.Height) + item.Margin.Vertical
                End If
            Next
            ' Example: content height 300, gaps totalling 20 and fixed heights plus margins of 130
            ' leave 150, which fill weights 2 and 1 split into 100 and 50; a negative remainder
            ' becomes zero.
            Dim fillHeight As Single = Math.Max(0.0F, content.Height - totalSpacing - fixedHeight)
            Dim y As Single = content.Top

            For Each item In visible
                ' y moves past the top margin before the child and past the bottom margin and
                ' spacing after it, so it stays at the next child's outer top edge.
                y += item.Margin.Top
                ' Measured again here because the first pass stores no sizes.
                Dim preferred = ChildPreferredSize(item, New SKSize(content.Width, content.Height), New DRAVOLIOLayoutMeasureContext(New SKSize(content.Width, content.Height), context.ThemeContext, context.Diagnostics))
                Dim h As Single
                If item.HeightPolicy.Kind = DRAVOLIOSizePolicyKind.Fill Then
                    h = If(totalFillWeight > 0.0F, fillHeight * (item.HeightPolicy.SafeWeight() / totalFillWeight), 0.0F)
                Else
                    h = ResolveLength(item.HeightPolicy, preferred.Height, content.Height)
                End If
                Dim availW As Single = Math.Max(0.0F, content.Width - item.Margin.Horizontal)
                Dim w As Single = ResolveLength(item.WidthPolicy, preferred.Width, availW)
                ' Stretch alignment or a Stretch or Fill width policy gives the child the column
                ' width minus its horizontal margins; otherwise its resolved width is capped at
                ' that.
                If item.Alignment = DRAVOLIOLayoutAlignment.Stretch OrElse item.WidthPolicy.Kind = DRAVOLIOSizePolicyKind.Stretch OrElse item.WidthPolicy.Kind = DRAVOLIOSizePolicyKind.Fill Then
                    w = availW
                Else
                    w = Math.Min(w, availW)
                End If
                ' The horizontal offset starts after the left margin; Center and End alignment
                ' move the child right within availW.
                Dim x As Single = ResolveAlignedX(content.Left + item.Margin.Left, availW, w, item.Alignment)
                Dim bounds As New SKRect(x, y, x + w, y + h)
                ArrangeChild(item, bounds, context, result)
                y += h + item.Margin.Bottom + safeSpacing
            Next
            Return result
        End Function

        ''' <summary>
        ''' Maps a policy to a length capped by the available space: null is treated as Auto, Fixed
        ''' uses its value, Range clamps the preferred length to its bounds, Fill and Stretch take
        ''' the whole space, and any other kind uses the preferred length. Example: Fixed 80 with
        ''' available 60 gives 60.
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
        ''' End example: available 100 and width 30 give left + 70. Overwide children stay at left
        ''' because the gap is floored at zero, and any alignment other than Center or End returns
        ''' left.
        ''' </summary>
        Private Shared Function ResolveAlignedX(left As Single, available As Single, width As Single, alignment As DRAVOLIOLayoutAlignment) As Single
            Select Case alignment
                Case DRAVOLIOLayoutAlignment.Center
                    Return left + Math.Max(0.0F, (available - width) / 2.0F)
                Case DRAVOLIOLayoutAlignment.[End]
                    Return left + Math.Max(0.0F, available - width)
                Case Else
                    Return left
            End Select
        End Function
    End Class

End Namespace
