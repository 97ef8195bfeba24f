' Raises SelectedDateChanged for the date picker while containing any exception that a handler
' throws.
Option Strict On
Option Explicit On

Imports ZenleNor.Diagnostics

Namespace ZenleNor.Components
Partial Public NotInheritable Class DRAVOLIODatePicker
    Inherits ZenleNor.Controls.DRAVOLIOControlBase

    Private Sub RaiseSelectedDateChangedSafe()
        Try
            RaiseEvent SelectedDateChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            ' An exception from a subscriber is swallowed under the diagnostic-only category, so
            ' the setter or key press that caused the change still completes.
            DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                "DRAVOLIODatePicker.SelectedDateChanged",
                ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                "RaiseSelectedDateChangedSafe")
        End Try
    End Sub

End Class
End Namespace
