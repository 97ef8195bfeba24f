' Splits one main-axis length among a list of children for Stack and Wrap layouts. Allocate first
' copies the valid input entries into new allocation objects and sets AssignedPrimary only on
' those copies. It subtracts spacing and margins from the available length. Each child then gets
' its minimum, and any remaining space goes first toward preferred sizes and then to fill children
' by weight. When the space cannot cover every minimum, AllocateProportionalMinimums scales the
' minimums down instead. SafeLength turns NaN, infinite and negative inputs into zero before any
' of this arithmetic runs.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace ZenleNor.Layout

    ''' <summary>
    ''' Internal main-axis allocator used by Stack/Wrap layout slot resolution.
    ''' It distributes available length by preferred sizes, protects minimum sizes,
    ''' and delegates remaining positive space to fill-enabled children.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOLayoutAxisAllocator
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns a read-only view over the new allocation objects, in input order. Null entries
        ''' and entries whose Item is Nothing are dropped, so the result can be shorter than the
        ''' input.
        ''' </summary>
        Friend Shared Function Allocate(Of TItem As Class)(
            items As IEnumerable(Of DRAVOLIOLayoutAxisAllocation(Of TItem)),
            availablePrimary As Single,
            spacing As Single) As ReadOnlyCollection(Of DRAVOLIOLayoutAxisAllocation(Of TItem))
            Dim allocated = New List(Of DRAVOLIOLayoutAxisAllocation(Of TItem))()

            If items IsNot Nothing Then
                For Each item In items
                    If item Is Nothing OrElse item.Item Is Nothing Then Continue For
                    allocated.Add(New DRAVOLIOLayoutAxisAllocation(Of TItem)(
                        item.Item,
                        item.PreferredPrimary,
                        item.MinimumPrimary,
                        item.MarginBefore,
                        item.MarginAfter,
                        item.IsFill,
                        item.FillWeight))
                Next
            End If

            ' With nothing to lay out, the empty list is returned before any spacing or margin
            ' arithmetic.
            If allocated.Count = 0 Then
                Return New ReadOnlyCollection(Of DRAVOLIOLayoutAxisAllocation(Of TItem))(allocated)
            End If

            Dim available As Single = SafeLength(availablePrimary)
            Dim gap As Single = SafeLength(spacing)
            ' N items have N-1 gaps between them, so a single item takes no spacing at all.
            Dim totalSpacing As Single = If(allocated.Count > 1, gap * (allocated.Count - 1), 0.0F)
            Dim availableAfterSpacing As Single = Math.Max(0.0F, available - totalSpacing)
            Dim totalMargins As Single = 0.0F
            For Each allocation In allocated
                totalMargins += allocation.MarginTotal
            Next

            ' Spacing and margins are reserved before sizes are considered. If they use up the
            ' whole length, every item falls through to the zero-size branch below.
            Dim availableForItems As Single = Math.Max(0.0F, availableAfterSpacing - totalMargins)
            Dim minimumTotal As Single = 0.0F
            Dim positiveFlexCapacity As Single = 0.0F
            Dim fillWeight As Single = 0.0F

            ' Fill items contribute only their minimum here and take no part in the preferred-size
            ' pass. Their extra space comes from the fill pass at the end.
            For Each allocation In allocated
                minimumTotal += allocation.MinimumPrimary
                If allocation.IsFill Then
                    fillWeight += allocation.FillWeight
                Else
                    positiveFlexCapacity += Math.Max(0.0F, allocation.PreferredPrimary - allocation.MinimumPrimary)
                End If
            Next

            ' Even minimums are dropped to zero here, because there is no item space left to hand
            ' out.
            If availableForItems <= 0.0F Then
                For Each allocation In allocated
                    allocation.AssignedPrimary = 0.0F
                Next
                Return New ReadOnlyCollection(Of DRAVOLIOLayoutAxisAllocation(Of TItem))(allocated)
            End If

            ' When the space is short, minimums are scaled instead of honoured. The equality case
            ' gives each item exactly its minimum.
            If availableForItems <= minimumTotal Then
                AllocateProportionalMinimums(Of TItem)(allocated, availableForItems, minimumTotal)
                Return New ReadOnlyCollection(Of DRAVOLIOLayoutAxisAllocation(Of TItem))(allocated)
            End If

            ' Worked example: 80 is left after spacing, with non-fill A (min 10, pref 30),
            ' non-fill B (min 10, pref 20) and fill C (min 5, weight 1). Then minimumTotal is 25,
            ' flex capacity is 30 and positiveSpace is 55, so A gets 30, B gets 20 and C gets
            ' 5+25=30.
            Dim positiveSpace As Single = availableForItems - minimumTotal
            Dim positivePreferredShare As Single = Math.Min(positiveSpace, positiveFlexCapacity)

            For Each allocation In allocated
                Dim assigned As Single = allocation.MinimumPrimary
                If Not allocation.IsFill Then
                    Dim excessPreferred As Single = Math.Max(0.0F, allocation.PreferredPrimary - allocation.MinimumPrimary)
                    If positiveFlexCapacity > 0.0F Then
                        ' Each non-fill item gets the preferred share in proportion to its own
                        ' excess over its minimum. With only 15 to share in the example, A would
                        ' get 10+10 and B would get 10+5.
                        assigned += positivePreferredShare * (excessPreferred / positiveFlexCapacity)
                    End If
                End If

                allocation.AssignedPrimary = assigned
            Next

            ' Space left after every preferred size is met goes only to fill items. Without fill
            ' weight, this remainder stays unassigned.
            Dim positiveAfterPreferred As Single = Math.Max(0.0F, positiveSpace - positivePreferredShare)
            If fillWeight > 0.0F AndAlso positiveAfterPreferred > 0.0F Then
                For Each allocation In allocated
                    If allocation.IsFill Then
                        allocation.AssignedPrimary += positiveAfterPreferred * (allocation.FillWeight / fillWeight)
                    End If
                Next
            End If

            Return New ReadOnlyCollection(Of DRAVOLIOLayoutAxisAllocation(Of TItem))(allocated)
        End Function

        ''' <summary>
        ''' Sets AssignedPrimary = available × (item minimum / minimum total). For example, minimums
        ''' of 30 and 20 with 40 available become 24 and 16. The sanitized total can be zero, for
        ''' example from negative minimums; the space is then split evenly by count.
        ''' </summary>
        Private Shared Sub AllocateProportionalMinimums(Of TItem As Class)(
            items As IEnumerable(Of DRAVOLIOLayoutAxisAllocation(Of TItem)),
            availableForItems As Single,
            minimumTotal As Single)

            Dim available As Single = SafeLength(availableForItems)
            Dim minimum As Single = SafeLength(minimumTotal)
            Dim count As Integer = 0

            ' The count comes from a separate pass because the parameter is an IEnumerable with no
            ' Count property.
            For Each item In items
                count += 1
            Next

            If count <= 0 Then Return

            For Each item In items
                If minimum > 0.0F Then
                    item.AssignedPrimary = available * (item.MinimumPrimary / minimum)
                Else
                    item.AssignedPrimary = available / count
                End If
            Next
        End Sub

        ''' <summary>
        ''' Clamps non-finite or negative lengths to zero, so later subtraction and division cannot
        ''' produce NaN from them.
        ''' </summary>
        Private Shared Function SafeLength(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
                Return 0.0F
            End If

            Return value
        End Function

    End Class

End Namespace
