' Declares the panel's NotificationsChanged event and a helper that raises it with empty
' arguments. Any exception a subscriber throws goes to the diagnostic silencer, so list and
' read-state changes still complete when a handler fails.
Imports System
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Controls

    Partial Public NotInheritable Class DRAVOLIONotificationPanel

#Region "Events"

        Public Shadows Event NotificationsChanged As EventHandler

#End Region

#Region "Event Helpers"

        Private Sub RaiseNotificationsChangedSafe()
            Try
                RaiseEvent NotificationsChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIONotificationPanel.NotificationsChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(RaiseNotificationsChangedSafe), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Feedback\NotificationPanel\DRAVOLIONotificationPanel.Events.vb", 27)
            End Try
        End Sub

#End Region

    End Class


End Namespace
