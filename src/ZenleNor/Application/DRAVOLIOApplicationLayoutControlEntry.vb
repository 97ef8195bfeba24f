' Holds one control with its size intent and cross-axis alignment, turns it into a single layout
' item node with no inset, and adds the control to a collection list only when it is not already
' present.
Imports System
Imports System.Collections.Generic
Imports ZenleNor.Controls
Imports ZenleNor.Layout

Namespace ZenleNor.Application

Friend NotInheritable Class DRAVOLIOApplicationLayoutControlEntry
    Private ReadOnly _control As DRAVOLIOControlBase
    Private ReadOnly _sizeIntent As DRAVOLIOSize
    Private ReadOnly _alignment As DRAVOLIOLayoutCrossAlignment

    Friend Sub New(control As DRAVOLIOControlBase, sizeIntent As DRAVOLIOSize, alignment As DRAVOLIOLayoutCrossAlignment)
        _control = control
        _sizeIntent = sizeIntent
        _alignment = alignment
    End Sub

    Friend Function BuildNode() As DRAVOLIOLayoutNode
        Return DRAVOLIOLayoutBuilder.Item(_control, _sizeIntent, DRAVOLIOLayoutInset.Empty, _alignment)
    End Function

    Friend Sub CollectControls(target As IList(Of DRAVOLIOControlBase))
        ' The Contains check keeps a control listed once even when several entries hold it.
        If target IsNot Nothing AndAlso _control IsNot Nothing AndAlso Not target.Contains(_control) Then
            target.Add(_control)
        End If
    End Sub
End Class

End Namespace
