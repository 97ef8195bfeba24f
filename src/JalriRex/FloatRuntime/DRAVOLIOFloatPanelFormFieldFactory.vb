' Shared helpers that add labels, editors, check boxes and buttons to a group box, one below the
' other. Each helper asks the stack layout for the next rectangle with NextRect and then moves it
' down with AddGap. The layout is the only shared state, so fields appear in the same order as the
' calls. A labelled text or combo field uses 22 + 6 + 36 + 14 = 78 units of height before the next
' field begins.
Imports JalriRex.Components
Imports JalriRex.Controls

Namespace JalriRex.FloatRuntime
    Friend NotInheritable Class DRAVOLIOFloatPanelFormFieldFactory
        ''' <summary>
        ''' These are the heights and gaps used for every labelled field, check box and section
        ''' break unless a caller passes another size.
        ''' </summary>
        Public Const DefaultLabelHeight As Single = 22.0F
        Public Const DefaultEditorHeight As Single = 36.0F
        Public Const DefaultFieldGap As Single = 6.0F
        Public Const DefaultSectionGap As Single = 14.0F

        ''' <summary>
        ''' The constructor is private, so the class is only used through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function AddTextBoxField(group As DRAVOLIOGroupBox,
                                              layout As DRAVOLIOFloatPanelStackLayout,
                                              labelText As String,
                                              textBox As DRAVOLIOTextBox) As DRAVOLIOTextBox
            ' If the group or layout is missing, the editor is handed back unplaced and the layout
            ' does not move. A missing editor returns Nothing and adds no label.
            If group Is Nothing Then Return textBox
            If layout Is Nothing Then Return textBox
            If textBox Is Nothing Then Return Nothing

            ' The label comes first and takes the 22-unit row above the editor; a Nothing caption
            ' gives an empty label.
            Dim label As DRAVOLIOLabel = CreateLabel(labelText)
            group.AddChild(label, layout.NextRect(DefaultLabelHeight))
            layout.AddGap(DefaultFieldGap)
            group.AddChild(textBox, layout.NextRect(DefaultEditorHeight))
            ' The larger section gap comes after the editor, so the next field sits 14 units below
            ' it instead of 6.
            layout.AddGap(DefaultSectionGap)
            Return textBox
        End Function

        ''' <summary>
        ''' Places a combo box exactly the way AddTextBoxField places a text box, with the same
        ''' guards, heights and gaps.
        ''' </summary>
        Public Shared Function AddComboBoxField(group As DRAVOLIOGroupBox,
                                                layout As DRAVOLIOFloatPanelStackLayout,
                                                labelText As String,
                                                combo As DRAVOLIOComboBox) As DRAVOLIOComboBox
            If group Is Nothing Then Return combo
            If layout Is Nothing Then Return combo
            If combo Is Nothing Then Return Nothing

            Dim label As DRAVOLIOLabel = CreateLabel(labelText)
            group.AddChild(label, layout.NextRect(DefaultLabelHeight))
            layout.AddGap(DefaultFieldGap)
            group.AddChild(combo, layout.NextRect(DefaultEditorHeight))
            layout.AddGap(DefaultSectionGap)
            Return combo
        End Function

        ''' <summary>
        ''' A check box gets no separate label row. Its trailing gap is 6 plus the extra gap, and a
        ''' negative extra counts as 0, so an extra of 8 gives 14, the same as a section gap.
        ''' </summary>
        Public Shared Function AddCheckBoxField(group As DRAVOLIOGroupBox,
                                                layout As DRAVOLIOFloatPanelStackLayout,
                                                checkBox As DRAVOLIOCheckBox,
                                                Optional extraBottomGap As Single = 0.0F) As DRAVOLIOCheckBox
            If group Is Nothing Then Return checkBox
            If layout Is Nothing Then Return checkBox
            If checkBox Is Nothing Then Return Nothing

            group.AddChild(checkBox, layout.NextRect(DefaultEditorHeight))
            layout.AddGap(DefaultFieldGap + Math.Max(0.0F, extraBottomGap))
            Return checkBox
        End Function

        ''' <summary>
        ''' The default height comes from DRAVOLIOFloatPanelTokens.ActionButtonHeightPx, and a
        ''' section gap always follows the button.
        ''' </summary>
        Public Shared Function AddButton(group As DRAVOLIOGroupBox,
                                         layout As DRAVOLIOFloatPanelStackLayout,
                                         button As DRAVOLIOButton,
                                         Optional height As Single = DRAVOLIOFloatPanelTokens.ActionButtonHeightPx) As DRAVOLIOButton
            If group Is Nothing Then Return button
            If layout Is Nothing Then Return button
            If button Is Nothing Then Return Nothing

            group.AddChild(button, layout.NextRect(height))
            layout.AddGap(DefaultSectionGap)
            Return button
        End Function

        ''' <summary>
        ''' Unlike the other helpers, this returns Nothing when the group or layout is missing,
        ''' because no control was passed in to return.
        ''' </summary>
        Public Shared Function AddLabel(group As DRAVOLIOGroupBox,
                                        layout As DRAVOLIOFloatPanelStackLayout,
                                        labelText As String,
                                        Optional height As Single = DefaultLabelHeight) As DRAVOLIOLabel
            If group Is Nothing Then Return Nothing
            If layout Is Nothing Then Return Nothing

            Dim label As DRAVOLIOLabel = CreateLabel(labelText)
            group.AddChild(label, layout.NextRect(height))
            ' A standalone label is followed only by the small field gap, so it stays close to
            ' whatever is added next.
            layout.AddGap(DefaultFieldGap)
            Return label
        End Function

        Private Shared Function CreateLabel(text As String) As DRAVOLIOLabel
            Return New DRAVOLIOLabel() With {
                .Text = If(text, String.Empty)
            }
        End Function

        ''' <summary>
        ''' Adds extra vertical space between groups of fields; a negative size adds nothing.
        ''' </summary>
        Public Shared Sub AddSectionGap(layout As DRAVOLIOFloatPanelStackLayout, Optional size As Single = DefaultSectionGap)
            If layout Is Nothing Then Return
            layout.AddGap(Math.Max(0.0F, size))
        End Sub
    End Class
End Namespace
