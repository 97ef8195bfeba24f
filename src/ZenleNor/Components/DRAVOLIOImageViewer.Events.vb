' Declares the viewer's four notification events and raises each one inside a Try block. An
' exception thrown by any subscriber goes to DRAVOLIOExceptionSilencer, so it never reaches the
' viewer code that raised the event.
Option Strict On
Option Explicit On
Option Infer Off

Imports ZenleNor.Diagnostics

Namespace ZenleNor.Components

Partial Public NotInheritable Class DRAVOLIOImageViewer

    Public Event ImageChanged As EventHandler
    Public Event ViewChanged As EventHandler
    Public Event ExportRequested As EventHandler
    Public Event ImageExported As EventHandler

    Private Sub RaiseImageChangedSafe()
        Try
            RaiseEvent ImageChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, NameOf(DRAVOLIOImageViewer) & ".ImageChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try
    End Sub

    Private Sub RaiseViewChangedSafe()
        Try
            RaiseEvent ViewChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            ' ViewChanged is raised from pointer and keyboard handling as well as from setters.
            ' Its failures therefore use the input-boundary variant, while the other three events
            ' use the diagnostic-only category.
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOImageViewer) & ".ViewChanged")
        End Try
    End Sub

    Private Sub RaiseExportRequestedSafe()
        Try
            RaiseEvent ExportRequested(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, NameOf(DRAVOLIOImageViewer) & ".ExportRequested", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try
    End Sub

    Private Sub RaiseImageExportedSafe()
        Try
            RaiseEvent ImageExported(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, NameOf(DRAVOLIOImageViewer) & ".ImageExported", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try
    End Sub

End Class

End Namespace
