' Attaches the diagnostics dashboard page to an application window, either directly or through a
' supplied layout page builder. Both overloads check their arguments, create the page and hand the
' building to its Build method. A build failure is shown in an error dialog instead of being
' rethrown, so once the null checks pass the caller still gets the page back as an IDisposable to
' dispose.
Namespace ZenleNor.DiagnosticsDashboard
    ''' <summary>
    ''' Factory for the official ZenleNor Diagnostics Dashboard page.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODiagnosticsDashboard
        ''' <summary>
        ''' The private constructor keeps the class from being created, so it is used only through
        ''' its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function AttachDashboard(window As ZenleNor.Application.DRAVOLIOApplicationWindow) As IDisposable
            If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))

            Dim page As New DRAVOLIODiagnosticsDashboardPage()
            Try
                ' If Build throws partway, the page is still returned and may be only partly
                ' built; the caller stays responsible for disposing it.
                page.Build(window)
            Catch ex As Exception
                ShowAttachDashboardError(window, ex)
            End Try
            Return page
        End Function

        Public Shared Function AttachDashboard(window As ZenleNor.Application.DRAVOLIOApplicationWindow,
                                               page As ZenleNor.Application.DRAVOLIOApplicationLayoutPageBuilder) As IDisposable
            If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))
            If page Is Nothing Then Throw New ArgumentNullException(NameOf(page))

            Dim dashboardPage As New DRAVOLIODiagnosticsDashboardPage()
            Try
                ' As in the other overload, a failure here is reported and not rethrown, and the
                ' partly built page is still returned.
                dashboardPage.Build(window, page)
            Catch ex As Exception
                ShowAttachDashboardError(window, ex)
            End Try
            Return dashboardPage
        End Function

        Private Shared Sub ShowAttachDashboardError(window As ZenleNor.Application.DRAVOLIOApplicationWindow,
                                                    ex As Exception)
            ' Any failure while showing the dialog is swallowed, so reporting an attach error can
            ' never throw out of AttachDashboard.
            Try
                ' The dialog is skipped when the window is already disposed or has no services.
                If window IsNot Nothing AndAlso Not window.IsDisposed AndAlso window.Services IsNot Nothing Then
                    window.Services.Dialogs.Error(
                        "The ZenleNor Diagnostics Dashboard could not be attached.",
                        "ZenleNor Diagnostics Dashboard",
                        If(ex Is Nothing, String.Empty, ex.Message),
                        "DRAVOLIO.DiagnosticsDashboard.AttachDashboard.Error",
                        Nothing)
                End If
            Catch dialogEx As Exception
            End Try
        End Sub
    End Class
End Namespace
