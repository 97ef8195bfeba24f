' Builds the standard button sets for message boxes, each call returning a newly allocated list of
' Tal-personality button specs. In every preset the first button is the only default one and
' carries the Primary or Danger intent, while the rest are Subtle. The labels matter beyond
' display: when a request has no explicit result for a button, MessageBoxResultResolver derives
' the result from the label text, so renaming a label can change what a click returns.
Option Strict On
Option Explicit On

Imports ZenleNor.Theming

Namespace ZenleNor.Components

    Friend NotInheritable Class MessageBoxPresets

        Private Sub New()
        End Sub

        Private Shared Function MakeTalButton(ByVal text As String,
                                              ByVal intent As DRAVOLIOButtonIntent,
                                              ByVal isDefault As Boolean,
                                              ByVal isEnabled As Boolean) As DRAVOLIOButtonSpec
            ' Only text, intent, default flag and enabled flag vary between presets; the fifth
            ' constructor argument is always False here.
            Return New DRAVOLIOButtonSpec(text, DRAVOLIOButtonPersonality.Tal, intent, isDefault, False, isEnabled)
        End Function

        Friend Shared Function OK() As IReadOnlyList(Of DRAVOLIOButtonSpec)
            Return New List(Of DRAVOLIOButtonSpec) From
            {
                MakeTalButton("OK", DRAVOLIOButtonIntent.Primary, True, True)
            }
        End Function

        Friend Shared Function OKCancel() As IReadOnlyList(Of DRAVOLIOButtonSpec)
            Return New List(Of DRAVOLIOButtonSpec) From
            {
                MakeTalButton("OK", DRAVOLIOButtonIntent.Primary, True, True),
                MakeTalButton("Cancel", DRAVOLIOButtonIntent.Subtle, False, True)
            }
        End Function

        Friend Shared Function YesNo() As IReadOnlyList(Of DRAVOLIOButtonSpec)
            Return New List(Of DRAVOLIOButtonSpec) From
            {
                MakeTalButton("Yes", DRAVOLIOButtonIntent.Primary, True, True),
                MakeTalButton("No", DRAVOLIOButtonIntent.Subtle, False, True)
            }
        End Function

        Friend Shared Function YesNoCancel() As IReadOnlyList(Of DRAVOLIOButtonSpec)
            Return New List(Of DRAVOLIOButtonSpec) From
            {
                MakeTalButton("Yes", DRAVOLIOButtonIntent.Primary, True, True),
                MakeTalButton("No", DRAVOLIOButtonIntent.Subtle, False, True),
                MakeTalButton("Cancel", DRAVOLIOButtonIntent.Subtle, False, True)
            }
        End Function

        ''' <summary>
        ''' The resolver maps the "Retry" label to MessageBoxResult.Retry.
        ''' </summary>
        Friend Shared Function RetryCancel() As IReadOnlyList(Of DRAVOLIOButtonSpec)
            Return New List(Of DRAVOLIOButtonSpec) From
            {
                MakeTalButton("Retry", DRAVOLIOButtonIntent.Primary, True, True),
                MakeTalButton("Cancel", DRAVOLIOButtonIntent.Subtle, False, True)
            }
        End Function

        ''' <summary>
        ''' Delete is the default button and uses the Danger intent. The resolver maps the "Delete"
        ''' label to OK, the same result as an OK button.
        ''' </summary>
        Friend Shared Function DeleteCancel() As IReadOnlyList(Of DRAVOLIOButtonSpec)
            Return New List(Of DRAVOLIOButtonSpec) From
            {
                MakeTalButton("Delete", DRAVOLIOButtonIntent.Danger, True, True),
                MakeTalButton("Cancel", DRAVOLIOButtonIntent.Subtle, False, True)
            }
        End Function

    End Class

End Namespace
