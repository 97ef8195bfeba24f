Imports System.ComponentModel
Imports ZenleNor.Controls
Imports ZenleNor.Layout

Namespace ZenleNor.Application
    ''' <summary>
    ''' Lays out controls in one horizontal row. By default children are centred on the cross axis,
    ''' keep their intrinsic size and start at the leading edge.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationFormRowLayoutBuilder
        Private ReadOnly _children As List(Of DRAVOLIOApplicationLayoutControlEntry)
        ''' <summary>
        ''' Stored as an unscaled base length; BuildNode scales it by the size profile on each
        ''' build, so building again with another profile never compounds the scaling.
        ''' </summary>
        Private _gap As Single
        ''' <summary>
        ''' Unscaled inset. Like the gap, it is scaled only inside BuildNode, and each Padding
        ''' overload replaces all four sides at once.
        ''' </summary>
        Private _padding As DRAVOLIOLayoutInset
        ''' <summary>
        ''' Row-wide cross alignment handed to StackHorizontal. CenterItems and Stretch overwrite
        ''' it, so the last of those calls wins.
        ''' </summary>
        Private _alignment As DRAVOLIOLayoutCrossAlignment
        Private _groupSizingMode As DRAVOLIOLayoutGroupSizingMode
        ''' <summary>
        ''' Kept in the filter-bar enum and converted to a layout main alignment only at build time
        ''' by ResolveMainAlignment.
        ''' </summary>
        Private _mainAlignment As DRAVOLIOApplicationFilterBarAlignment

        ''' <summary>
        ''' Friend, so rows are only created inside this assembly. Until a setter runs, BuildNode
        ''' gets these defaults.
        ''' </summary>
        Friend Sub New()
            _children = New List(Of DRAVOLIOApplicationLayoutControlEntry)()
            ' The Small token is resolved to a base length here, so the default gap is already a
            ' plain number just like one set through Gap.
            _gap = DRAVOLIOLayoutSpacingResolver.ResolveBase(DRAVOLIOLayoutSpacing.Small)
            _padding = DRAVOLIOLayoutInset.Empty
            _alignment = DRAVOLIOLayoutCrossAlignment.Center
            _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic
            _mainAlignment = DRAVOLIOApplicationFilterBarAlignment.Start
        End Sub

        ''' <summary>
        ''' Label, Input and Add append the same kind of entry with Center cross-alignment, so only
        ''' call order decides position. Null controls are skipped.
        ''' </summary>
        Public Function Label(control As DRAVOLIOControlBase, Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationFormRowLayoutBuilder
            If control IsNot Nothing Then _children.Add(New DRAVOLIOApplicationLayoutControlEntry(control, sizeIntent, DRAVOLIOLayoutCrossAlignment.Center))
            Return Me
        End Function

        ''' <summary>
        ''' Input adds the same entry as Label, so the row treats a label and an input alike.
        ''' </summary>
        Public Function Input(control As DRAVOLIOControlBase, Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationFormRowLayoutBuilder
            If control IsNot Nothing Then _children.Add(New DRAVOLIOApplicationLayoutControlEntry(control, sizeIntent, DRAVOLIOLayoutCrossAlignment.Center))
            Return Me
        End Function

        Public Function Add(control As DRAVOLIOControlBase, Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationFormRowLayoutBuilder
            If control IsNot Nothing Then _children.Add(New DRAVOLIOApplicationLayoutControlEntry(control, sizeIntent, DRAVOLIOLayoutCrossAlignment.Center))
            Return Me
        End Function

        ''' <summary>
        ''' The token is resolved at once and only the resulting length is kept. A later Gap or
        ''' Spacing call of either overload replaces it.
        ''' </summary>
        Public Function Gap(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationFormRowLayoutBuilder
            _gap = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
            Return Me
        End Function

        ''' <summary>
        ''' Alias for Gap. Spacing and Gap write the same field, so they can be mixed freely and the
        ''' last call wins.
        ''' </summary>
        Public Function Spacing(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationFormRowLayoutBuilder
            Return Gap(value)
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function Gap(value As Single) As DRAVOLIOApplicationFormRowLayoutBuilder
            ' A raw length is filtered through SafeNonNegative before it is stored. The token
            ' overload skips this filter and relies on the spacing resolver instead.
            _gap = DRAVOLIOApplicationLayoutPageBuilder.SafeNonNegative(value)
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function Spacing(value As Single) As DRAVOLIOApplicationFormRowLayoutBuilder
            Return Gap(value)
        End Function

        Public Function Padding(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationFormRowLayoutBuilder
            ' The token is resolved to an inset through ResolveInsetBase, which is a separate path
            ' from the single length that ResolveBase gives for the gap.
            _padding = DRAVOLIOLayoutSpacingResolver.ResolveInsetBase(value)
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function Padding(all As Single) As DRAVOLIOApplicationFormRowLayoutBuilder
            _padding = New DRAVOLIOLayoutInset(all)
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function Padding(left As Single, top As Single, right As Single, bottom As Single) As DRAVOLIOApplicationFormRowLayoutBuilder
            ' Arguments run left, top, right, bottom, so a swap here changes which edge is padded.
            _padding = New DRAVOLIOLayoutInset(left, top, right, bottom)
            Return Me
        End Function

        ''' <summary>
        ''' This sets the row-wide cross alignment, which is separate from the Center alignment
        ''' stored on each entry.
        ''' </summary>
        Public Function CenterItems() As DRAVOLIOApplicationFormRowLayoutBuilder
            _alignment = DRAVOLIOLayoutCrossAlignment.Center
            Return Me
        End Function

        Public Function Stretch() As DRAVOLIOApplicationFormRowLayoutBuilder
            _alignment = DRAVOLIOLayoutCrossAlignment.Stretch
            Return Me
        End Function

        ''' <summary>
        ''' Sizing mode applies to the whole row. The last call between this and IntrinsicFieldSize
        ''' wins.
        ''' </summary>
        Public Function EqualFieldWidth() As DRAVOLIOApplicationFormRowLayoutBuilder
            _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualWidth
            Return Me
        End Function

        Public Function IntrinsicFieldSize() As DRAVOLIOApplicationFormRowLayoutBuilder
            _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic
            Return Me
        End Function

        ''' <summary>
        ''' Restores the constructor default. Start is also the fallback in ResolveMainAlignment.
        ''' </summary>
        Public Function AlignStart() As DRAVOLIOApplicationFormRowLayoutBuilder
            _mainAlignment = DRAVOLIOApplicationFilterBarAlignment.Start
            Return Me
        End Function

        Public Function AlignCenter() As DRAVOLIOApplicationFormRowLayoutBuilder
            _mainAlignment = DRAVOLIOApplicationFilterBarAlignment.Center
            Return Me
        End Function

        Public Function AlignEnd() As DRAVOLIOApplicationFormRowLayoutBuilder
            _mainAlignment = DRAVOLIOApplicationFilterBarAlignment.[End]
            Return Me
        End Function

        ''' <summary>
        ''' Children are built in add order on every call. Gap and padding are scaled by the
        ''' normalized profile while the stored values stay unscaled.
        ''' </summary>
        Friend Function BuildNode(Optional sizeProfile As DRAVOLIOSizeProfile = Nothing) As DRAVOLIOLayoutNode
            Dim profile As DRAVOLIOSizeProfile
            Dim childNodes As List(Of DRAVOLIOLayoutNode)
            Dim child As DRAVOLIOApplicationLayoutControlEntry
            ' A missing profile comes from the optional argument, and Normalize is applied before
            ' any scaling uses the profile.
            profile = DRAVOLIOSizeProfile.Normalize(sizeProfile)
            childNodes = New List(Of DRAVOLIOLayoutNode)()
            ' An empty row still yields a horizontal stack, with padding but no children.
            For Each child In _children
                childNodes.Add(child.BuildNode())
            Next
            ' The scaled gap and inset are built as temporaries and the fields are left untouched.
            ' The same builder can therefore be built repeatedly, for example once per size
            ' profile, and give consistent results.
            Return DRAVOLIOLayoutBuilder.StackHorizontal(childNodes, DRAVOLIOLayoutSpacingResolver.ScaleLength(_gap, profile), DRAVOLIOLayoutSpacingResolver.ScaleInset(_padding, profile), _alignment, _groupSizingMode, ResolveMainAlignment(_mainAlignment))
        End Function

        Friend Sub CollectControls(target As IList(Of DRAVOLIOControlBase))
            Dim child As DRAVOLIOApplicationLayoutControlEntry
            ' A Nothing target is ignored without error. Otherwise each entry appends its controls
            ' in the order it was added, which matches the order of the built child nodes.
            If target Is Nothing Then Exit Sub
            For Each child In _children
                child.CollectControls(target)
            Next
        End Sub

        ''' <summary>
        ''' Main alignment uses the filter-bar enum. Any value other than Center or End, including
        ''' undefined ones, maps to Start.
        ''' </summary>
        Private Shared Function ResolveMainAlignment(value As DRAVOLIOApplicationFilterBarAlignment) As DRAVOLIOLayoutMainAlignment
            ' For example, AlignCenter stores Center and yields the layout Center, while an
            ' undefined value such as a cast integer falls through both checks and yields Start.
            If value = DRAVOLIOApplicationFilterBarAlignment.Center Then Return DRAVOLIOLayoutMainAlignment.Center
            If value = DRAVOLIOApplicationFilterBarAlignment.[End] Then Return DRAVOLIOLayoutMainAlignment.[End]
            Return DRAVOLIOLayoutMainAlignment.Start
        End Function
    End Class
End Namespace
