Namespace ZenleNor.Application
    ''' <summary>
    ''' One row of the selection panel. Key is the value handed back, and Text is what is shown.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSelectionPanelItem
        Friend Sub New()
        End Sub

        Friend Sub New(key As String, text As String, Optional selected As Boolean = False, Optional recommended As Boolean = False, Optional enabled As Boolean = True, Optional visible As Boolean = True, Optional userState As Object = Nothing)
            ' A null key or text is stored as empty. Keys are not checked for uniqueness, so
            ' duplicate keys are kept as given.
            Me.Key = If(key, String.Empty)
            Me.Text = If(text, String.Empty)
            Me.Selected = selected
            Me.Recommended = recommended
            Me.Enabled = enabled
            Me.Visible = visible
            Me.UserState = userState
        End Sub

        ''' <summary>
        ''' Enabled and Visible stay True and UserState stays Nothing. Use the full constructor to
        ''' set them.
        ''' </summary>
        Friend Shared Function Create(key As String, text As String, Optional selected As Boolean = False, Optional recommended As Boolean = False) As DRAVOLIOSelectionPanelItem
            Return New DRAVOLIOSelectionPanelItem(key, text, selected, recommended)
        End Function

        Friend Function Clone() As DRAVOLIOSelectionPanelItem
            ' This is a shallow copy. UserState is the same object reference as in the source
            ' item, not a copy of it.
            Return New DRAVOLIOSelectionPanelItem(Key, Text, Selected, Recommended, Enabled, Visible, UserState)
        End Function

        ''' <summary>
        ''' Gets or sets the stable value returned for the item.
        ''' </summary>
        Friend Property Key As String = String.Empty

        ''' <summary>
        ''' Gets or sets the display text for the item.
        ''' </summary>
        Friend Property Text As String = String.Empty

        ''' <summary>
        ''' Gets or sets whether the item is selected when the panel opens.
        ''' </summary>
        Friend Property Selected As Boolean = False

        ''' <summary>
        ''' Gets or sets whether the item is recommended.
        ''' </summary>
        Friend Property Recommended As Boolean = False

        ''' <summary>
        ''' Gets or sets whether the item can be selected.
        ''' </summary>
        Friend Property Enabled As Boolean = True

        ''' <summary>
        ''' Gets or sets whether the row is shown at all.
        ''' </summary>
        Friend Property Visible As Boolean = True

        ''' <summary>
        ''' Gets or sets caller-defined data attached to the item.
        ''' </summary>
        Friend Property UserState As Object
    End Class
End Namespace
