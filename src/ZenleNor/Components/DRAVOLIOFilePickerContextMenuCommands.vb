' Holds the fixed string ids of the file picker's context-menu commands, so menu items and their
' handlers match on one shared set of names. The private constructor means the class only serves
' its constants.
Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOFilePickerContextMenuCommands
        Private Sub New()
        End Sub

        Friend Const Open As String = "filePicker.open"
        Friend Const OpenInWindows As String = "filePicker.openInWindows"
        Friend Const Cut As String = "filePicker.cut"
        Friend Const Copy As String = "filePicker.copy"
        Friend Const CopyPath As String = "filePicker.copyPath"
        Friend Const Paste As String = "filePicker.paste"
        Friend Const Rename As String = "filePicker.rename"
        Friend Const Delete As String = "filePicker.delete"
        Friend Const Properties As String = "filePicker.properties"
        Friend Const Refresh As String = "filePicker.refresh"
    End Class

End Namespace
