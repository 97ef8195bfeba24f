' Assembles the parts of a filter bar into one layout node when BuildNode runs. These parts are
' search, combo and date fields, clear and apply buttons, arbitrary controls, and labeled form
' rows. Fluent setters only record direction, gap, padding, sizing mode and alignments, while the
' Add-style methods create, configure and append entries. BuildNode builds each entry's node in
' add order, scales the base gap and padding by the size profile, and picks StackHorizontal,
' StackVertical or Flow from the direction. An entry's cross alignment is fixed when it is added,
' but the group's cross alignment is read at build time, so the order of setter and Add calls
' matters. CollectControls walks the same entries to gather the hosted controls.
Imports ZenleNor.Components
Imports ZenleNor.Controls
Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Application

    ''' <summary>
    ''' Multi-item filter-bar composition builder. Supports wrapping horizontal filters, single-row
    ''' horizontal toolbars, and vertical filter stacks without exposing layout nodes to callers.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationFilterBarLayoutBuilder

        ''' <summary>
        ''' Holds either DRAVOLIOApplicationLayoutControlEntry or
        ''' DRAVOLIOApplicationFormRowLayoutBuilder, in add order. Any other type is skipped by
        ''' BuildEntryNode and CollectEntryControls. Form rows stay builders until BuildNode so they
        ''' receive the size profile.
        ''' </summary>
        Private ReadOnly _entries As New List(Of Object)()
        ''' <summary>
        ''' The Wrap default makes BuildNode produce a Flow node.
        ''' </summary>
        Private _direction As DRAVOLIOApplicationFilterBarDirection = DRAVOLIOApplicationFilterBarDirection.Wrap
        Private _gap As Single = DRAVOLIOLayoutSpacingResolver.ResolveBase(DRAVOLIOLayoutSpacing.Small)
        Private _padding As DRAVOLIOLayoutInset = DRAVOLIOLayoutInset.Empty
        ''' <summary>
        ''' Defaults to Intrinsic. The value is passed unchanged to the layout call for every
        ''' direction.
        ''' </summary>
        Private _groupSizingMode As DRAVOLIOLayoutGroupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic
        Private _mainAlignment As DRAVOLIOApplicationFilterBarAlignment = DRAVOLIOApplicationFilterBarAlignment.Start
        Private _crossAlignment As DRAVOLIOLayoutCrossAlignment = DRAVOLIOLayoutCrossAlignment.Center
        ''' <summary>
        ''' Set by Stretch, HugContent and CenterItems, and never cleared. While it is False,
        ''' ResolveEntryAlignment and ResolveCrossAlignmentForBuild ignore _crossAlignment and
        ''' derive the alignment from the direction instead.
        ''' </summary>
        Private _crossAlignmentExplicit As Boolean

        Friend Sub New()
        End Sub

#Region " Direction Fluent API "

        Public Function Wrap() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _direction = DRAVOLIOApplicationFilterBarDirection.Wrap
            Return Me
        End Function

        Public Function Horizontal() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _direction = DRAVOLIOApplicationFilterBarDirection.Horizontal
            Return Me
        End Function

        Public Function Vertical() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _direction = DRAVOLIOApplicationFilterBarDirection.Vertical
            Return Me
        End Function

        Public Function Direction(ByVal value As DRAVOLIOApplicationFilterBarDirection) As DRAVOLIOApplicationFilterBarLayoutBuilder
            ' Normalized, so an undefined value is stored as Wrap.
            _direction = NormalizeDirection(value)
            Return Me
        End Function

#End Region

#Region " Layout Fluent API "

        ''' <summary>Gap between filter-bar children using the application-facing shared spacing scale (base pixels; themed scaling runs at build).</summary>
        Public Function Gap(ByVal value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationFilterBarLayoutBuilder
            _gap = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
            Return Me
        End Function

        ''' <summary>Alias of <see cref="Gap(DRAVOLIOLayoutSpacing)"/> for callers that prefer shared spacing terminology.</summary>
        Public Function Spacing(ByVal value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationFilterBarLayoutBuilder
            ' Alias that writes the same _gap field, so the last call to either Gap or Spacing
            ' wins.
            Return Gap(value)
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function Gap(ByVal value As Single) As DRAVOLIOApplicationFilterBarLayoutBuilder
            ' Raw-pixel path. The value passes through the page builder's SafeNonNegative before
            ' it is stored, and BuildNode still scales it by the profile.
            _gap = DRAVOLIOApplicationLayoutPageBuilder.SafeNonNegative(value)
            Return Me
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function Spacing(ByVal value As Single) As DRAVOLIOApplicationFilterBarLayoutBuilder
            Return Gap(value)
        End Function

        ''' <summary>Padding from the shared app-page spacing scale.</summary>
        Public Function Padding(ByVal value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationFilterBarLayoutBuilder
            _padding = DRAVOLIOLayoutSpacingResolver.ResolveInsetBase(value)
            Return Me
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function Padding(ByVal all As Single) As DRAVOLIOApplicationFilterBarLayoutBuilder
            ' Replaces the whole inset, so it discards any padding set earlier from the spacing
            ' scale.
            _padding = New DRAVOLIOLayoutInset(all)
            Return Me
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function Padding(ByVal left As Single, ByVal top As Single, ByVal right As Single, ByVal bottom As Single) As DRAVOLIOApplicationFilterBarLayoutBuilder
            _padding = New DRAVOLIOLayoutInset(left, top, right, bottom)
            Return Me
        End Function

#End Region

#Region " Group Sizing Fluent API "

        Public Function EqualFieldWidth() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualWidth
            Return Me
        End Function

        Public Function EqualFieldSize() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualSize
            Return Me
        End Function

        Public Function IntrinsicFieldSize() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic
            Return Me
        End Function

#End Region

#Region " Main Alignment Fluent API "

        ''' <summary>
        ''' Main alignment reaches only StackHorizontal and StackVertical in BuildNode. The Wrap
        ''' direction builds a Flow node that takes no main alignment, so these setters have no
        ''' effect there.
        ''' </summary>
        Public Function AlignStart() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _mainAlignment = DRAVOLIOApplicationFilterBarAlignment.Start
            Return Me
        End Function

        Public Function AlignCenter() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _mainAlignment = DRAVOLIOApplicationFilterBarAlignment.Center
            Return Me
        End Function

        Public Function AlignEnd() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _mainAlignment = DRAVOLIOApplicationFilterBarAlignment.[End]
            Return Me
        End Function

        Public Function Align(ByVal alignment As DRAVOLIOApplicationFilterBarAlignment) As DRAVOLIOApplicationFilterBarLayoutBuilder
            ' Normalized, so an undefined value is stored as Start.
            _mainAlignment = NormalizeAlignment(alignment)
            Return Me
        End Function

#End Region

#Region " Cross Alignment Fluent API "

        Public Function Stretch() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _crossAlignment = DRAVOLIOLayoutCrossAlignment.Stretch
            _crossAlignmentExplicit = True
            Return Me
        End Function

        Public Function HugContent() As DRAVOLIOApplicationFilterBarLayoutBuilder
            ' Hugging content is expressed as Start cross alignment.
            _crossAlignment = DRAVOLIOLayoutCrossAlignment.Start
            _crossAlignmentExplicit = True
            Return Me
        End Function

        Public Function CenterItems() As DRAVOLIOApplicationFilterBarLayoutBuilder
            _crossAlignment = DRAVOLIOLayoutCrossAlignment.Center
            _crossAlignmentExplicit = True
            Return Me
        End Function

#End Region

#Region " Add Fluent API "

        ''' <summary>Add a generic child to the filter bar. Defaults to center alignment in wrap/horizontal
        ''' rows and Stretch in vertical filter stacks unless a cross alignment is set explicitly.</summary>
        Public Function Add(ByVal control As DRAVOLIOControlBase, Optional ByVal sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationFilterBarLayoutBuilder
            If control IsNot Nothing Then
                ' The alignment is resolved now, not at build. With no explicit cross alignment,
                ' an entry added while the direction is Wrap gets Center. Calling Vertical()
                ' afterwards leaves that entry at Center, even though the group alignment at build
                ' becomes Stretch.
                _entries.Add(New DRAVOLIOApplicationLayoutControlEntry(control, sizeIntent, ResolveEntryAlignment()))
            End If
            Return Me
        End Function

        ''' <summary>Add a child and request full-width layout regardless of direction.</summary>
        Public Function FullWidth(ByVal control As DRAVOLIOControlBase) As DRAVOLIOApplicationFilterBarLayoutBuilder
            If control IsNot Nothing Then
                ' Always FillWidth with Stretch, whatever the direction or the explicit cross
                ' alignment.
                _entries.Add(New DRAVOLIOApplicationLayoutControlEntry(control, DRAVOLIOSize.FillWidth, DRAVOLIOLayoutCrossAlignment.Stretch))
            End If
            Return Me
        End Function

        ''' <summary>Create and add a <see cref="DRAVOLIOSearchTextBox"/> search field.</summary>
        Public Function SearchBox(Optional ByVal placeholder As String = Nothing,
                                  Optional ByVal configure As Action(Of DRAVOLIOSearchTextBox) = Nothing,
                                  Optional ByVal sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationFilterBarLayoutBuilder
            Dim searchField = DRAVOLIOSearchTextBox.Create(Nothing)
            ' Trimmed, and WithPlaceholder is skipped when the result is empty, so Nothing or
            ' whitespace-only input sets no placeholder. For example, "  Name " becomes "Name".
            Dim placeholderText = If(placeholder, String.Empty).Trim()
            If placeholderText.Length > 0 Then
                searchField.WithPlaceholder(placeholderText)
            End If
            ' The configure callback runs after the defaults above, so it can override them. It
            ' also runs before Add, so the control is fully set up when it becomes an entry.
            ApplyFilterBarControlConfiguration(searchField, configure)
            Return Add(searchField, sizeIntent)
        End Function

        ''' <summary>Create and add a <see cref="DRAVOLIOComboBox"/> filter field.</summary>
        Public Function ComboBox(Optional ByVal items As IEnumerable(Of String) = Nothing,
                                 Optional ByVal selectedIndex As Integer = -1,
                                 Optional ByVal configure As Action(Of DRAVOLIOComboBox) = Nothing,
                                 Optional ByVal sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationFilterBarLayoutBuilder
            Dim comboField = DRAVOLIOComboBox.Create()
            If items IsNot Nothing Then
                comboField.WithItems(items)
            End If
            ' A negative index, including the default -1, skips SelectIndex. A non-negative index
            ' is passed on without being checked against the item count.
            If selectedIndex >= 0 Then
                comboField.SelectIndex(selectedIndex)
            End If
            ApplyFilterBarControlConfiguration(comboField, configure)
            Return Add(comboField, sizeIntent)
        End Function

        ''' <summary>Create and add a <see cref="DRAVOLIODatePicker"/> filter field.</summary>
        Public Function DatePicker(Optional ByVal selectedDate As Date? = Nothing,
                                   Optional ByVal configure As Action(Of DRAVOLIODatePicker) = Nothing,
                                   Optional ByVal sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationFilterBarLayoutBuilder
            Dim dateField = DRAVOLIODatePicker.Create()
            ' The picker's SelectedDate is assigned only when a date is supplied, so omitting the
            ' argument leaves it as the control was created.
            If selectedDate.HasValue Then
                dateField.SelectedDate = selectedDate
            End If
            ApplyFilterBarControlConfiguration(dateField, configure)
            Return Add(dateField, sizeIntent)
        End Function

        ''' <summary>Create and add a subtle action button used to clear filters.</summary>
        Public Function ClearAction(Optional ByVal text As String = Nothing,
                                   Optional ByVal action As Action(Of DRAVOLIOButton) = Nothing,
                                   Optional ByVal configure As Action(Of DRAVOLIOButton) = Nothing,
                                   Optional ByVal sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationFilterBarLayoutBuilder
            ' For example, text Nothing or "  " falls back to "Clear".
            Dim button = CreateFilterBarActionButton(text, "Clear", DRAVOLIOButtonIntent.Subtle, action)
            ApplyFilterBarControlConfiguration(button, configure)
            ' When no size intent is given, the button hugs its content instead of taking the
            ' Nothing intent that Add would otherwise receive.
            Return Add(button, If(sizeIntent, DRAVOLIOSize.HugContent))
        End Function

        ''' <summary>Create and add a primary action button used to apply filters.</summary>
        Public Function ApplyAction(Optional ByVal text As String = Nothing,
                                   Optional ByVal action As Action(Of DRAVOLIOButton) = Nothing,
                                   Optional ByVal configure As Action(Of DRAVOLIOButton) = Nothing,
                                   Optional ByVal sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationFilterBarLayoutBuilder
            Dim button = CreateFilterBarActionButton(text, "Apply", DRAVOLIOButtonIntent.Primary, action)
            ApplyFilterBarControlConfiguration(button, configure)
            Return Add(button, If(sizeIntent, DRAVOLIOSize.HugContent))
        End Function

        ''' <summary>Add a labeled filter field composed from the existing row-level builder.</summary>
        Public Function Field(ByVal labelControl As DRAVOLIOControlBase,
                              ByVal inputControl As DRAVOLIOControlBase,
                              Optional ByVal inputSizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationFilterBarLayoutBuilder
            ' Labeled fields are stored as row builders, not control entries, so they receive
            ' neither the resolved entry alignment nor a size intent at this level. The label is
            ' given a Nothing size intent.
            Dim row As New DRAVOLIOApplicationFormRowLayoutBuilder()
            row.Label(labelControl, Nothing)
            row.Input(inputControl, inputSizeIntent)
            _entries.Add(row)
            Return Me
        End Function

        ''' <summary>Build a screen-specific labeled field with the existing form-row builder.</summary>
        Public Function FormRow(ByVal buildAction As Action(Of DRAVOLIOApplicationFormRowLayoutBuilder)) As DRAVOLIOApplicationFilterBarLayoutBuilder
            ' Unlike Add, which ignores a Nothing control, a missing build action is an error.
            If buildAction Is Nothing Then
                Throw New ArgumentNullException(NameOf(buildAction))
            End If

            Dim row As New DRAVOLIOApplicationFormRowLayoutBuilder()
            ' The callback runs immediately, but the row is kept as a builder and built only in
            ' BuildNode. It is therefore built with the profile given at build time.
            buildAction(row)
            _entries.Add(row)
            Return Me
        End Function

#End Region

#Region " Internal Materialization "

        Friend Function BuildNode(Optional ByVal sizeProfile As DRAVOLIOSizeProfile = Nothing) As DRAVOLIOLayoutNode
            Dim profile = DRAVOLIOSizeProfile.Normalize(sizeProfile)
            Dim childNodes As New List(Of DRAVOLIOLayoutNode)()

            For Each entry In _entries
                ' Entries of any unrecognized type produce Nothing and are dropped, so the child
                ' list can be shorter than _entries.
                Dim node = BuildEntryNode(entry, profile)
                If node IsNot Nothing Then
                    childNodes.Add(node)
                End If
            Next

            Dim scaledGap = DRAVOLIOLayoutSpacingResolver.ScaleLength(_gap, profile)
            Dim scaledPadding = DRAVOLIOLayoutSpacingResolver.ScaleInset(_padding, profile)
            ' Read now rather than at Add time. For example, Vertical with no explicit cross
            ' alignment gives Stretch here, even for entries that were added with Center.
            Dim crossAlignment = ResolveCrossAlignmentForBuild()

            Select Case NormalizeDirection(_direction)
                Case DRAVOLIOApplicationFilterBarDirection.Horizontal
                    Return DRAVOLIOLayoutBuilder.StackHorizontal(childNodes, scaledGap, scaledPadding, crossAlignment, _groupSizingMode, ResolveMainAlignment(_mainAlignment))

                Case DRAVOLIOApplicationFilterBarDirection.Vertical
                    Return DRAVOLIOLayoutBuilder.StackVertical(childNodes, scaledGap, scaledPadding, crossAlignment, _groupSizingMode, ResolveMainAlignment(_mainAlignment))

                Case Else
                    ' Wrap and any undefined direction end up here. Flow receives no main
                    ' alignment.
                    Return DRAVOLIOLayoutBuilder.Flow(childNodes, scaledGap, scaledPadding, crossAlignment, _groupSizingMode)
            End Select
        End Function

        Friend Sub CollectControls(ByVal target As IList(Of DRAVOLIOControlBase))
            ' A Nothing target makes collection a no-op rather than an error.
            If target Is Nothing Then
                Return
            End If

            For Each entry In _entries
                CollectEntryControls(entry, target)
            Next
        End Sub

        ''' <summary>
        ''' Called by Add, so its answer is frozen into each control entry at the moment that entry
        ''' is added.
        ''' </summary>
        Private Function ResolveEntryAlignment() As DRAVOLIOLayoutCrossAlignment
            If _crossAlignmentExplicit Then
                Return _crossAlignment
            End If

            If NormalizeDirection(_direction) = DRAVOLIOApplicationFilterBarDirection.Vertical Then
                Return DRAVOLIOLayoutCrossAlignment.Stretch
            End If

            Return DRAVOLIOLayoutCrossAlignment.Center
        End Function

        ''' <summary>
        ''' Same rule as ResolveEntryAlignment, but evaluated once per BuildNode for the whole
        ''' group.
        ''' </summary>
        Private Function ResolveCrossAlignmentForBuild() As DRAVOLIOLayoutCrossAlignment
            If _crossAlignmentExplicit Then
                Return _crossAlignment
            End If

            If NormalizeDirection(_direction) = DRAVOLIOApplicationFilterBarDirection.Vertical Then
                Return DRAVOLIOLayoutCrossAlignment.Stretch
            End If

            Return DRAVOLIOLayoutCrossAlignment.Center
        End Function

        ''' <summary>
        ''' Generic so the callback receives the concrete control type, and it is invoked only when
        ''' both the control and the callback are present.
        ''' </summary>
        Private Shared Sub ApplyFilterBarControlConfiguration(Of TControl As DRAVOLIOControlBase)(ByVal control As TControl, ByVal configure As Action(Of TControl))
            If control IsNot Nothing AndAlso configure IsNot Nothing Then
                configure(control)
            End If
        End Sub

        Private Shared Function CreateFilterBarActionButton(ByVal text As String, ByVal fallbackText As String, ByVal intent As DRAVOLIOButtonIntent, ByVal action As Action(Of DRAVOLIOButton)) As DRAVOLIOButton
            ' Trimmed caller text wins. Otherwise the trimmed fallback is used, and "Action" is
            ' the last resort. For example, text "  " with fallback "Apply" gives "Apply", and
            ' empty text with an empty fallback gives "Action".
            Dim buttonText = If(text, String.Empty).Trim()
            If buttonText.Length = 0 Then
                buttonText = If(fallbackText, String.Empty).Trim()
            End If
            If buttonText.Length = 0 Then
                buttonText = "Action"
            End If

            Dim button = DRAVOLIOButton.Create(buttonText)
            button.Intent = intent
            ' Intent and personality are set before the configure callback runs in ClearAction and
            ' ApplyAction, so that callback can still change them.
            button.Personality = DRAVOLIOButtonPersonality.DRAVOLIO
            If action IsNot Nothing Then
                ' The command is attached only for a supplied action, so a Nothing action yields a
                ' button with no command from this builder.
                button.WithCommand(action)
            End If
            Return button
        End Function

        ''' <summary>
        ''' Control entries are built without the profile, while form rows receive it, because the
        ''' rows are still builders at this point.
        ''' </summary>
        Private Shared Function BuildEntryNode(ByVal entry As Object, ByVal profile As DRAVOLIOSizeProfile) As DRAVOLIOLayoutNode
            If TypeOf entry Is DRAVOLIOApplicationLayoutControlEntry Then
                Return DirectCast(entry, DRAVOLIOApplicationLayoutControlEntry).BuildNode()
            End If

            If TypeOf entry Is DRAVOLIOApplicationFormRowLayoutBuilder Then
                Return DirectCast(entry, DRAVOLIOApplicationFormRowLayoutBuilder).BuildNode(profile)
            End If

            Return Nothing
        End Function

        Private Shared Sub CollectEntryControls(ByVal entry As Object, ByVal target As IList(Of DRAVOLIOControlBase))
            If TypeOf entry Is DRAVOLIOApplicationLayoutControlEntry Then
                DirectCast(entry, DRAVOLIOApplicationLayoutControlEntry).CollectControls(target)
            ElseIf TypeOf entry Is DRAVOLIOApplicationFormRowLayoutBuilder Then
                DirectCast(entry, DRAVOLIOApplicationFormRowLayoutBuilder).CollectControls(target)
            End If
        End Sub

        ''' <summary>
        ''' Enum.IsDefined accepts only named members, so any other value falls back to Wrap.
        ''' </summary>
        Private Shared Function NormalizeDirection(ByVal value As DRAVOLIOApplicationFilterBarDirection) As DRAVOLIOApplicationFilterBarDirection
            If [Enum].IsDefined(GetType(DRAVOLIOApplicationFilterBarDirection), value) Then
                Return value
            End If
            Return DRAVOLIOApplicationFilterBarDirection.Wrap
        End Function

        ''' <summary>
        ''' Any value that is not a named member falls back to Start.
        ''' </summary>
        Private Shared Function NormalizeAlignment(ByVal value As DRAVOLIOApplicationFilterBarAlignment) As DRAVOLIOApplicationFilterBarAlignment
            If [Enum].IsDefined(GetType(DRAVOLIOApplicationFilterBarAlignment), value) Then
                Return value
            End If
            Return DRAVOLIOApplicationFilterBarAlignment.Start
        End Function

        Private Shared Function ResolveMainAlignment(ByVal value As DRAVOLIOApplicationFilterBarAlignment) As DRAVOLIOLayoutMainAlignment
            ' Normalizes again before mapping. Start, and anything other than Center or End, maps
            ' to Start.
            Select Case NormalizeAlignment(value)
                Case DRAVOLIOApplicationFilterBarAlignment.Center
                    Return DRAVOLIOLayoutMainAlignment.Center

                Case DRAVOLIOApplicationFilterBarAlignment.[End]
                    Return DRAVOLIOLayoutMainAlignment.[End]

                Case Else
                    Return DRAVOLIOLayoutMainAlignment.Start
            End Select
        End Function

#End Region

    End Class

End Namespace
