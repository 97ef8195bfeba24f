' Describes an immutable tree of layout nodes, where each node is either a control leaf or a
' container created by one of the shared factory functions. Every factory funnels into a single
' private constructor and fills in only the settings its kind uses, passing neutral values (1
' column, zero widths, empty insets, Start or Intrinsic modes) for the rest. That constructor
' sanitizes numbers, clamps column counts, replaces undefined enum values and copies children into
' a private array without Nothing entries. Nodes never change after construction:
' WithForcedOuterSize returns a modified copy, and children are read through a cloned array, a
' count, or a bounds-checked accessor.
Imports System.ComponentModel
Imports SkiaSharp
Imports ZenleNor.Controls
Imports ZenleNor.Text

Namespace ZenleNor.Layout

''' <summary>
''' Node populated by surfaces/groups during arrangement discovery.
''' A node is either a control leaf or a container (stack, grid, split pane, flow,
''' tile grid, section, or page) that holds child nodes.
''' </summary>
<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOLayoutNode
    ''' <summary>
    ''' Private child array built by NormalizeChildren; it is never Nothing and never holds Nothing
    ''' entries, so ChildCount and GetChild can index it without further checks.
    ''' </summary>
    Private ReadOnly _children() As DRAVOLIOLayoutNode

    ''' <summary>
    ''' Records which factory built the node; only Control-kind nodes carry a non-Nothing Control.
    ''' </summary>
    Friend ReadOnly Property Kind As DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind
    Friend ReadOnly Property Control As DRAVOLIOControlBase
    ''' <summary>
    ''' A size intent is only supplied by ForControl; every container factory passes Nothing, and
    ''' WithForcedOuterSize carries the existing value over.
    ''' </summary>
    Friend ReadOnly Property SizeIntent As DRAVOLIOSize
    Friend ReadOnly Property Orientation As DRAVOLIOLayoutOrientation
    ''' <summary>
    ''' Column settings after clamping: Columns and MinColumns are at least 1, and MaxColumns is at
    ''' least 0. Only Grid, SplitPane (fixed at 2) and TileGrid pass anything other than the neutral
    ''' 1, 1, 0.
    ''' </summary>
    Friend ReadOnly Property Columns As Integer
    Friend ReadOnly Property MinColumns As Integer
    Friend ReadOnly Property MaxColumns As Integer
    ''' <summary>
    ''' Tile dimensions are set only by TileGrid and are forced finite and non-negative by
    ''' SafeNonNegative.
    ''' </summary>
    Friend ReadOnly Property TileWidth As Single
    Friend ReadOnly Property TileHeight As Single
    Friend ReadOnly Property Spacing As Single
    ''' <summary>
    ''' Padding is supplied only by container factories, and ForControl passes
    ''' DRAVOLIOLayoutInset.Empty. Margin is the reverse: only ForControl supplies it, and every
    ''' container gets DRAVOLIOLayoutInset.Empty.
    ''' </summary>
    Friend ReadOnly Property Padding As DRAVOLIOLayoutInset
    Friend ReadOnly Property Margin As DRAVOLIOLayoutInset
    ''' <summary>
    ''' Cross alignment defaults to Stretch in most factories, but Flow defaults to Start;
    ''' SplitPane, TileGrid and Page always use Stretch.
    ''' </summary>
    Friend ReadOnly Property Alignment As DRAVOLIOLayoutCrossAlignment
    ''' <summary>
    ''' Main-axis alignment can be chosen by the caller only through Stack and TileGrid; all other
    ''' factories fix it at Start.
    ''' </summary>
    Friend ReadOnly Property MainAlignment As DRAVOLIOLayoutMainAlignment
    ''' <summary>
    ''' Group sizing defaults to Intrinsic except in TileGrid, which defaults to EqualSize;
    ''' ForControl, SplitPane, Section and Page fix it at Intrinsic.
    ''' </summary>
    Friend ReadOnly Property GroupSizingMode As DRAVOLIOLayoutGroupSizingMode

    ''' <summary>
    ''' Set only by Page; every other factory passes 0.
    ''' </summary>
    Friend ReadOnly Property MaxContentWidth As Single
    ''' <summary>
    ''' SplitPane-only widths taken from narrativeWidth and minimumSplitWidth, and 0 for all other
    ''' kinds.
    ''' </summary>
    Friend ReadOnly Property SplitPaneNarrativeWidth As Single
    Friend ReadOnly Property SplitPaneMinimumWidth As Single
    ''' <summary>
    ''' Every factory passes 0 for both; they only take other values through WithForcedOuterSize.
    ''' </summary>
    Friend ReadOnly Property ForcedOuterWidth As Single
    Friend ReadOnly Property ForcedOuterHeight As Single

    ''' <summary>
    ''' Single construction path for all factories and for WithForcedOuterSize, so the sanitizing
    ''' rules below apply no matter how a node is made.
    ''' </summary>
    Private Sub New(kind As DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind,
                    control As DRAVOLIOControlBase,
                    children As IEnumerable(Of DRAVOLIOLayoutNode),
                    sizeIntent As DRAVOLIOSize,
                    orientation As DRAVOLIOLayoutOrientation,
                    columns As Integer,
                    minColumns As Integer,
                    maxColumns As Integer,
                    tileWidth As Single,
                    tileHeight As Single,
                    spacing As Single,
                    padding As DRAVOLIOLayoutInset,
                    margin As DRAVOLIOLayoutInset,
                    alignment As DRAVOLIOLayoutCrossAlignment,
                    mainAlignment As DRAVOLIOLayoutMainAlignment,
                    groupSizingMode As DRAVOLIOLayoutGroupSizingMode,
                    maxContentWidth As Single,
                    splitPaneNarrativeWidth As Single,
                    splitPaneMinimumWidth As Single,
                    forcedOuterWidth As Single,
                    forcedOuterHeight As Single)
        Me.Kind = kind
        Me.Control = control
        Me.SizeIntent = sizeIntent
        Me.Orientation = orientation
        ' Column counts are clamped rather than rejected: Grid(children, 0) and Grid(children, -3)
        ' both yield Columns = 1. MaxColumns may stay 0, which is the value non-TileGrid factories
        ' pass.
        Me.Columns = Math.Max(1, columns)
        Me.MinColumns = Math.Max(1, minColumns)
        Me.MaxColumns = Math.Max(0, maxColumns)
        ' Width-like values go through SafeNonNegative, so a spacing of -4, NaN or positive
        ' infinity becomes 0 instead of carrying into later arithmetic.
        Me.TileWidth = SafeNonNegative(tileWidth)
        Me.TileHeight = SafeNonNegative(tileHeight)
        Me.Spacing = SafeNonNegative(spacing)
        Me.Padding = padding
        Me.Margin = margin
        Me.Alignment = alignment
        ' Enum values outside the declared members, such as an arbitrary integer cast to the enum
        ' type, are replaced by Start and Intrinsic. As a result, these two properties only ever
        ' hold defined members.
        Me.MainAlignment = NormalizeMainAlignment(mainAlignment)
        Me.GroupSizingMode = NormalizeGroupSizingMode(groupSizingMode)
        Me.MaxContentWidth = SafeNonNegative(maxContentWidth)
        Me.SplitPaneNarrativeWidth = SafeNonNegative(splitPaneNarrativeWidth)
        Me.SplitPaneMinimumWidth = SafeNonNegative(splitPaneMinimumWidth)
        Me.ForcedOuterWidth = SafeNonNegative(forcedOuterWidth)
        Me.ForcedOuterHeight = SafeNonNegative(forcedOuterHeight)
        ' The source sequence is enumerated exactly once here and copied, so later changes to a
        ' caller's list do not affect this node.
        _children = NormalizeChildren(children)
    End Sub

    ''' <summary>
    ''' Builds a leaf wrapping one control; it is the only factory that accepts a size intent and a
    ''' margin, and the leaf has no children.
    ''' </summary>
    Friend Shared Function ForControl(control As DRAVOLIOControlBase,
                                       Optional sizeIntent As DRAVOLIOSize = Nothing,
                                       Optional margin As DRAVOLIOLayoutInset = Nothing,
                                       Optional alignment As DRAVOLIOLayoutCrossAlignment = DRAVOLIOLayoutCrossAlignment.Stretch) As DRAVOLIOLayoutNode
        ' A leaf without a control is rejected up front, which keeps Control non-Nothing for every
        ' Control-kind node.
        If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
        Return New DRAVOLIOLayoutNode(DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Control,
                                  control,
                                  Nothing,
                                  sizeIntent,
                                  DRAVOLIOLayoutOrientation.Vertical,
                                  1,
                                  1,
                                  0,
                                  0.0F,
                                  0.0F,
                                  0.0F,
                                  DRAVOLIOLayoutInset.Empty,
                                  margin,
                                  alignment,
                                  DRAVOLIOLayoutMainAlignment.Start,
                                  DRAVOLIOLayoutGroupSizingMode.Intrinsic,
                                  0.0F,
                                  0.0F,
                                  0.0F,
                                  0.0F,
                                  0.0F)
    End Function

    ''' <summary>
    ''' Builds a linear container along the given orientation. Spacing and padding are sanitized by
    ''' the constructor, and both mainAlignment and groupSizingMode are left to the caller.
    ''' </summary>
    Friend Shared Function Stack(children As IEnumerable(Of DRAVOLIOLayoutNode),
                                  orientation As DRAVOLIOLayoutOrientation,
                                  Optional spacing As Single = 0.0F,
                                  Optional padding As DRAVOLIOLayoutInset = Nothing,
                                  Optional alignment As DRAVOLIOLayoutCrossAlignment = DRAVOLIOLayoutCrossAlignment.Stretch,
                                  Optional groupSizingMode As DRAVOLIOLayoutGroupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic,
                                  Optional mainAlignment As DRAVOLIOLayoutMainAlignment = DRAVOLIOLayoutMainAlignment.Start) As DRAVOLIOLayoutNode
        Return New DRAVOLIOLayoutNode(DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Stack,
                                  Nothing,
                                  children,
                                  Nothing,
                                  orientation,
                                  1,
                                  1,
                                  0,
                                  0.0F,
                                  0.0F,
                                  spacing,
                                  padding,
                                  DRAVOLIOLayoutInset.Empty,
                                  alignment,
                                  mainAlignment,
                                  groupSizingMode,
                                  0.0F,
                                  0.0F,
                                  0.0F,
                                  0.0F,
                                  0.0F)
    End Function

    ''' <summary>
    ''' Builds a fixed-column grid; orientation is fixed to Vertical, and a columns value below 1
    ''' becomes 1.
    ''' </summary>
    Friend Shared Function Grid(children As IEnumerable(Of DRAVOLIOLayoutNode),
                                 columns As Integer,
                                 Optional spacing As Single = 0.0F,
                                 Optional padding As DRAVOLIOLayoutInset = Nothing,
                                 Optional alignment As DRAVOLIOLayoutCrossAlignment = DRAVOLIOLayoutCrossAlignment.Stretch,
                                 Optional groupSizingMode As DRAVOLIOLayoutGroupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic) As DRAVOLIOLayoutNode
        Return New DRAVOLIOLayoutNode(DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Grid,
                                  Nothing,
                                  children,
                                  Nothing,
                                  DRAVOLIOLayoutOrientation.Vertical,
                                  columns,
                                  1,
                                  0,
                                  0.0F,
                                  0.0F,
                                  spacing,
                                  padding,
                                  DRAVOLIOLayoutInset.Empty,
                                  alignment,
                                  DRAVOLIOLayoutMainAlignment.Start,
                                  groupSizingMode,
                                  0.0F,
                                  0.0F,
                                  0.0F,
                                  0.0F,
                                  0.0F)
    End Function

    ''' <summary>
    ''' Builds a horizontal two-column container from a narrative pane and a surface pane, with
    ''' Stretch alignment and Intrinsic sizing fixed.
    ''' </summary>
    Friend Shared Function SplitPane(narrative As DRAVOLIOLayoutNode,
                                      surface As DRAVOLIOLayoutNode,
                                      Optional spacing As Single = 0.0F,
                                      Optional padding As DRAVOLIOLayoutInset = Nothing,
                                      Optional narrativeWidth As Single = 0.0F,
                                      Optional minimumSplitWidth As Single = 0.0F) As DRAVOLIOLayoutNode
        ' Missing panes are skipped rather than stored, so the node can end up with 0, 1 or 2
        ' children while Columns stays 2. Position alone then does not tell which pane is present:
        ' SplitPane(Nothing, surface) puts the surface at index 0.
        Dim children = New List(Of DRAVOLIOLayoutNode)()
        If narrative IsNot Nothing Then children.Add(narrative)
        If surface IsNot Nothing Then children.Add(surface)
        Return New DRAVOLIOLayoutNode(DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.SplitPane,
                                  Nothing,
                                  children,
                                  Nothing,
                                  DRAVOLIOLayoutOrientation.Horizontal,
                                  2,
                                  1,
                                  0,
                                  0.0F,
                                  0.0F,
                                  spacing,
                                  padding,
                                  DRAVOLIOLayoutInset.Empty,
                                  DRAVOLIOLayoutCrossAlignment.Stretch,
                                  DRAVOLIOLayoutMainAlignment.Start,
                                  DRAVOLIOLayoutGroupSizingMode.Intrinsic,
                                  0.0F,
                                  narrativeWidth,
                                  minimumSplitWidth,
                                  0.0F,
                                  0.0F)
    End Function

    ''' <summary>
    ''' Builds a horizontal flow container; unlike Stack and Grid, its cross alignment defaults to
    ''' Start.
    ''' </summary>
    Friend Shared Function Flow(children As IEnumerable(Of DRAVOLIOLayoutNode),
                                 Optional spacing As Single = 0.0F,
                                 Optional padding As DRAVOLIOLayoutInset = Nothing,
                                 Optional alignment As DRAVOLIOLayoutCrossAlignment = DRAVOLIOLayoutCrossAlignment.Start,
                                 Optional groupSizingMode As DRAVOLIOLayoutGroupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic) As DRAVOLIOLayoutNode
        Return New DRAVOLIOLayoutNode(DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Flow,
                                  Nothing,
                                  children,
                                  Nothing,
                                  DRAVOLIOLayoutOrientation.Horizontal,
                                  1,
                                  1,
                                  0,
                                  0.0F,
                                  0.0F,
                                  spacing,
                                  padding,
                                  DRAVOLIOLayoutInset.Empty,
                                  alignment,
                                  DRAVOLIOLayoutMainAlignment.Start,
                                  groupSizingMode,
                                  0.0F,
                                  0.0F,
                                  0.0F,
                                  0.0F,
                                  0.0F)
    End Function

    ''' <summary>
    ''' Builds a tile grid bounded by minColumns and maxColumns, with fixed tile dimensions. Columns
    ''' stays 1, a minColumns below 1 becomes 1, a negative maxColumns becomes 0, and sizing
    ''' defaults to EqualSize.
    ''' </summary>
    Friend Shared Function TileGrid(children As IEnumerable(Of DRAVOLIOLayoutNode),
                                     minColumns As Integer,
                                     maxColumns As Integer,
                                     tileWidth As Single,
                                     tileHeight As Single,
                                     Optional spacing As Single = 0.0F,
                                     Optional padding As DRAVOLIOLayoutInset = Nothing,
                                     Optional mainAlignment As DRAVOLIOLayoutMainAlignment = DRAVOLIOLayoutMainAlignment.Start,
                                     Optional groupSizingMode As DRAVOLIOLayoutGroupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualSize) As DRAVOLIOLayoutNode
        Return New DRAVOLIOLayoutNode(DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.TileGrid,
                                  Nothing,
                                  children,
                                  Nothing,
                                  DRAVOLIOLayoutOrientation.Horizontal,
                                  1,
                                  minColumns,
                                  maxColumns,
                                  tileWidth,
                                  tileHeight,
                                  spacing,
                                  padding,
                                  DRAVOLIOLayoutInset.Empty,
                                  DRAVOLIOLayoutCrossAlignment.Stretch,
                                  mainAlignment,
                                  groupSizingMode,
                                  0.0F,
                                  0.0F,
                                  0.0F,
                                  0.0F,
                                  0.0F)
    End Function


    ''' <summary>
    ''' Section and page group helpers. These build vertical group nodes with
    ''' intrinsic sizing for Measure/Arrange participation.
    ''' </summary>
    Friend Shared Function Section(children As IEnumerable(Of DRAVOLIOLayoutNode),
                                   Optional spacing As Single = 8.0F,
                                   Optional padding As DRAVOLIOLayoutInset = Nothing,
                                   Optional alignment As DRAVOLIOLayoutCrossAlignment = DRAVOLIOLayoutCrossAlignment.Stretch) As DRAVOLIOLayoutNode
        ' Built like a vertical Stack with an 8-unit default spacing, except that main alignment
        ' and sizing mode are fixed at Start and Intrinsic.
        Return New DRAVOLIOLayoutNode(DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Section,
                                  Nothing,
                                  children,
                                  Nothing,
                                  DRAVOLIOLayoutOrientation.Vertical,
                                  1,
                                  1,
                                  0,
                                  0.0F,
                                  0.0F,
                                  spacing,
                                  padding,
                                  DRAVOLIOLayoutInset.Empty,
                                  alignment,
                                  DRAVOLIOLayoutMainAlignment.Start,
                                  DRAVOLIOLayoutGroupSizingMode.Intrinsic,
                                  0.0F,
                                  0.0F,
                                  0.0F,
                                  0.0F,
                                  0.0F)
    End Function

    ''' <summary>
    ''' Builds a vertical page node. Spacing defaults to 14 and alignment is always Stretch. This is
    ''' the only factory that sets MaxContentWidth, and a negative or non-finite value becomes 0.
    ''' </summary>
    Friend Shared Function Page(children As IEnumerable(Of DRAVOLIOLayoutNode),
                                 Optional spacing As Single = 14.0F,
                                 Optional padding As DRAVOLIOLayoutInset = Nothing,
                                 Optional maxContentWidth As Single = 0.0F) As DRAVOLIOLayoutNode
        Return New DRAVOLIOLayoutNode(DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Page,
                                  Nothing,
                                  children,
                                  Nothing,
                                  DRAVOLIOLayoutOrientation.Vertical,
                                  1,
                                  1,
                                  0,
                                  0.0F,
                                  0.0F,
                                  spacing,
                                  padding,
                                  DRAVOLIOLayoutInset.Empty,
                                  DRAVOLIOLayoutCrossAlignment.Stretch,
                                  DRAVOLIOLayoutMainAlignment.Start,
                                  DRAVOLIOLayoutGroupSizingMode.Intrinsic,
                                  maxContentWidth,
                                  0.0F,
                                  0.0F,
                                  0.0F,
                                  0.0F)
    End Function


    ''' <summary>
    ''' Returns a copy of this node with ForcedOuterWidth and ForcedOuterHeight replaced, and
    ''' calling it with no arguments resets both to 0. Every other setting is carried over already
    ''' sanitized, so running the constructor's normalization again leaves it unchanged.
    ''' </summary>
    Friend Function WithForcedOuterSize(Optional width As Single = 0.0F,
                                         Optional height As Single = 0.0F) As DRAVOLIOLayoutNode
        ' The private array can be passed in directly because the constructor copies it into a new
        ' array, so the original and the copy never share child storage. The child nodes
        ' themselves are shared, not duplicated.
        Return New DRAVOLIOLayoutNode(Me.Kind,
                                  Me.Control,
                                  Me._children,
                                  Me.SizeIntent,
                                  Me.Orientation,
                                  Me.Columns,
                                  Me.MinColumns,
                                  Me.MaxColumns,
                                  Me.TileWidth,
                                  Me.TileHeight,
                                  Me.Spacing,
                                  Me.Padding,
                                  Me.Margin,
                                  Me.Alignment,
                                  Me.MainAlignment,
                                  Me.GroupSizingMode,
                                  Me.MaxContentWidth,
                                  Me.SplitPaneNarrativeWidth,
                                  Me.SplitPaneMinimumWidth,
                                  width,
                                  height)
    End Function

    ''' <summary>
    ''' Returns a shallow clone on every read, so callers cannot replace entries in the node's own
    ''' array. In loops, ChildCount with GetChild avoids allocating a new array on each access.
    ''' </summary>
    Friend ReadOnly Property Children As DRAVOLIOLayoutNode()
        Get
            Return CType(_children.Clone(), DRAVOLIOLayoutNode())
        End Get
    End Property

    Friend ReadOnly Property ChildCount As Integer
        Get
            Return _children.Length
        End Get
    End Property

    ''' <summary>
    ''' Out-of-range indices, including negatives, return Nothing instead of throwing; with three
    ''' children, GetChild(3) and GetChild(-1) both return Nothing.
    ''' </summary>
    Friend Function GetChild(index As Integer) As DRAVOLIOLayoutNode
        If index < 0 OrElse index >= _children.Length Then Return Nothing
        Return _children(index)
    End Function

    ''' <summary>
    ''' A Nothing sequence gives an empty array, and Nothing entries are dropped, so [a, Nothing, b]
    ''' becomes the two-element array [a, b] and later indices shift down. Duplicate references are
    ''' kept.
    ''' </summary>
    Private Shared Function NormalizeChildren(children As IEnumerable(Of DRAVOLIOLayoutNode)) As DRAVOLIOLayoutNode()
        If children Is Nothing Then Return Array.Empty(Of DRAVOLIOLayoutNode)()
        Dim list = New List(Of DRAVOLIOLayoutNode)()
        For Each child In children
            If child IsNot Nothing Then list.Add(child)
        Next
        Return list.ToArray()
    End Function

    ''' <summary>
    ''' [Enum].IsDefined only accepts declared members, so a combined or out-of-range value returns
    ''' Start.
    ''' </summary>
    Private Shared Function NormalizeMainAlignment(value As DRAVOLIOLayoutMainAlignment) As DRAVOLIOLayoutMainAlignment
        If [Enum].IsDefined(GetType(DRAVOLIOLayoutMainAlignment), value) Then Return value
        Return DRAVOLIOLayoutMainAlignment.Start
    End Function

    Private Shared Function NormalizeGroupSizingMode(value As DRAVOLIOLayoutGroupSizingMode) As DRAVOLIOLayoutGroupSizingMode
        If [Enum].IsDefined(GetType(DRAVOLIOLayoutGroupSizingMode), value) Then Return value
        Return DRAVOLIOLayoutGroupSizingMode.Intrinsic
    End Function


    ''' <summary>
    ''' Rejects NaN, both infinities and negatives: SafeNonNegative(-2.5) and
    ''' SafeNonNegative(Single.PositiveInfinity) return 0, while 0 and 12.5 pass through unchanged.
    ''' </summary>
    Friend Shared Function SafeNonNegative(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
        Return value
    End Function

End Class

End Namespace
