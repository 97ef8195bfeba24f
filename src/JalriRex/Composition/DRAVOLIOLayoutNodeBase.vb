' Base for container nodes that hold layout items. The constructor splits the children into usable
' items and the positions of Nothing entries, and clamps spacing while keeping the raw value.
' ValidateCommon later turns those records, and any bad padding, margins or size policies, into
' Error diagnostics in the measure context. The shared helpers let subclasses measure a child and
' emit its placement: a nested node is measured or arranged recursively, while a control is
' measured by DRAVOLIOControlLayoutMeasurer and resolved through its size policies. Subclasses
' supply Measure and Arrange.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports SkiaSharp

Namespace JalriRex.Composition
Public MustInherit Class DRAVOLIOLayoutNodeBase
    Implements IMASLayoutNode

    ''' <summary>
    ''' Holds only the non-null children, in their original order.
    ''' </summary>
    Private ReadOnly _items As New List(Of DRAVOLIOLayoutItem)()
    ''' <summary>
    ''' Positions of Nothing children in the original sequence, kept for the NullChild diagnostics.
    ''' </summary>
    Private ReadOnly _nullChildIndexes As New List(Of Integer)()
    ''' <summary>
    ''' The unclamped spacing, kept so the InvalidSpacing detail shows what the caller actually
    ''' passed.
    ''' </summary>
    Private ReadOnly _rawSpacing As Single
    Private ReadOnly _hasInvalidSpacing As Boolean

    Public ReadOnly Property Padding As DRAVOLIOLayoutThickness
        Get
            Return _Padding
        End Get
    End Property
    Private _Padding As DRAVOLIOLayoutThickness

    Public ReadOnly Property Spacing As Single
        Get
            Return _Spacing
        End Get
    End Property
    Private _Spacing As Single

    Public ReadOnly Property DefaultAlignment As DRAVOLIOLayoutAlignment
        Get
            Return _DefaultAlignment
        End Get
    End Property
    Private _DefaultAlignment As DRAVOLIOLayoutAlignment

    Public MustOverride Function Measure(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutNode.Measure

    Public MustOverride Function Arrange(ByVal context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult Implements IMASLayoutNode.Arrange

    Protected Sub New(ByVal children As IEnumerable(Of DRAVOLIOLayoutItem),
                      Optional ByVal spacing As Single = 0.0F,
                      Optional ByVal padding As DRAVOLIOLayoutThickness = Nothing,
                      Optional ByVal defaultAlignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch)
        _rawSpacing = spacing
        ' For example, spacing -4 sets the flag and leaves Spacing at 0, so layout goes on while
        ' the error is still reported.
        _hasInvalidSpacing = Single.IsNaN(spacing) OrElse Single.IsInfinity(spacing) OrElse spacing < 0.0F
        _Spacing = SafeNonNegative(spacing)
        _Padding = padding
        _DefaultAlignment = defaultAlignment
        If children IsNot Nothing Then
            Dim index As Integer = 0
            ' The children sequence is enumerated once, here, so later changes to the source
            ' collection are not seen.
            For Each child As DRAVOLIOLayoutItem In children
                If child Is Nothing Then
                    _nullChildIndexes.Add(index)
                Else
                    _items.Add(child)
                End If
                index += 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns a new array on each call, so subclasses cannot change the stored list.
    ''' </summary>
    Protected ReadOnly Property Items As DRAVOLIOLayoutItem()
        Get
            Return _items.ToArray()
        End Get
    End Property


    ''' <summary>
    ''' Does nothing when there is no context or bag. Each call adds its errors again to the bag it
    ''' is given.
    ''' </summary>
    Protected Sub ValidateCommon(ByVal context As DRAVOLIOLayoutMeasureContext, ByVal nodeName As String)
        If context Is Nothing OrElse context.Diagnostics Is Nothing Then Return

        If _hasInvalidSpacing Then
            context.Diagnostics.AddError(
                "DRAVOLIOLayout.InvalidSpacing",
                "Layout spacing must be a finite non-negative logical value.",
                "Node=" & nodeName & "; Value=" & _rawSpacing.ToString(CultureInfo.InvariantCulture))
        End If

        For Each childIndex As Integer In _nullChildIndexes
            context.Diagnostics.AddError(
                "DRAVOLIOLayout.NullChild",
                "A layout child was Nothing and was ignored.",
                "Node=" & nodeName & "; ChildIndex=" & childIndex.ToString(CultureInfo.InvariantCulture))
        Next

        Dim nodePadding As DRAVOLIOLayoutThickness = Me.Padding
        If nodePadding.HasInvalidValues Then
            context.Diagnostics.AddError(
                "DRAVOLIOLayout.InvalidPadding",
                "Layout padding must use finite non-negative logical values.",
                "Node=" & nodeName)
        End If

        ' ItemIndex counts only non-null items, so it can differ from ChildIndex. For children {A,
        ' Nothing, B}, the NullChild error says ChildIndex=1 and B is reported as ItemIndex=1.
        Dim itemIndex As Integer = 0
        For Each item As DRAVOLIOLayoutItem In _items
            If item Is Nothing Then
                itemIndex += 1
                Continue For
            End If

            Dim margin As DRAVOLIOLayoutThickness = item.Margin
            If margin.HasInvalidValues Then
                context.Diagnostics.AddError(
                    "DRAVOLIOLayout.InvalidMargin",
                    "Layout item margin must use finite non-negative logical values.",
                    "Node=" & nodeName & "; ItemIndex=" & itemIndex.ToString(CultureInfo.InvariantCulture))
            End If

            ValidatePolicy(context, nodeName, itemIndex, "Width", item.WidthPolicy)
            ValidatePolicy(context, nodeName, itemIndex, "Height", item.HeightPolicy)
            itemIndex += 1
        Next
    End Sub

    ''' <summary>
    ''' A Nothing policy is skipped here rather than reported.
    ''' </summary>
    Private Shared Sub ValidatePolicy(ByVal context As DRAVOLIOLayoutMeasureContext,
                                      ByVal nodeName As String,
                                      ByVal itemIndex As Integer,
                                      ByVal axisName As String,
                                      ByVal policy As DRAVOLIOSizePolicy)
        If policy Is Nothing OrElse Not policy.HasInvalidValues Then
            Return
        End If

        context.Diagnostics.AddError(
            "DRAVOLIOLayout.InvalidSizePolicy",
            "Layout size policy contains an invalid value.",
            "Node=" & nodeName & "; ItemIndex=" & itemIndex.ToString(CultureInfo.InvariantCulture) & "; Axis=" & axisName & "; Kind=" & policy.Kind.ToString())
    End Sub

    Protected Shared Function SafeNonNegative(ByVal value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
            Return 0.0F
        End If
        Return value
    End Function

    ''' <summary>
    ''' Applies the same clamp as SafeNonNegative, so negative values become 0 as well as non-finite
    ''' ones.
    ''' </summary>
    Protected Shared Function FiniteOrZero(ByVal value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
            Return 0.0F
        End If
        Return value
    End Function

    Protected Shared Function SafeLeft(ByVal thickness As DRAVOLIOLayoutThickness) As Single
        Return DRAVOLIOLayoutThickness.SafeValue(thickness.Left)
    End Function

    Protected Shared Function SafeTop(ByVal thickness As DRAVOLIOLayoutThickness) As Single
        Return DRAVOLIOLayoutThickness.SafeValue(thickness.Top)
    End Function

    Protected Shared Function SafeRight(ByVal thickness As DRAVOLIOLayoutThickness) As Single
        Return DRAVOLIOLayoutThickness.SafeValue(thickness.Right)
    End Function

    Protected Shared Function SafeBottom(ByVal thickness As DRAVOLIOLayoutThickness) As Single
        Return DRAVOLIOLayoutThickness.SafeValue(thickness.Bottom)
    End Function

    ''' <summary>
    ''' A nested node is measured with the available size as given, and no policy is applied to it.
    ''' A control's measured size is resolved axis by axis through its policies. For example,
    ''' Fixed(120) with a measured width of 80 gives 120.
    ''' </summary>
    Protected Shared Function ChildPreferredSize(ByVal item As DRAVOLIOLayoutItem,
                                                 ByVal available As SKSize,
                                                 ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize
        If item Is Nothing Then Return SKSize.Empty

        If item.Node IsNot Nothing Then
            Return item.Node.Measure(New DRAVOLIOLayoutMeasureContext(available, context.ThemeContext, context.Diagnostics))
        End If

        If item.Control IsNot Nothing Then
            Dim preferred As SKSize = DRAVOLIOControlLayoutMeasurer.MeasurePreferred(item.Control, available, context)
            Dim width As Single = item.WidthPolicy.ResolvePreferred(preferred.Width)
            Dim height As Single = item.HeightPolicy.ResolvePreferred(preferred.Height)
            Return New SKSize(width, height)
        End If

        Return SKSize.Empty
    End Function

    ''' <summary>
    ''' Checks Node first, so an item that has both a node and a control is arranged as a node.
    ''' Bounds that SKRect.IsEmpty reports as empty produce no placement.
    ''' </summary>
    Protected Shared Sub ArrangeChild(ByVal item As DRAVOLIOLayoutItem,
                                      ByVal bounds As SKRect,
                                      ByVal context As DRAVOLIOLayoutArrangeContext,
                                      ByVal result As DRAVOLIOLayoutArrangeResult)
        If item Is Nothing OrElse result Is Nothing OrElse bounds.IsEmpty Then Return

        If item.Node IsNot Nothing Then
            ' The nested node is arranged inside these bounds, and its placements are merged into
            ' the parent result.
            result.AddRange(item.Node.Arrange(context.WithBoundsLogical(bounds)))
        ElseIf item.Control IsNot Nothing Then
            result.Add(New DRAVOLIOLayoutPlacement(item.Control, bounds))
        End If
    End Sub

End Class
End Namespace
