' Collects controls for a row of actions and turns them into one horizontal stack layout node. The
' fluent setters only record spacing, padding, sizing mode and main-axis alignment in fields and
' return the same builder, so nothing is laid out until BuildNode runs. BuildNode builds each
' added entry's node in add order, scales the stored base spacing and padding by the normalized
' size profile, and hands everything to DRAVOLIOLayoutBuilder.StackHorizontal. CollectControls
' walks the same entries so the hosted controls can be gathered apart from the layout node. The
' constructor is Friend, so only code in the same assembly can create a builder.
Imports ZenleNor.Controls
Imports ZenleNor.Layout

Namespace ZenleNor.Application

    ''' <summary>
    ''' Multi-item action-bar (button row) composition builder. Declares a default horizontal
    ''' end-aligned group layout for compact button or icon-button actions without exposing the
    ''' underlying layout node to callers.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationActionGroupLayoutBuilder

        ''' <summary>
        ''' Entries in add order. BuildNode and CollectControls both walk this list in the same
        ''' order.
        ''' </summary>
        Private ReadOnly _children As New List(Of DRAVOLIOApplicationLayoutControlEntry)()
        ''' <summary>
        ''' Held in unscaled base units. Size-profile scaling happens only in BuildNode, so the same
        ''' builder can be built for different profiles without calling the setters again.
        ''' </summary>
        Private _spacing As Single = DRAVOLIOLayoutSpacingResolver.ResolveBase(DRAVOLIOLayoutSpacing.Small)
        Private _padding As DRAVOLIOLayoutInset = DRAVOLIOLayoutInset.Empty
        Private _groupSizingMode As DRAVOLIOLayoutGroupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualWidth
        Private _alignment As DRAVOLIOApplicationActionGroupAlignment = DRAVOLIOApplicationActionGroupAlignment.[End]
        ''' <summary>
        ''' No method of this builder assigns this field, so the group cross alignment passed to
        ''' StackHorizontal stays Center. Each entry added through Add still carries its own Stretch
        ''' alignment.
        ''' </summary>
        Private _crossAlignment As DRAVOLIOLayoutCrossAlignment = DRAVOLIOLayoutCrossAlignment.Center

        Friend Sub New()
        End Sub

#Region " Fluent API "

        ''' <summary>Gap between items using the application-facing shared spacing scale (base pixels; themed scaling runs at build).</summary>
        Public Function Spacing(ByVal value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationActionGroupLayoutBuilder
            ' Resolved to a base length here. The profile scaling is applied later, in BuildNode.
            _spacing = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
            Return Me
        End Function

        Public Function Gap(ByVal value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationActionGroupLayoutBuilder
            ' Alias that writes the same _spacing field, so the last call to either Spacing or Gap
            ' wins.
            Return Spacing(value)
        End Function

        ''' <summary>Spacing between items (uniform pixels). Internal; application consumers use the shared spacing scale.</summary>
        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function Spacing(ByVal value As Single) As DRAVOLIOApplicationActionGroupLayoutBuilder
            ' Raw-pixel path. The value goes through the page builder's SafeNonNegative before it
            ' is stored, and BuildNode still scales it by the profile like a resolved scale value.
            _spacing = DRAVOLIOApplicationLayoutPageBuilder.SafeNonNegative(value)
            Return Me
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function Gap(ByVal value As Single) As DRAVOLIOApplicationActionGroupLayoutBuilder
            Return Spacing(value)
        End Function

        ''' <summary>Padding from the shared app-page spacing scale.</summary>
        Public Function Padding(ByVal value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationActionGroupLayoutBuilder
            _padding = DRAVOLIOLayoutSpacingResolver.ResolveInsetBase(value)
            Return Me
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function Padding(ByVal all As Single) As DRAVOLIOApplicationActionGroupLayoutBuilder
            ' Both raw-pixel overloads replace the whole inset, so they discard any padding set
            ' earlier from the spacing scale rather than merging with it.
            _padding = New DRAVOLIOLayoutInset(all)
            Return Me
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function Padding(ByVal left As Single, ByVal top As Single, ByVal right As Single, ByVal bottom As Single) As DRAVOLIOApplicationActionGroupLayoutBuilder
            _padding = New DRAVOLIOLayoutInset(left, top, right, bottom)
            Return Me
        End Function

        ''' <summary>Equal-width sizing mode.</summary>
        Public Function EqualItemWidth() As DRAVOLIOApplicationActionGroupLayoutBuilder
            _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualWidth
            Return Me
        End Function

        ''' <summary>Equal-size sizing mode.</summary>
        Public Function EqualItemSize() As DRAVOLIOApplicationActionGroupLayoutBuilder
            _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualSize
            Return Me
        End Function

        ''' <summary>Intrinsic sizing mode.</summary>
        Public Function IntrinsicItemSize() As DRAVOLIOApplicationActionGroupLayoutBuilder
            _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic
            Return Me
        End Function

        Public Function AlignStart() As DRAVOLIOApplicationActionGroupLayoutBuilder
            _alignment = DRAVOLIOApplicationActionGroupAlignment.Start
            Return Me
        End Function

        Public Function AlignCenter() As DRAVOLIOApplicationActionGroupLayoutBuilder
            _alignment = DRAVOLIOApplicationActionGroupAlignment.Center
            Return Me
        End Function

        Public Function AlignEnd() As DRAVOLIOApplicationActionGroupLayoutBuilder
            _alignment = DRAVOLIOApplicationActionGroupAlignment.[End]
            Return Me
        End Function

        Public Function Align(ByVal alignment As DRAVOLIOApplicationActionGroupAlignment) As DRAVOLIOApplicationActionGroupLayoutBuilder
            ' Unlike AlignStart, AlignCenter and AlignEnd, this accepts any enum value, so the
            ' value is normalized first. An undefined value such as CType(99,
            ' DRAVOLIOApplicationActionGroupAlignment) is stored as End, which matches the
            ' default.
            _alignment = NormalizeAlignment(alignment)
            Return Me
        End Function

        Public Function Add(ByVal control As DRAVOLIOControlBase, Optional ByVal sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationActionGroupLayoutBuilder
            ' A Nothing control is ignored and the builder is still returned, so the chain
            ' continues. The size intent, which is Nothing when omitted, is stored with the entry
            ' together with Stretch cross alignment.
            If control IsNot Nothing Then
                _children.Add(New DRAVOLIOApplicationLayoutControlEntry(control, sizeIntent, DRAVOLIOLayoutCrossAlignment.Stretch))
            End If
            Return Me
        End Function

#End Region

#Region " Internal Materialization "

        Friend Function BuildNode(Optional ByVal sizeProfile As DRAVOLIOSizeProfile = Nothing) As DRAVOLIOLayoutNode
            ' Normalizing first means a Nothing argument still yields a profile to scale spacing
            ' and padding with.
            Dim profile = DRAVOLIOSizeProfile.Normalize(sizeProfile)
            Dim childNodes As New List(Of DRAVOLIOLayoutNode)()

            For Each child In _children
                childNodes.Add(child.BuildNode())
            Next

            Return DRAVOLIOLayoutBuilder.StackHorizontal(
                childNodes,
                DRAVOLIOLayoutSpacingResolver.ScaleLength(_spacing, profile),
                DRAVOLIOLayoutSpacingResolver.ScaleInset(_padding, profile),
                _crossAlignment,
                _groupSizingMode,
                ResolveMainAlignment(_alignment))
        End Function

        Friend Sub CollectControls(ByVal target As IList(Of DRAVOLIOControlBase))
            If target Is Nothing Then
                Return
            End If

            For Each child In _children
                child.CollectControls(target)
            Next
        End Sub

        Private Shared Function NormalizeAlignment(ByVal value As DRAVOLIOApplicationActionGroupAlignment) As DRAVOLIOApplicationActionGroupAlignment
            If [Enum].IsDefined(GetType(DRAVOLIOApplicationActionGroupAlignment), value) Then
                Return value
            End If
            Return DRAVOLIOApplicationActionGroupAlignment.[End]
        End Function

        Private Shared Function ResolveMainAlignment(ByVal value As DRAVOLIOApplicationActionGroupAlignment) As DRAVOLIOLayoutMainAlignment
            ' Normalizes again, so even an undefined stored value maps like End. Start, and
            ' anything other than Center or End, maps to Start.
            Select Case NormalizeAlignment(value)
                Case DRAVOLIOApplicationActionGroupAlignment.Center
                    Return DRAVOLIOLayoutMainAlignment.Center

                Case DRAVOLIOApplicationActionGroupAlignment.[End]
                    Return DRAVOLIOLayoutMainAlignment.[End]

                Case Else
                    Return DRAVOLIOLayoutMainAlignment.Start
            End Select
        End Function

#End Region

    End Class

End Namespace
