' String constants that name float descriptors. The bootstrap assigns them as descriptor keys and
' checks the registry against them, so editing a value changes which registration that key refers
' to. Every value starts with the DRAVOLIO. prefix, and the private constructor prevents
' instances.
Namespace JalriRex.FloatRuntime

    Friend NotInheritable Class DRAVOLIOFloatKeys
        Public Const MessageBox As String = "DRAVOLIO.MessageBox"
        Public Const MessageBoxCritical As String = "DRAVOLIO.MessageBox.Critical"
        Public Const Panel As String = "DRAVOLIO.Panel"
        Public Const FormPanel As String = "DRAVOLIO.FormPanel"
        Public Const FilePicker As String = "DRAVOLIO.FilePicker"
        Public Const FileExplorer As String = "DRAVOLIO.FileExplorer"
        Public Const FileExplorerViewModeMenu As String = "DRAVOLIO.FileExplorer.ViewModeMenu"
        Public Const DropDownMenu As String = "DRAVOLIO.DropDownMenu"
        Public Const ContextMenu As String = "DRAVOLIO.ContextMenu"
        Public Const Tooltip As String = "DRAVOLIO.Tooltip"
        Public Const BottomSheet As String = "DRAVOLIO.BottomSheet"
        Public Const SidePanel As String = "DRAVOLIO.SidePanel"
        Public Const Toast As String = "DRAVOLIO.Toast"

        Private Sub New()
        End Sub
    End Class
End Namespace
