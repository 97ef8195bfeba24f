' Holds the content and per-toast view state for one toast notification: text, tone, timing, an
' optional action callback, open and close animation progress, and hover and press flags for its
' action and close areas. It has no behaviour of its own; any code that shows the toast reads and
' updates these fields.
Option Strict On
Option Explicit On

Namespace JalriRex.Controls
Friend NotInheritable Class DRAVOLIOToastItem
    Public Property Id As Integer
    Public Property Title As String = String.Empty
    Public Property Message As String = String.Empty
    Public Property Tone As ToastTone = ToastTone.Info

    Public Property DurationMs As Integer
    Public Property RemainingMs As Double

    Public Property Dismissible As Boolean
    Public Property ActionText As String = String.Empty
    Public Property ActionCallback As Action = Nothing

    Public Property ShowLifetimeBar As Boolean
    Public Property OpenProgress As Single = 0.0F
    Public Property CloseProgress As Single = 0.0F
    Public Property IsClosing As Boolean = False

    Public Property IsHovered As Boolean = False
    Public Property IsActionHovered As Boolean = False
    Public Property IsActionPressed As Boolean = False
    Public Property IsCloseHovered As Boolean = False
    Public Property IsClosePressed As Boolean = False
End Class
End Namespace
