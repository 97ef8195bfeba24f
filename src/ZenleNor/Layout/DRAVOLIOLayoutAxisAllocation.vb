Namespace ZenleNor.Layout

    ''' <summary>
    ''' Internal axis allocation entry for deterministic first-pass layout.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOLayoutAxisAllocation(Of TItem As Class)

        Private _Item As TItem
        Private _PreferredPrimary As Single
        Private _MinimumPrimary As Single
        Private _MarginBefore As Single
        Private _MarginAfter As Single
        Private _IsFill As Boolean
        Private _FillWeight As Single

        ''' <summary>
        ''' Item associated with this allocation entry.
        ''' </summary>
        Friend ReadOnly Property Item As TItem
            Get
                Return _Item
            End Get
        End Property

        ''' <summary>
        ''' Preferred size along the layout axis, excluding outer margins.
        ''' </summary>
        Friend ReadOnly Property PreferredPrimary As Single
            Get
                Return _PreferredPrimary
            End Get
        End Property

        ''' <summary>
        ''' Minimum size along the layout axis, excluding outer margins.
        ''' </summary>
        Friend ReadOnly Property MinimumPrimary As Single
            Get
                Return _MinimumPrimary
            End Get
        End Property

        ''' <summary>
        ''' Leading outer margin along the layout axis.
        ''' </summary>
        Friend ReadOnly Property MarginBefore As Single
            Get
                Return _MarginBefore
            End Get
        End Property

        ''' <summary>
        ''' Trailing outer margin along the layout axis.
        ''' </summary>
        Friend ReadOnly Property MarginAfter As Single
            Get
                Return _MarginAfter
            End Get
        End Property

        ''' <summary>
        ''' Indicates whether this allocation can receive extra distributable space.
        ''' </summary>
        Friend ReadOnly Property IsFill As Boolean
            Get
                Return _IsFill
            End Get
        End Property

        ''' <summary>
        ''' Distribution weight for fill/stretch allocation.
        ''' </summary>
        Friend ReadOnly Property FillWeight As Single
            Get
                Return _FillWeight
            End Get
        End Property

        ''' <summary>
        ''' Primary size assigned by the allocation pass.
        ''' </summary>
        Friend Property AssignedPrimary As Single

        ''' <summary>
        ''' Every length is cleaned before it is stored, so the allocation pass can sum them without
        ''' NaN or negative checks.
        ''' </summary>
        Friend Sub New(
            item As TItem,
            preferredPrimary As Single,
            minimumPrimary As Single,
            marginBefore As Single,
            marginAfter As Single,
            isFill As Boolean,
            fillWeight As Single)

            _Item = item
            _PreferredPrimary = SafeLength(preferredPrimary)
            ' The minimum never exceeds the preferred size: preferred 100 with minimum 150 stores
            ' 100. It reads the already cleaned PreferredPrimary, so it must run after that
            ' assignment.
            _MinimumPrimary = Math.Min(Me.PreferredPrimary, SafeLength(minimumPrimary))
            _MarginBefore = SafeLength(marginBefore)
            _MarginAfter = SafeLength(marginAfter)
            _IsFill = isFill
            ' Non-fill entries always have weight 0, so they get no share of extra space. A fill
            ' entry with an invalid weight gets 1.
            _FillWeight = If(isFill, SafeWeight(fillWeight), 0.0F)
            ' The only mutable member. It is 0 until the allocation pass writes it.
            AssignedPrimary = 0.0F

        End Sub

        ''' <summary>
        ''' Total leading and trailing margin along the layout axis.
        ''' </summary>
        Friend ReadOnly Property MarginTotal As Single
            Get
                ' Example: margins of 4 and 6 give 10.
                Return MarginBefore + MarginAfter
            End Get
        End Property

        Private Shared Function SafeLength(value As Single) As Single

            ' NaN, infinity and negatives become 0; zero is kept.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value

        End Function

        Private Shared Function SafeWeight(value As Single) As Single

            ' Unlike lengths, zero counts as invalid here, so a fill entry always has a positive
            ' weight.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return value

        End Function

    End Class

End Namespace
