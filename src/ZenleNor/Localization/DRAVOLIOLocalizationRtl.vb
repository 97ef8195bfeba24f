' Attaches the Localization / RTL page to an application window and returns the page as an
' IDisposable for the caller to release. Both overloads reject a null window up front. They build
' the page either on its own or into a supplied layout page builder. A build failure becomes an
' error dialog rather than an exception, so the page object is returned even when building it
' failed.
Imports ZenleNor.Application

Namespace ZenleNor.Localization

    Public NotInheritable Class DRAVOLIOLocalizationRtl

        Private Sub New()
        End Sub

        Public Shared Function AttachPage(ByVal window As DRAVOLIOApplicationWindow) As IDisposable
            If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))

            Dim page As New DRAVOLIOLocalizationRtlPage()
            Try
                page.Build(window)
            Catch ex As Exception
                ' The partly built page is still returned below, so the caller can dispose it as
                ' usual.
                ShowAttachPageError(window, ex)
            End Try

            Return page
        End Function

        Public Shared Function AttachPage(ByVal window As DRAVOLIOApplicationWindow,
                                          ByVal page As DRAVOLIOApplicationLayoutPageBuilder) As IDisposable
            If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))
            If page Is Nothing Then Throw New ArgumentNullException(NameOf(page))

            Dim localizationPage As New DRAVOLIOLocalizationRtlPage()
            Try
                localizationPage.Build(window, page)
            Catch ex As Exception
                ShowAttachPageError(window, ex)
            End Try

            Return localizationPage
        End Function

        ''' <summary>
        ''' Reporting is best effort. It does nothing for a missing or disposed window, or one
        ''' without services, and any failure while showing the dialog is swallowed so this path
        ''' never throws.
        ''' </summary>
        Private Shared Sub ShowAttachPageError(ByVal window As DRAVOLIOApplicationWindow, ByVal ex As Exception)
            Try
                If window Is Nothing OrElse window.IsDisposed OrElse window.Services Is Nothing Then Return
                window.Services.Dialogs.Error("The ZenleNor Localization / RTL page could not be attached.", "ZenleNor Localization / RTL", If(ex Is Nothing, String.Empty, ex.Message), "DRAVOLIO.LocalizationRtl.AttachPage.Error", Nothing)
            Catch diagnosticEx As Exception
            End Try
        End Sub

    End Class

End Namespace
