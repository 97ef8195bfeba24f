' Contract for a text input command that has an edit kind and a flag for whether it affects the
' text, and runs against state, editor and navigator, returning a Boolean.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.TextInput
Friend Interface IMASTextInputCommand
    ReadOnly Property Kind As DRAVOLIOTextEditKind
    ReadOnly Property AffectsText As Boolean

    Function Execute(state As DRAVOLIOTextInputState,
                     editor As DRAVOLIOTextInputEditor,
                     navigator As DRAVOLIOTextInputNavigator) As Boolean
End Interface
End Namespace
