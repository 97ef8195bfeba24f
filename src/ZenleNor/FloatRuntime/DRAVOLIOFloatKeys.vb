' Central string constants naming each float descriptor, so the bootstrap factories and their
' callers use one value per key. The values must stay distinct, because RegisterIfMissing silently
' skips any descriptor whose key is already in the registry.
Namespace ZenleNor.FloatRuntime
    Friend NotInheritable Class DRAVOLIOFloatKeys
        Friend Const MessageBox As String = "DRAVOLIO.MessageBox"
        Friend Const MessageBoxCritical As String = "DRAVOLIO.MessageBox.Critical"
        Friend Const Panel As String = "DRAVOLIO.Panel"
        Friend Const FilePicker As String = "DRAVOLIO.FilePicker"
        Friend Const FileExplorer As String = "DRAVOLIO.FileExplorer"
        Friend Const FileExplorerViewModeMenu As String = "DRAVOLIO.FileExplorer.ViewModeMenu"
        Friend Const DropDownMenu As String = "DRAVOLIO.DropDownMenu"
        Friend Const DropDownList As String = "DRAVOLIO.DropDownList"
        Friend Const DatePickerCalendar As String = "DRAVOLIO.DatePicker.Calendar"
        Friend Const TimePickerClock As String = "DRAVOLIO.TimePicker.Clock"
        Friend Const ContextMenu As String = "DRAVOLIO.ContextMenu"
        Friend Const Tooltip As String = "DRAVOLIO.Tooltip"
        Friend Const Popover As String = "DRAVOLIO.Popover"
        Friend Const Drawer As String = "DRAVOLIO.Drawer"
        Friend Const Toast As String = "DRAVOLIO.Toast"
        Friend Const Progress As String = "DRAVOLIO.Progress"

        Private Sub New()
        End Sub
    End Class
End Namespace
