' Base for layout nodes that keep an ordered list of child items and share the work of checking,
' sizing and placing them. The constructor drops null children but keeps their positions and the
' raw spacing value, so ValidateCommon can later report them into the measure context's
' diagnostics bag. Derived nodes implement Measure and Arrange on top of these helpers.
' CollectVisibleItems filters the children, BuildStackAxisAllocations turns each into desired and
' minimum main-axis lengths, the cross-axis helpers size and place along the other axis, and
' ArrangeChild either recurses into a nested node or emits one placement for a control.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Globalization
Imports SkiaSharp
Imports ZenleNor.Controls
Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Composition

    ''' <summary>
    ''' Function: DRAVOLIOLayoutNodeBase
    ''' Summary: Provides shared validation, child collection, measurement and arrangement helpers for layout nodes.
    '''          Aporta validación, colección de hijos, utilidades de medición y arrange compartidas para nodos de layout.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend MustInherit Class DRAVOLIOLayoutNodeBase
        Implements IMASLayoutNode

        ''' <summary>
        ''' Non-null children in the order the caller supplied them. Only the constructor adds to
        ''' this list.
        ''' </summary>
        Private ReadOnly _items As List(Of DRAVOLIOLayoutItem)
        ''' <summary>
        ''' Positions in the caller's original sequence where Nothing appeared. Nulls are counted
        ''' too, so for [a, Nothing, b] this holds 1.
        ''' </summary>
        Private ReadOnly _nullChildIndexes As List(Of Integer)
        ''' <summary>
        ''' Built on the first read of Items and reused after that. This stays consistent because
        ''' _items is filled only during construction.
        ''' </summary>
        Private _itemsSnapshot As DRAVOLIOLayoutItem()
        ''' <summary>
        ''' The spacing exactly as given, kept only so the InvalidSpacing diagnostic can show the
        ''' value the caller passed.
        ''' </summary>
        Private ReadOnly _rawSpacing As Single
        Private ReadOnly _hasInvalidSpacing As Boolean
        Private _Padding As DRAVOLIOLayoutThickness
        Private _Spacing As Single
        Private _DefaultAlignment As DRAVOLIOLayoutAlignment

        Public MustOverride Function Measure(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutNode.Measure

        Public MustOverride Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult Implements IMASLayoutNode.Arrange

        Friend ReadOnly Property Padding As DRAVOLIOLayoutThickness
            Get
                Return Me._Padding
            End Get
        End Property

        Friend ReadOnly Property Spacing As Single
            Get
                Return Me._Spacing
            End Get
        End Property

        Friend ReadOnly Property DefaultAlignment As DRAVOLIOLayoutAlignment
            Get
                Return Me._DefaultAlignment
            End Get
        End Property

        ''' <summary>
        ''' Spacing that is NaN, infinite or negative is stored as 0 and flagged for ValidateCommon
        ''' instead of throwing. Padding and alignment are stored without checks; padding is checked
        ''' later through HasInvalidValues.
        ''' </summary>
        Protected Sub New(children As IEnumerable(Of DRAVOLIOLayoutItem),
                          Optional spacing As Single = 0.0F,
                          Optional padding As DRAVOLIOLayoutThickness = Nothing,
                          Optional defaultAlignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch)
            Me._items = New List(Of DRAVOLIOLayoutItem)
            Me._nullChildIndexes = New List(Of Integer)
            Me._rawSpacing = spacing
            ' Example: spacing -4 gives a stored Spacing of 0 and raises the flag. Spacing 0 is
            ' valid and raises nothing.
            Me._hasInvalidSpacing = Single.IsNaN(spacing) OrElse Single.IsInfinity(spacing) OrElse spacing < 0.0F
            Me._Spacing = DRAVOLIOLayoutNodeBase.SafeNonNegative(spacing)
            Me._Padding = padding
            Me._DefaultAlignment = defaultAlignment

            ' A children argument of Nothing yields a node with no items and no null-child errors.
            If children Is Nothing Then Return

            Dim index As Integer = 0
            For Each child As DRAVOLIOLayoutItem In children
                If child Is Nothing Then
                    Me._nullChildIndexes.Add(index)
                Else
                    Me._items.Add(child)
                End If
                ' Advances for nulls as well as real children, so the recorded indexes match the
                ' caller's positions, not positions in Items.
                index += 1
            Next
        End Sub

        ''' <summary>
        ''' Derived classes get the same cached array on every read, in constructor order, with no
        ''' null entries.
        ''' </summary>
        Protected ReadOnly Property Items As DRAVOLIOLayoutItem()
            Get
                If Me._itemsSnapshot Is Nothing Then
                    Me._itemsSnapshot = Me._items.ToArray()
                End If
                Return Me._itemsSnapshot
            End Get
        End Property

        ''' <summary>
        ''' Does nothing without a context or a diagnostics bag. Otherwise it only appends errors
        ''' and never stops layout. The order is spacing, then one error per null child, then
        ''' padding, then margin and width and height policy for each item.
        ''' </summary>
        Protected Sub ValidateCommon(context As DRAVOLIOLayoutMeasureContext, nodeName As String)
            If context Is Nothing OrElse context.Diagnostics Is Nothing Then Return

            If Me._hasInvalidSpacing Then
                context.Diagnostics.AddError("DRAVOLIOLayout.InvalidSpacing",
                                             "Layout spacing must be a finite non-negative logical value.",
                                             "Node=" & nodeName & "; Value=" & Me._rawSpacing.ToString(CultureInfo.InvariantCulture))
            End If

            For Each nullIndex As Integer In Me._nullChildIndexes
                context.Diagnostics.AddError("DRAVOLIOLayout.NullChild",
                                             "A layout child was Nothing and was ignored.",
                                             "Node=" & nodeName & "; ChildIndex=" & nullIndex.ToString(CultureInfo.InvariantCulture))
            Next

            Dim currentPadding As DRAVOLIOLayoutThickness = Me.Padding
            ' The padding is checked only here; during layout, SafeLeft and the other side helpers
            ' sanitise each side independently.
            If currentPadding.HasInvalidValues Then
                context.Diagnostics.AddError("DRAVOLIOLayout.InvalidPadding",
                                             "Layout padding must use finite non-negative logical values.",
                                             "Node=" & nodeName)
            End If

            ' ItemIndex counts only stored items, while ChildIndex counts nulls too. For children
            ' [a, Nothing, b], the null reports ChildIndex 1 and b reports ItemIndex 1.
            Dim itemIndex As Integer = 0
            For Each item As DRAVOLIOLayoutItem In Me._items
                If item Is Nothing Then
                    itemIndex += 1
                    Continue For
                End If

                Dim margin As DRAVOLIOLayoutThickness = item.Margin
                If margin.HasInvalidValues Then
                    context.Diagnostics.AddError("DRAVOLIOLayout.InvalidMargin",
                                                 "Layout item margin must use finite non-negative logical values.",
                                                 "Node=" & nodeName & "; ItemIndex=" & itemIndex.ToString(CultureInfo.InvariantCulture))
                End If

                ' The two axes are checked separately, so an item with a bad policy on both axes
                ' produces two InvalidSizePolicy errors.
                ValidatePolicy(context, nodeName, itemIndex, "Width", item.WidthPolicy)
                ValidatePolicy(context, nodeName, itemIndex, "Height", item.HeightPolicy)
                itemIndex += 1
            Next
        End Sub

        ''' <summary>
        ''' Adds nothing for a missing policy or a valid one. It relies on the caller having already
        ''' checked context and Diagnostics for Nothing.
        ''' </summary>
        Private Shared Sub ValidatePolicy(context As DRAVOLIOLayoutMeasureContext,
                                          nodeName As String,
                                          itemIndex As Integer,
                                          axisName As String,
                                          policy As DRAVOLIOSizePolicy)
            If policy Is Nothing OrElse Not policy.HasInvalidValues Then Return
            context.Diagnostics.AddError("DRAVOLIOLayout.InvalidSizePolicy",
                                         "Layout size policy contains an invalid value.",
                                         "Node=" & nodeName &
                                         "; ItemIndex=" & itemIndex.ToString(CultureInfo.InvariantCulture) &
                                         "; Axis=" & axisName &
                                         "; Kind=" & policy.Kind.ToString())
        End Sub

        ''' <summary>
        ''' Maps NaN, either infinity and any negative value to 0 and keeps everything else. For
        ''' example, -2.5 becomes 0 and 12 stays 12.
        ''' </summary>
        Protected Shared Function SafeNonNegative(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

        ''' <summary>
        ''' Uses the same rule as SafeNonNegative, so a negative input also becomes 0 here, not only
        ''' non-finite values.
        ''' </summary>
        Protected Shared Function FiniteOrZero(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

        ''' <summary>
        ''' This and the next three helpers pass one side of the thickness through
        ''' DRAVOLIOLayoutThickness.SafeValue, so each edge is sanitised on its own.
        ''' </summary>
        Protected Shared Function SafeLeft(thickness As DRAVOLIOLayoutThickness) As Single
            Return DRAVOLIOLayoutThickness.SafeValue(thickness.Left)
        End Function

        Protected Shared Function SafeTop(thickness As DRAVOLIOLayoutThickness) As Single
            Return DRAVOLIOLayoutThickness.SafeValue(thickness.Top)
        End Function

        Protected Shared Function SafeRight(thickness As DRAVOLIOLayoutThickness) As Single
            Return DRAVOLIOLayoutThickness.SafeValue(thickness.Right)
        End Function

        Protected Shared Function SafeBottom(thickness As DRAVOLIOLayoutThickness) As Single
            Return DRAVOLIOLayoutThickness.SafeValue(thickness.Bottom)
        End Function

        ''' <summary>
        ''' An item's Stretch counts as unset when the node default is something else. With default
        ''' Center, an item with Stretch resolves to Center and an item with End stays End. With
        ''' default Stretch, each item keeps its own alignment. A null item gets the default.
        ''' </summary>
        Protected Function EffectiveAlignment(item As DRAVOLIOLayoutItem) As DRAVOLIOLayoutAlignment
            If item Is Nothing Then Return Me.DefaultAlignment
            If item.Alignment = DRAVOLIOLayoutAlignment.Stretch AndAlso Me.DefaultAlignment <> DRAVOLIOLayoutAlignment.Stretch Then
                Return Me.DefaultAlignment
            End If
            Return item.Alignment
        End Function

        ''' <summary>
        ''' Translates to the layout engine's cross-alignment enum. Stretch survives only when
        ''' stretchAllowed is True and otherwise becomes Start; Start and any unlisted value also
        ''' map to Start.
        ''' </summary>
        Private Shared Function ToNativeCrossAlignment(alignment As DRAVOLIOLayoutAlignment,
                                                       stretchAllowed As Boolean) As ZenleNor.Layout.DRAVOLIOLayoutCrossAlignment
            Select Case alignment
                Case DRAVOLIOLayoutAlignment.Center
                    Return ZenleNor.Layout.DRAVOLIOLayoutCrossAlignment.Center
                Case DRAVOLIOLayoutAlignment.End
                    Return ZenleNor.Layout.DRAVOLIOLayoutCrossAlignment.[End]
                Case DRAVOLIOLayoutAlignment.Stretch
                    If stretchAllowed Then Return ZenleNor.Layout.DRAVOLIOLayoutCrossAlignment.Stretch
                    Return ZenleNor.Layout.DRAVOLIOLayoutCrossAlignment.Start
                Case Else
                    Return ZenleNor.Layout.DRAVOLIOLayoutCrossAlignment.Start
            End Select
        End Function

        ''' <summary>
        ''' A Stretch or Fill size policy always fills, whatever the alignment. Otherwise filling
        ''' needs both Stretch alignment and a child that can grow. For example, an Auto policy with
        ''' Stretch alignment and canGrowCrossAxis False gives False.
        ''' </summary>
        Protected Shared Function ShouldFillCrossAxis(policy As DRAVOLIOSizePolicy,
                                                      alignment As DRAVOLIOLayoutAlignment,
                                                      canGrowCrossAxis As Boolean) As Boolean
            If policy IsNot Nothing AndAlso
               (policy.Kind = DRAVOLIOSizePolicyKind.Stretch OrElse
                policy.Kind = DRAVOLIOSizePolicyKind.Fill) Then Return True
            Return alignment = DRAVOLIOLayoutAlignment.Stretch AndAlso canGrowCrossAxis
        End Function

        ''' <summary>
        ''' Converts the alignment, with fillCrossAxis deciding whether Stretch is kept, and leaves
        ''' the rectangle geometry to DRAVOLIOLayoutStackGeometryResolver. verticalPrimaryAxis tells
        ''' the resolver which rectangle coordinates are the primary axis.
        ''' </summary>
        Protected Shared Function ResolveCompositionStackCrossBounds(crossStart As Single,
                                                                     primaryStart As Single,
                                                                     crossAvailable As Single,
                                                                     primaryLength As Single,
                                                                     desiredCrossLength As Single,
                                                                     alignment As DRAVOLIOLayoutAlignment,
                                                                     fillCrossAxis As Boolean,
                                                                     verticalPrimaryAxis As Boolean) As SKRect
            Return ZenleNor.Layout.DRAVOLIOLayoutStackGeometryResolver.ResolveCrossAxisBounds(crossStart,
                                                                                            primaryStart,
                                                                                            crossAvailable,
                                                                                            primaryLength,
                                                                                            desiredCrossLength,
                                                                                            ToNativeCrossAlignment(alignment, fillCrossAxis),
                                                                                            verticalPrimaryAxis)
        End Function

        ''' <summary>
        ''' Here fill is derived from the alignment alone, so Stretch is always passed on as
        ''' Stretch, whether or not the child can grow.
        ''' </summary>
        Protected Shared Function ResolveCompositionStackCrossBounds(crossStart As Single,
                                                                     primaryStart As Single,
                                                                     crossAvailable As Single,
                                                                     primaryLength As Single,
                                                                     desiredCrossLength As Single,
                                                                     alignment As DRAVOLIOLayoutAlignment,
                                                                     verticalPrimaryAxis As Boolean) As SKRect
            Dim fillCrossAxis As Boolean = alignment = DRAVOLIOLayoutAlignment.Stretch
            Return ResolveCompositionStackCrossBounds(crossStart,
                                                      primaryStart,
                                                      crossAvailable,
                                                      primaryLength,
                                                      desiredCrossLength,
                                                      alignment,
                                                      fillCrossAxis,
                                                      verticalPrimaryAxis)
        End Function

        ''' <summary>
        ''' When filling, the policy and preferred length are ignored and the sanitised available
        ''' length is used: available 120 gives 120, and NaN gives 0. Otherwise the normal policy
        ''' resolution applies.
        ''' </summary>
        Protected Shared Function ResolveCrossAxisLength(policy As DRAVOLIOSizePolicy,
                                                         preferred As Single,
                                                         available As Single,
                                                         fillCrossAxis As Boolean) As Single
            If fillCrossAxis Then Return Math.Max(0.0F, FiniteOrZero(available))
            Return ResolveLayoutLength(policy, preferred, available)
        End Function

        ''' <summary>
        ''' Example with an Auto policy, preferred 40, available 100 and Stretch alignment: if
        ''' canGrowCrossAxis is True the result is 100, and if False it is min(40, 100) = 40.
        ''' </summary>
        Protected Shared Function ResolveAlignedCrossAxisLength(policy As DRAVOLIOSizePolicy,
                                                                preferred As Single,
                                                                available As Single,
                                                                alignment As DRAVOLIOLayoutAlignment,
                                                                canGrowCrossAxis As Boolean) As Single
            Dim fillCrossAxis As Boolean = ShouldFillCrossAxis(policy, alignment, canGrowCrossAxis)
            Return ResolveCrossAxisLength(policy, preferred, available, fillCrossAxis)
        End Function

        ''' <summary>
        ''' Passes straight through to the stack geometry resolver, so derived nodes and other
        ''' Friend code share one main-axis offset rule.
        ''' </summary>
        Friend Shared Function ResolveCompositionStackMainOffset(extraPrimary As Single,
                                                                 alignment As ZenleNor.Layout.DRAVOLIOLayoutMainAlignment) As Single
            Return ZenleNor.Layout.DRAVOLIOLayoutStackGeometryResolver.ResolveMainOffset(extraPrimary, alignment)
        End Function

        ''' <summary>
        ''' Empty bounds, or padding that uses up all the width or height, yield SKRect.Empty
        ''' instead of an inverted rectangle. Bounds (0,0,100,50) with padding 10 on every side give
        ''' (10,10,90,40). Top and bottom padding of 30 would leave a height of -10, so the result
        ''' is Empty.
        ''' </summary>
        Protected Shared Function ResolveContentRect(bounds As SKRect, padding As DRAVOLIOLayoutThickness) As SKRect
            If bounds.IsEmpty Then Return SKRect.Empty

            Dim contentRect As SKRect = New SKRect(
                bounds.Left + SafeLeft(padding),
                bounds.Top + SafeTop(padding),
                bounds.Right - SafeRight(padding),
                bounds.Bottom - SafeBottom(padding))
            If contentRect.Width <= 0.0F OrElse contentRect.Height <= 0.0F Then Return SKRect.Empty
            Return contentRect
        End Function

        ''' <summary>
        ''' Keeps the input order and drops nulls and items whose IsVisibleForLayout is False. A
        ''' null input gives a new empty list, never Nothing.
        ''' </summary>
        Protected Shared Function CollectVisibleItems(items As IEnumerable(Of DRAVOLIOLayoutItem)) As List(Of DRAVOLIOLayoutItem)
            Dim result As New List(Of DRAVOLIOLayoutItem)()
            If items Is Nothing Then Return result

            For Each item As DRAVOLIOLayoutItem In items
                If item IsNot Nothing AndAlso item.IsVisibleForLayout Then
                    result.Add(item)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' For each item, measures preferred and minimum sizes against availableForMeasure and
        ''' picks the policy for the primary axis. It then resolves a desired length capped at
        ''' availablePrimary and a minimum no larger than desired. It also records the margins on
        ''' that axis (top and bottom when vertical, left and right otherwise), whether the policy
        ''' is Fill, and its weight. Allocations come out in input order, with nulls skipped.
        ''' </summary>
        Friend Function BuildStackAxisAllocations(visibleItems As IEnumerable(Of DRAVOLIOLayoutItem),
                                                  availableForMeasure As SKSize,
                                                  measureContext As DRAVOLIOLayoutMeasureContext,
                                                  verticalPrimaryAxis As Boolean,
                                                  availablePrimary As Single) As List(Of ZenleNor.Layout.DRAVOLIOLayoutAxisAllocation(Of DRAVOLIOLayoutItem))
            Dim result As New List(Of ZenleNor.Layout.DRAVOLIOLayoutAxisAllocation(Of DRAVOLIOLayoutItem))()
            If visibleItems Is Nothing Then Return result

            For Each item As DRAVOLIOLayoutItem In visibleItems
                If item Is Nothing Then Continue For

                Dim preferredSize As SKSize = ChildPreferredSize(item, availableForMeasure, measureContext)
                Dim minimumSize As SKSize = ChildMinimumSize(item, availableForMeasure, measureContext)
                Dim itemPolicy As DRAVOLIOSizePolicy = If(verticalPrimaryAxis, item.HeightPolicy, item.WidthPolicy)
                Dim desired As Single = ResolveLayoutLength(
                    itemPolicy,
                    If(verticalPrimaryAxis, preferredSize.Height, preferredSize.Width),
                    availablePrimary)
                ' Example, vertical with an Auto policy, preferred height 30, minimum 10 and
                ' availablePrimary 20: desired is min(30, 20) = 20 and minimum is min(10, 20, 20)
                ' = 10. A Fixed policy of 50 with 40 available gives 40 for both.
                Dim minimum As Single = ResolveMinimumLayoutLength(
                    itemPolicy,
                    If(verticalPrimaryAxis, minimumSize.Height, minimumSize.Width),
                    desired,
                    availablePrimary)

                result.Add(New ZenleNor.Layout.DRAVOLIOLayoutAxisAllocation(Of DRAVOLIOLayoutItem)(
                    item,
                    desired,
                    minimum,
                    If(verticalPrimaryAxis, SafeTop(item.Margin), SafeLeft(item.Margin)),
                    If(verticalPrimaryAxis, SafeBottom(item.Margin), SafeRight(item.Margin)),
                    itemPolicy.Kind = DRAVOLIOSizePolicyKind.Fill,
                    itemPolicy.SafeWeight()))
            Next

            Return result
        End Function

        ''' <summary>
        ''' A null item returns Empty. Without a caller context, a fallback is built from available
        ''' with no integration context.
        ''' </summary>
        Protected Shared Function ChildPreferredSize(item As DRAVOLIOLayoutItem,
                                                     available As SKSize,
                                                     context As DRAVOLIOLayoutMeasureContext) As SKSize
            If item Is Nothing Then Return SKSize.Empty

            Dim measureContext As DRAVOLIOLayoutMeasureContext =
                If(context, New DRAVOLIOLayoutMeasureContext(available, integrationContext:=Nothing))

            If item.Node IsNot Nothing Then
                ' A nested node is measured through its own Measure with a new context that keeps
                ' the integration context and the same diagnostics bag, so its ValidateCommon
                ' errors land in the shared bag.
                Return item.Node.Measure(New DRAVOLIOLayoutMeasureContext(available, measureContext.IntegrationContext, measureContext.Diagnostics))
            End If

            If item.Control IsNot Nothing Then
                ' A control's measured size is passed through each axis's policy ResolvePreferred
                ' before it is returned. An item with neither a node nor a control measures as
                ' Empty.
                Dim measured As SKSize = DRAVOLIOControlLayoutMeasurer.MeasurePreferred(item.Control, available, measureContext)
                Dim targetWidth As Single = item.WidthPolicy.ResolvePreferred(measured.Width)
                Dim targetHeight As Single = item.HeightPolicy.ResolvePreferred(measured.Height)
                Return New SKSize(targetWidth, targetHeight)
            End If

            Return SKSize.Empty
        End Function

        Protected Shared Function ChildMinimumSize(item As DRAVOLIOLayoutItem,
                                                   available As SKSize,
                                                   context As DRAVOLIOLayoutMeasureContext) As SKSize
            If item Is Nothing Then Return SKSize.Empty

            Dim measureContext As DRAVOLIOLayoutMeasureContext =
                If(context, New DRAVOLIOLayoutMeasureContext(available, integrationContext:=Nothing))

            ' Nested nodes report a zero minimum, so a stack allocation may shrink them to
            ' nothing. Policy rules for the minimum are applied later, in
            ' ResolveMinimumLayoutLength.
            If item.Node IsNot Nothing Then
                Return SKSize.Empty
            End If

            If item.Control IsNot Nothing Then
                Return DRAVOLIOControlLayoutMeasurer.MeasureMin(item.Control, available, measureContext)
            End If

            Return SKSize.Empty
        End Function

        ''' <summary>
        ''' With no size result, nested nodes are treated as growable and a null or empty item is
        ''' not. For a control, the answer is the registry's CanGrowWidth flag.
        ''' </summary>
        Protected Shared Function ChildCanGrowWidth(item As DRAVOLIOLayoutItem,
                                                    available As SKSize,
                                                    context As DRAVOLIOLayoutMeasureContext) As Boolean
            Dim result As DRAVOLIOSizeResult = ResolveChildSizeResult(item, available, context)
            If result Is Nothing Then Return item IsNot Nothing AndAlso item.Node IsNot Nothing
            Return result.CanGrowWidth
        End Function

        ''' <summary>
        ''' Same rule as ChildCanGrowWidth, applied to the height axis.
        ''' </summary>
        Protected Shared Function ChildCanGrowHeight(item As DRAVOLIOLayoutItem,
                                                     available As SKSize,
                                                     context As DRAVOLIOLayoutMeasureContext) As Boolean
            Dim result As DRAVOLIOSizeResult = ResolveChildSizeResult(item, available, context)
            If result Is Nothing Then Return item IsNot Nothing AndAlso item.Node IsNot Nothing
            Return result.CanGrowHeight
        End Function

        ''' <summary>
        ''' Returns Nothing for nested nodes and for items without a control, which is how the
        ''' CanGrow helpers tell those cases apart from controls. Controls are resolved through
        ''' DRAVOLIOIntrinsicSizeRegistry with their SizeIntent and a size context for available.
        ''' </summary>
        Private Shared Function ResolveChildSizeResult(item As DRAVOLIOLayoutItem,
                                                       available As SKSize,
                                                       context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeResult
            If item Is Nothing Then Return Nothing
            If item.Node IsNot Nothing Then Return Nothing
            If item.Control Is Nothing Then Return Nothing

            Dim measureContext As DRAVOLIOLayoutMeasureContext =
                If(context, New DRAVOLIOLayoutMeasureContext(available, integrationContext:=Nothing))
            Return DRAVOLIOIntrinsicSizeRegistry.Resolve(item.Control,
                                                   item.Control.SizeIntent,
                                                   measureContext.ToSizeContext(available))
        End Function

        ''' <summary>
        ''' A missing policy is treated as Auto, and every branch is capped at the sanitised
        ''' available length. Example: a Range policy of 20 to 60 with preferred 80 and available 50
        ''' clamps to 60, then caps to 50. Fixed 30 with NaN available gives 0. Fill and Stretch
        ''' ignore preferred and take everything available.
        ''' </summary>
        Protected Shared Function ResolveLayoutLength(policy As DRAVOLIOSizePolicy,
                                                      preferred As Single,
                                                      available As Single) As Single
            If policy Is Nothing Then policy = DRAVOLIOSizePolicy.Auto()

            Dim resolvedAvailable As Single = Math.Max(0.0F, FiniteOrZero(available))
            Select Case policy.Kind
                Case DRAVOLIOSizePolicyKind.Fixed
                    Return Math.Min(DRAVOLIOSizePolicy.SanitizeNonNegative(policy.Value), resolvedAvailable)
                Case DRAVOLIOSizePolicyKind.Range
                    Return Math.Min(DRAVOLIOSizePolicy.Clamp(preferred, policy.Min, policy.Max), resolvedAvailable)
                Case DRAVOLIOSizePolicyKind.Fill,
                     DRAVOLIOSizePolicyKind.Stretch
                    Return resolvedAvailable
                Case Else
                    Return Math.Min(DRAVOLIOSizePolicy.SanitizeNonNegative(preferred), resolvedAvailable)
            End Select
        End Function

        ''' <summary>
        ''' The base value is the fixed value for Fixed, the measured minimum raised to policy.Min
        ''' and clamped into the range for Range, and the measured minimum otherwise. It is then
        ''' capped by both available and preferred, so the minimum never exceeds the desired length.
        ''' Example: Range 20 to 60, measured 5, preferred 40, available 100 gives max(5, 20) = 20.
        ''' </summary>
        Protected Shared Function ResolveMinimumLayoutLength(policy As DRAVOLIOSizePolicy,
                                                             measuredMinimum As Single,
                                                             preferred As Single,
                                                             available As Single) As Single
            If policy Is Nothing Then policy = DRAVOLIOSizePolicy.Auto()

            Dim resolvedAvailable As Single = Math.Max(0.0F, FiniteOrZero(available))
            Dim resolvedPreferred As Single = Math.Max(0.0F, FiniteOrZero(preferred))
            Dim resolvedMinimum As Single = Math.Max(0.0F, FiniteOrZero(measuredMinimum))
            Dim resolved As Single

            Select Case policy.Kind
                Case DRAVOLIOSizePolicyKind.Fixed
                    resolved = DRAVOLIOSizePolicy.SanitizeNonNegative(policy.Value)
                Case DRAVOLIOSizePolicyKind.Range
                    resolved = DRAVOLIOSizePolicy.Clamp(Math.Max(resolvedMinimum, policy.Min), policy.Min, policy.Max)
                Case Else
                    resolved = resolvedMinimum
            End Select

            ' The cap by preferred comes after the cap by available. A Fixed value of 50 with
            ' preferred 30 therefore yields a minimum of 30.
            resolved = Math.Min(resolved, resolvedAvailable)
            resolved = Math.Min(resolved, resolvedPreferred)
            Return Math.Max(0.0F, resolved)
        End Function

        ''' <summary>
        ''' Null items, a null result and empty bounds produce nothing, so a zero-size slot emits no
        ''' placements, even for a nested node. No margin or alignment is applied here, and the
        ''' placement receives the bounds unchanged.
        ''' </summary>
        Protected Shared Sub ArrangeChild(item As DRAVOLIOLayoutItem,
                                          bounds As SKRect,
                                          context As DRAVOLIOLayoutArrangeContext,
                                          result As DRAVOLIOLayoutArrangeResult)
            If item Is Nothing OrElse result Is Nothing OrElse bounds.IsEmpty Then Return

            ' The fallback context is built from the child's own bounds when the caller passes
            ' none.
            Dim arrangeContext As DRAVOLIOLayoutArrangeContext =
                If(context, New DRAVOLIOLayoutArrangeContext(bounds, integrationContext:=Nothing))

            ' The node is checked before the control, so an item that has both is arranged as a
            ' nested node, and its placements are appended to the same result.
            If item.Node IsNot Nothing Then
                result.AddRange(item.Node.Arrange(arrangeContext.WithBoundsLogical(bounds)))
                Return
            End If

            If item.Control IsNot Nothing Then
                ' The control's intrinsic size is re-resolved against the final bounds size, not
                ' the measured size, and the slot is built from that resolution. The placement
                ' carries no clip rectangle.
                Dim sizeContext As DRAVOLIOSizeContext = arrangeContext.ToSizeContext(New SKSize(bounds.Width, bounds.Height))
                Dim sizeResult As DRAVOLIOSizeResult = DRAVOLIOIntrinsicSizeRegistry.Resolve(item.Control, item.Control.SizeIntent, sizeContext)
                Dim slot As DRAVOLIOLayoutSlot =
                    DRAVOLIOLayoutSlotFactory.CreateForResolvedSize(
                        item.Control,
                        bounds,
                        sizeResult,
                        0)

                result.Add(New DRAVOLIOLayoutPlacement(item.Control, bounds, Nothing, slot))
            End If
        End Sub

    End Class

End Namespace
