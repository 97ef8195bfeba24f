' A static facade over the DRAVOLIOLayoutNode factory functions. Each method forwards its
' arguments unchanged; only the stack helpers fix the orientation and Section fixes the cross
' alignment. The defaults written here are the builder's own, for example Section spacing 8, Page
' spacing 14, Flow aligned Start, stacks and grids Stretch, and TileGrid EqualSize.
Option Strict On
Option Explicit On

Namespace ZenleNor.Layout
' Internal fluent-ish factory layer used by higher-level surfaces that want to
' assemble layout graphs without calling DRAVOLIOLayoutNode factories directly.
' The builder stays inside the layout namespace, uses only existing DRAVOLIO base
' types, and does not introduce alternate intent or theme semantics.
Friend NotInheritable Class DRAVOLIOLayoutBuilder
    ''' <summary>
    ''' No instances; every member is a shared pass-through to the matching DRAVOLIOLayoutNode factory.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Stretch is the default, and ApplyAlignment widens a control to its full slot only when its
    ''' size result reports CanGrowWidth. Omitted size intent and margin pass Nothing through to the
    ''' factory unchanged.
    ''' </summary>
    Friend Shared Function Item(control As ZenleNor.Controls.DRAVOLIOControlBase, Optional sizeIntent As DRAVOLIOSize = Nothing, Optional margin As DRAVOLIOLayoutInset = Nothing, Optional alignment As DRAVOLIOLayoutCrossAlignment = DRAVOLIOLayoutCrossAlignment.Stretch) As DRAVOLIOLayoutNode
        Return DRAVOLIOLayoutNode.ForControl(control, sizeIntent, margin, alignment)
    End Function

    ''' <summary>
    ''' Intrinsic keeps each child at its own size. In a vertical stack, EqualSize makes every child
    ''' as tall as the tallest, and EqualWidth or EqualSize makes the cross width match the widest
    ''' child.
    ''' </summary>
    Friend Shared Function StackVertical(children As IEnumerable(Of DRAVOLIOLayoutNode), Optional spacing As Single = 0.0!, Optional padding As DRAVOLIOLayoutInset = Nothing, Optional alignment As DRAVOLIOLayoutCrossAlignment = DRAVOLIOLayoutCrossAlignment.Stretch, Optional groupSizingMode As DRAVOLIOLayoutGroupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic, Optional mainAlignment As DRAVOLIOLayoutMainAlignment = DRAVOLIOLayoutMainAlignment.Start) As DRAVOLIOLayoutNode
        Return DRAVOLIOLayoutNode.Stack(children, DRAVOLIOLayoutOrientation.Vertical, spacing, padding, alignment, groupSizingMode, mainAlignment)
    End Function

    ''' <summary>
    ''' In a horizontal stack, EqualWidth equalizes the main axis (widths), and only EqualSize also
    ''' equalizes heights.
    ''' </summary>
    Friend Shared Function StackHorizontal(children As IEnumerable(Of DRAVOLIOLayoutNode), Optional spacing As Single = 0.0!, Optional padding As DRAVOLIOLayoutInset = Nothing, Optional alignment As DRAVOLIOLayoutCrossAlignment = DRAVOLIOLayoutCrossAlignment.Stretch, Optional groupSizingMode As DRAVOLIOLayoutGroupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic, Optional mainAlignment As DRAVOLIOLayoutMainAlignment = DRAVOLIOLayoutMainAlignment.Start) As DRAVOLIOLayoutNode
        Return DRAVOLIOLayoutNode.Stack(children, DRAVOLIOLayoutOrientation.Horizontal, spacing, padding, alignment, groupSizingMode, mainAlignment)
    End Function

    ''' <summary>
    ''' The column count is forwarded without checks. Grids expose no main-axis alignment here.
    ''' </summary>
    Friend Shared Function Grid(children As IEnumerable(Of DRAVOLIOLayoutNode), columns As Integer, Optional spacing As Single = 0.0!, Optional padding As DRAVOLIOLayoutInset = Nothing, Optional alignment As DRAVOLIOLayoutCrossAlignment = DRAVOLIOLayoutCrossAlignment.Stretch, Optional groupSizingMode As DRAVOLIOLayoutGroupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic) As DRAVOLIOLayoutNode
        Return DRAVOLIOLayoutNode.Grid(children, columns, spacing, padding, alignment, groupSizingMode)
    End Function

    ''' <summary>
    ''' Takes exactly two child nodes instead of a list. The zero defaults for narrativeWidth and
    ''' minimumSplitWidth are left to the factory to interpret.
    ''' </summary>
    Friend Shared Function SplitPane(narrative As DRAVOLIOLayoutNode, surface As DRAVOLIOLayoutNode, Optional spacing As Single = 0.0!, Optional padding As DRAVOLIOLayoutInset = Nothing, Optional narrativeWidth As Single = 0.0!, Optional minimumSplitWidth As Single = 0.0!) As DRAVOLIOLayoutNode
        Return DRAVOLIOLayoutNode.SplitPane(narrative, surface, spacing, padding, narrativeWidth, minimumSplitWidth)
    End Function

    ''' <summary>
    ''' Flow takes a gap rather than a spacing, and its cross alignment defaults to Start, unlike
    ''' the stack and grid defaults.
    ''' </summary>
    Friend Shared Function Flow(children As IEnumerable(Of DRAVOLIOLayoutNode), Optional gap As Single = 0.0!, Optional padding As DRAVOLIOLayoutInset = Nothing, Optional alignment As DRAVOLIOLayoutCrossAlignment = DRAVOLIOLayoutCrossAlignment.Start, Optional groupSizingMode As DRAVOLIOLayoutGroupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic) As DRAVOLIOLayoutNode
        Return DRAVOLIOLayoutNode.Flow(children, gap, padding, alignment, groupSizingMode)
    End Function

    ''' <summary>
    ''' The column range and tile dimensions have no defaults. Group sizing defaults to EqualSize,
    ''' unlike the other builders.
    ''' </summary>
    Friend Shared Function TileGrid(children As IEnumerable(Of DRAVOLIOLayoutNode), minColumns As Integer, maxColumns As Integer, tileWidth As Single, tileHeight As Single, Optional gap As Single = 0.0!, Optional padding As DRAVOLIOLayoutInset = Nothing, Optional mainAlignment As DRAVOLIOLayoutMainAlignment = DRAVOLIOLayoutMainAlignment.Start, Optional groupSizingMode As DRAVOLIOLayoutGroupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualSize) As DRAVOLIOLayoutNode
        Return DRAVOLIOLayoutNode.TileGrid(children, minColumns, maxColumns, tileWidth, tileHeight, gap, padding, mainAlignment, groupSizingMode)
    End Function

    ''' <summary>
    ''' Cross alignment is always Stretch and cannot be chosen by callers.
    ''' </summary>
    Friend Shared Function Section(children As IEnumerable(Of DRAVOLIOLayoutNode), Optional spacing As Single = 8.0!, Optional padding As DRAVOLIOLayoutInset = Nothing) As DRAVOLIOLayoutNode
        Return DRAVOLIOLayoutNode.Section(children, spacing, padding, DRAVOLIOLayoutCrossAlignment.Stretch)
    End Function

    ''' <summary>
    ''' A maxContentWidth of 0 is forwarded as is; its meaning is up to the Page factory.
    ''' </summary>
    Friend Shared Function Page(children As IEnumerable(Of DRAVOLIOLayoutNode), Optional spacing As Single = 14.0!, Optional padding As DRAVOLIOLayoutInset = Nothing, Optional maxContentWidth As Single = 0.0!) As DRAVOLIOLayoutNode
        Return DRAVOLIOLayoutNode.Page(children, spacing, padding, maxContentWidth)
    End Function
End Class
End Namespace
