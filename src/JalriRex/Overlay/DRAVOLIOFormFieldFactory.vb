Option Strict On
Option Explicit On

Imports System
Imports JalriRex.Components
Imports JalriRex.Controls

Namespace JalriRex.Overlay
    ''' <summary>
    ''' Static helpers that stack controls top to bottom. Each call takes a rect from the layout for
    ''' the control, then advances the layout by a gap.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOFormFieldFactory
        Public Const DefaultLabelHeight As Single = 22.0F
        Public Const DefaultEditorHeight As Single = 36.0F
        Public Const DefaultFieldGap As Single = 6.0F
        Public Const DefaultSectionGap As Single = 14.0F

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Example: a text box field uses 22 + 6 + 36 + 14 = 78 units of layout height.
        ''' </summary>
        Public Shared Function AddTextBoxField(group As DRAVOLIOGroupBox, layout As DRAVOLIOPanelStackLayout, labelText As String, textBox As DRAVOLIOTextBox) As DRAVOLIOTextBox
            ' A missing group or layout adds nothing and returns the editor unchanged. A missing
            ' editor returns Nothing without touching the layout.
            If group Is Nothing Then Return textBox
            If layout Is Nothing Then Return textBox
            If textBox Is Nothing Then Return Nothing

            Dim label = CreateLabel(labelText)
            group.AddChild(label, layout.NextRect(DefaultLabelHeight))
            layout.AddGap(DefaultFieldGap)

            group.AddChild(textBox, layout.NextRect(DefaultEditorHeight))
            layout.AddGap(DefaultSectionGap)

            Return textBox
        End Function

        Public Shared Function AddComboBoxField(group As DRAVOLIOGroupBox, layout As DRAVOLIOPanelStackLayout, labelText As String, combo As DRAVOLIOComboBox) As DRAVOLIOComboBox
            If group Is Nothing Then Return combo
            If layout Is Nothing Then Return combo
            If combo Is Nothing Then Return Nothing

            Dim label = CreateLabel(labelText)
            group.AddChild(label, layout.NextRect(DefaultLabelHeight))
            layout.AddGap(DefaultFieldGap)

            group.AddChild(combo, layout.NextRect(DefaultEditorHeight))
            layout.AddGap(DefaultSectionGap)

            Return combo
        End Function

        Public Shared Function AddCheckBoxField(group As DRAVOLIOGroupBox, layout As DRAVOLIOPanelStackLayout, checkBox As DRAVOLIOCheckBox, Optional extraBottomGap As Single = 0.0F) As DRAVOLIOCheckBox
            If group Is Nothing Then Return checkBox
            If layout Is Nothing Then Return checkBox
            If checkBox Is Nothing Then Return Nothing

            group.AddChild(checkBox, layout.NextRect(DefaultEditorHeight))
            ' A negative extra gap is clamped to zero, so a check box always advances at least 36
            ' + 6 = 42.
            layout.AddGap(DefaultFieldGap + Math.Max(0.0F, extraBottomGap))

            Return checkBox
        End Function

        Public Shared Function AddButton(group As DRAVOLIOGroupBox, layout As DRAVOLIOPanelStackLayout, button As DRAVOLIOButton, Optional height As Single = 38.0F) As DRAVOLIOButton
            If group Is Nothing Then Return button
            If layout Is Nothing Then Return button
            If button Is Nothing Then Return Nothing

            group.AddChild(button, layout.NextRect(height))
            layout.AddGap(DefaultSectionGap)

            Return button
        End Function

        Public Shared Function AddLabel(group As DRAVOLIOGroupBox, layout As DRAVOLIOPanelStackLayout, labelText As String, Optional height As Single = DefaultLabelHeight) As DRAVOLIOLabel
            ' Returns Nothing rather than a label when group or layout is missing.
            If group Is Nothing Then Return Nothing
            If layout Is Nothing Then Return Nothing

            Dim label = CreateLabel(labelText)
            group.AddChild(label, layout.NextRect(height))
            layout.AddGap(DefaultFieldGap)

            Return label
        End Function

        Private Shared Function CreateLabel(text As String) As DRAVOLIOLabel
            Return New DRAVOLIOLabel() With {
                .Text = If(text, String.Empty)
            }
        End Function

        Public Shared Sub AddSectionGap(layout As DRAVOLIOPanelStackLayout, Optional size As Single = DefaultSectionGap)
            If layout Is Nothing Then Return
            ' Negative sizes are clamped, so the layout never moves back up.
            layout.AddGap(Math.Max(0.0F, size))
        End Sub
    End Class
End Namespace
