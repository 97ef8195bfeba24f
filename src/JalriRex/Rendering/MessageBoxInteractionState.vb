Option Strict On

Imports JalriRex.Components

Namespace JalriRex.Rendering

    ''' <summary>
    ''' Mutable pointer and scroll state for one presentation of the dialog.
    ''' </summary>
    Friend NotInheritable Class MessageBoxInteractionState

        Public Property CloseHover As Boolean
        Public Property ClosePressed As Boolean
        ''' <summary>
        ''' This can be set to Nothing from outside. Reset re-creates the list in that case.
        ''' </summary>
        Public Property ButtonStates As List(Of DRAVOLIOButtonState)
        Public Property ContentScrollOffsetY As Single
        Public Property CheckBoxHover As Boolean
        Public Property CheckBoxPressed As Boolean

        ''' <summary>
        ''' Runs Reset so ButtonStates is never Nothing after construction.
        ''' </summary>
        Public Sub New()
            Reset()
        End Sub

        ''' <summary>
        ''' Clears hover/pressed flags, the per-button state list, the vertical
        ''' content scroll offset and the check-box hover/pressed flags so each new
        ''' presentation starts from a clean, top-of-list interaction context. The
        ''' button-state list identity is preserved (cleared in place). Allocation
        ''' happens only when the list is null.
        ''' </summary>
        Public Sub Reset()

            Me.CloseHover = False
            Me.ClosePressed = False

            If Me.ButtonStates Is Nothing Then
                Me.ButtonStates = New List(Of DRAVOLIOButtonState)()
            Else
                Me.ButtonStates.Clear()
            End If

            ' No carry-over of mouse-wheel position between dialogs.
            Me.ContentScrollOffsetY = 0F

            ' No carry-over of check-box hover/pressed visuals between dialogs.
            Me.CheckBoxHover = False
            Me.CheckBoxPressed = False
        End Sub

    End Class

End Namespace
