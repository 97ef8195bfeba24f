' Models one list view row: display text, an opaque tag, sub-item texts for later columns, enabled
' and folder flags, and a kind that marks normal items or group headers. Group headers are forced
' disabled and non-folder, and IsSelectable is true only for enabled Normal items, which is what
' hit testing checks. Changes are sent to the attached owner, either as visual changes (text,
' folder flag, sub-items) or as selectable-state changes (kind, enabled). The With and As methods
' mutate through the same setters and return the same instance, so they chain.
Namespace ZenleNor.Components

    Public NotInheritable Class DRAVOLIOListViewItem

        Private _text As String = String.Empty
        Private _tag As Object = Nothing
        Private _enabled As Boolean = True
        Private _isFolder As Boolean = False
        Private _kind As DRAVOLIOListViewItemKind = DRAVOLIOListViewItemKind.Normal
        ''' <summary>
        ''' Mutable storage that only SetSubItems changes.
        ''' </summary>
        Private ReadOnly _subItems As New List(Of String)()
        ''' <summary>
        ''' A read-only wrapper created once over _subItems, so callers see updates but cannot
        ''' modify the list.
        ''' </summary>
        Private ReadOnly _subItemsView As IReadOnlyList(Of String)
        Private _ownerView As DRAVOLIOListView = Nothing

        Public Sub New()
            _subItemsView = _subItems.AsReadOnly()
        End Sub

        Public Sub New(text As String)
            ' Chains to the parameterless constructor so the read-only view is always created.
            MyClass.New()
            _text = If(text, String.Empty)
        End Sub

        ''' <summary>
        ''' The initializer sets Kind first, which already clears Enabled and IsFolder; no owner is
        ''' attached yet, so nothing is notified.
        ''' </summary>
        Friend Shared Function CreateGroupHeader(text As String) As DRAVOLIOListViewItem
            Return New DRAVOLIOListViewItem(text) With {
                .Kind = DRAVOLIOListViewItemKind.GroupHeader,
                .Enabled = False,
                .IsFolder = False
            }
        End Function

        Public Property Kind As DRAVOLIOListViewItemKind
            Get
                Return _kind
            End Get
            Set(value As DRAVOLIOListViewItemKind)
                If _kind = value Then
                    Exit Property
                End If

                _kind = value

                ' Becoming a group header clears both flags through their fields, so only one
                ' notification follows. Leaving GroupHeader does not restore them, so the item
                ' stays disabled until Enabled is set again.
                If _kind = DRAVOLIOListViewItemKind.GroupHeader Then
                    _enabled = False
                    _isFolder = False
                End If

                NotifyOwnerSelectableStateChanged()
            End Set
        End Property

        Public ReadOnly Property IsGroupHeader As Boolean
            Get
                Return _kind = DRAVOLIOListViewItemKind.GroupHeader
            End Get
        End Property

        ''' <summary>
        ''' Only Normal items that are enabled can be selected; group headers never can.
        ''' </summary>
        Public ReadOnly Property IsSelectable As Boolean
            Get
                Return _kind = DRAVOLIOListViewItemKind.Normal AndAlso _enabled
            End Get
        End Property

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                Dim normalized As String = If(value, String.Empty)
                ' Ordinal comparison, so a case-only change is still reported.
                If String.Equals(_text, normalized, StringComparison.Ordinal) Then
                    Exit Property
                End If

                _text = normalized
                NotifyOwnerVisualChanged()
            End Set
        End Property

        Public Property Tag As Object
            Get
                Return _tag
            End Get
            Set(value As Object)
                ' Tag is stored without a change check or any notification.
                _tag = value
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                ' Group headers ignore Enabled = True; the value is normalized to False, which
                ' matches the current state, so the setter exits.
                Dim normalized As Boolean = If(_kind = DRAVOLIOListViewItemKind.GroupHeader, False, value)
                If _enabled = normalized Then
                    Exit Property
                End If

                _enabled = normalized
                NotifyOwnerSelectableStateChanged()
            End Set
        End Property

        Public Property IsFolder As Boolean
            Get
                Return _isFolder
            End Get
            Set(value As Boolean)
                Dim normalized As Boolean = If(_kind = DRAVOLIOListViewItemKind.GroupHeader, False, value)
                If _isFolder = normalized Then
                    Exit Property
                End If

                _isFolder = normalized
                NotifyOwnerVisualChanged()
            End Set
        End Property

        Public ReadOnly Property SubItems As IReadOnlyList(Of String)
            Get
                Return _subItemsView
            End Get
        End Property

        Public Sub SetSubItems(values As IEnumerable(Of String))
            ' The old contents are copied before clearing so the new list can be compared
            ' afterwards. A null sequence empties the list, and null entries become empty strings.
            Dim oldItems As New List(Of String)(_subItems)
            Dim newItems As New List(Of String)()

            If values IsNot Nothing Then
                For Each value As String In values
                    newItems.Add(If(value, String.Empty))
                Next
            End If

            _subItems.Clear()
            _subItems.AddRange(newItems)

            ' Notifies only when the contents or order actually changed, using string equality
            ' element by element.
            If Not oldItems.SequenceEqual(_subItems) Then
                NotifyOwnerVisualChanged()
            End If
        End Sub

        ''' <summary>
        ''' Column 0, and any negative index, maps to Text; column n maps to sub-item n-1. An index
        ''' past the sub-items gives an empty string, so column 2 with one sub-item returns "".
        ''' </summary>
        Public Function GetCellText(columnIndex As Integer) As String
            If columnIndex <= 0 Then
                Return _text
            End If

            Dim subIndex As Integer = columnIndex - 1
            If subIndex < 0 OrElse subIndex >= _subItems.Count Then
                Return String.Empty
            End If

            Return If(_subItems(subIndex), String.Empty)
        End Function

        ''' <summary>
        ''' Replaces any previous owner; Nothing makes later changes silent.
        ''' </summary>
        Friend Sub AttachOwner(owner As DRAVOLIOListView)
            _ownerView = owner
        End Sub

        Private Sub NotifyOwnerVisualChanged()
            If _ownerView Is Nothing Then
                Return
            End If

            _ownerView.NotifyItemVisualChanged(Me)
        End Sub

        Private Sub NotifyOwnerSelectableStateChanged()
            If _ownerView Is Nothing Then
                Return
            End If

            _ownerView.NotifyItemSelectableStateChanged(Me)
        End Sub

        ''' <summary>
        ''' Public factories: Create builds a Normal item, and GroupHeader wraps the Friend
        ''' CreateGroupHeader.
        ''' </summary>
        Public Shared Function Create(text As String) As DRAVOLIOListViewItem
            Return New DRAVOLIOListViewItem(text)
        End Function

        Public Shared Function GroupHeader(text As String) As DRAVOLIOListViewItem
            Return CreateGroupHeader(text)
        End Function

        ''' <summary>
        ''' The fluent methods go through the property setters, so on an attached item they raise
        ''' the same notifications.
        ''' </summary>
        Public Function WithText(text As String) As DRAVOLIOListViewItem
            Me.Text = If(text, String.Empty)
            Return Me
        End Function

        Public Function WithTag(value As Object) As DRAVOLIOListViewItem
            Me.Tag = value
            Return Me
        End Function

        Public Function WithSubItems(values As IEnumerable(Of String)) As DRAVOLIOListViewItem
            SetSubItems(values)
            Return Me
        End Function

        ''' <summary>
        ''' On a group header this has no effect, because the IsFolder setter forces False.
        ''' </summary>
        Public Function AsFolder(Optional value As Boolean = True) As DRAVOLIOListViewItem
            IsFolder = value
            Return Me
        End Function

        Public Function AsFile() As DRAVOLIOListViewItem
            IsFolder = False
            Return Me
        End Function

        Public Function EnabledItem(Optional value As Boolean = True) As DRAVOLIOListViewItem
            Enabled = value
            Return Me
        End Function

        Public Function DisabledItem() As DRAVOLIOListViewItem
            Enabled = False
            Return Me
        End Function

        ''' <summary>
        ''' Returns the display text, so an item shows as its text wherever ToString is used.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return _text
        End Function

    End Class

End Namespace
