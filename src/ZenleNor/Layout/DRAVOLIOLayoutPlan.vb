Imports SkiaSharp
Imports ZenleNor.Controls

Namespace ZenleNor.Layout

''' <summary>
''' Live-style coordinator state for a resolved layout arrangement. The plan maps controls to
''' neutral final placement packets. Controls consume their slot like bounds, but the slot
''' separates layout overflow, content space, hit space, focus space, and float/anchor space.
''' </summary>
Friend NotInheritable Class DRAVOLIOLayoutPlan
    ''' <summary>
    ''' Each control has at most one slot. If a key repeats, the later assignment wins.
    ''' </summary>
    Private ReadOnly _slots As New Dictionary(Of DRAVOLIOControlBase, DRAVOLIOLayoutSlot)()

    Friend ReadOnly Property DesiredContentSize As SKSize

    Friend Sub New(desiredContentSize As SKSize,
                   slots As IDictionary(Of DRAVOLIOControlBase, DRAVOLIOLayoutSlot))
        ' Entries are copied at construction, so later changes to the caller's dictionary do not
        ' reach the plan.
        Me.DesiredContentSize = DRAVOLIOSizeResult.SanitizeSize(desiredContentSize, False)
        If slots IsNot Nothing Then
            For Each kvp In slots
                ' Entries with a Nothing control or a Nothing slot are dropped silently.
                If kvp.Key IsNot Nothing AndAlso kvp.Value IsNot Nothing Then _slots(kvp.Key) = kvp.Value
            Next
        End If
    End Sub

    Friend Function TryGetSlot(control As DRAVOLIOControlBase, ByRef slot As DRAVOLIOLayoutSlot) As Boolean
        ' The slot is always reset, so it is Nothing whenever the result is False.
        slot = Nothing
        If control Is Nothing Then Return False
        Return _slots.TryGetValue(control, slot)
    End Function

    Friend ReadOnly Property Slots As IReadOnlyDictionary(Of DRAVOLIOControlBase, DRAVOLIOLayoutSlot)
        Get
            ' This exposes the plan's own dictionary as a read-only view, not a snapshot.
            Return _slots
        End Get
    End Property

End Class

End Namespace
