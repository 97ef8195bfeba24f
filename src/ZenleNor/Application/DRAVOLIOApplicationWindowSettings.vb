' Manages settings UI for one application window: either a page shown inside that window or a
' separate settings window session, with at most one of each held at a time. Showing either kind
' again first disposes the one held before. The page is kept only if its Show succeeds. Dispose
' releases the window session and then the page, and the Dismiss methods remain callable
' afterwards because they only act on references that are still held.
Imports System.ComponentModel

Namespace ZenleNor.Application

    Friend NotInheritable Class DRAVOLIOApplicationWindowSettings
        Implements IDisposable

        Private ReadOnly _window As DRAVOLIOApplicationWindow
        ''' <summary>
        ''' Only a page whose Show succeeded is stored here; a failed page is disposed inside
        ''' ShowOwnedPage.
        ''' </summary>
        Private _currentPage As DRAVOLIOApplicationSettingsPage
        Private _currentWindowSession As DRAVOLIOApplicationSettingsWindowSession
        Private _disposed As Boolean

        Friend Sub New(window As DRAVOLIOApplicationWindow)
            If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))
            _window = window
        End Sub

        Friend Function CreateApplicationSettingsPage(Optional options As DRAVOLIOApplicationSettingsPageOptions = Nothing) As DRAVOLIOApplicationSettingsPage
            ThrowIfDisposed()
            ' The page is only created, not shown or tracked, so the caller owns it and must
            ' dispose it.
            Return DRAVOLIOApplicationSettingsPage.CreateFor(_window, options)
        End Function

        Friend Function ShowApplicationSettingsPage(Optional options As DRAVOLIOApplicationSettingsPageOptions = Nothing) As DRAVOLIOApplicationSettingsPageResult
            ThrowIfDisposed()
            Return ShowOwnedPage(DRAVOLIOApplicationSettingsPageOptions.Normalize(options))
        End Function

        <Obsolete("Size Profile is now a section inside Application Settings. Use ShowApplicationSettingsPage instead."),
         EditorBrowsable(EditorBrowsableState.Never)>
        Friend Function ShowSizingSettingsPage(Optional options As DRAVOLIOApplicationSettingsPageOptions = Nothing) As DRAVOLIOApplicationSettingsPageResult
            ThrowIfDisposed()
            Dim normalized As DRAVOLIOApplicationSettingsPageOptions = DRAVOLIOApplicationSettingsPageOptions.Normalize(options)
            normalized.IncludeSizingSection = True
            ' The sizing section is forced on. Preview controls are turned on only when the caller
            ' passed no options at all; otherwise the caller's normalized choice is kept.
            normalized.IncludePreviewControls = options Is Nothing OrElse normalized.IncludePreviewControls
            Return ShowOwnedPage(normalized)
        End Function

        Friend Function ShowApplicationSettingsWindow(Optional options As DRAVOLIOApplicationSettingsPageOptions = Nothing) As DRAVOLIOApplicationSettingsWindowSession
            ThrowIfDisposed()
            ' The previous session is disposed before the new one is built. If the new constructor
            ' throws, no session is held afterwards.
            DisposeCurrentWindowSession()

            ' The session's constructor asks its own inner window's settings to show a page, so
            ' page building runs through ShowApplicationSettingsPage on that separate window.
            Dim session As New DRAVOLIOApplicationSettingsWindowSession(_window, DRAVOLIOApplicationSettingsPageOptions.Normalize(options))
            ' The reference stays set after the user closes the window. Disposing it later is
            ' harmless because the session's Dispose returns when already disposed.
            _currentWindowSession = session
            session.Show()
            Return session
        End Function

        <Obsolete("Size Profile is now a section inside Application Settings. Use ShowApplicationSettingsWindow instead."),
         EditorBrowsable(EditorBrowsableState.Never)>
        Friend Function ShowSizingSettingsWindow(Optional options As DRAVOLIOApplicationSettingsPageOptions = Nothing) As DRAVOLIOApplicationSettingsWindowSession
            ThrowIfDisposed()
            Dim normalized As DRAVOLIOApplicationSettingsPageOptions = DRAVOLIOApplicationSettingsPageOptions.Normalize(options)
            normalized.IncludeSizingSection = True
            normalized.IncludePreviewControls = options Is Nothing OrElse normalized.IncludePreviewControls
            Return ShowApplicationSettingsWindow(normalized)
        End Function

        Friend Sub DismissApplicationSettingsWindow()
            DisposeCurrentWindowSession()
        End Sub

        Friend Sub DismissApplicationSettingsPage(Optional clearControls As Boolean = False)
            DisposeCurrentPage()
            ' With clearControls True, every control on the window is removed, not only those of
            ' the page.
            If clearControls AndAlso Not _window.IsDisposed Then
                _window.Controls.Clear()
            End If
        End Sub

        Friend Sub ClearOwnedSettingsPage()
            DismissApplicationSettingsPage(False)
        End Sub

        Private Function ShowOwnedPage(options As DRAVOLIOApplicationSettingsPageOptions) As DRAVOLIOApplicationSettingsPageResult
            DisposeCurrentPage()

            Dim page As DRAVOLIOApplicationSettingsPage = DRAVOLIOApplicationSettingsPage.CreateFor(_window, options)
            Dim result As DRAVOLIOApplicationSettingsPageResult = page.Show()

            If result IsNot Nothing AndAlso result.Succeeded Then
                _currentPage = page
            Else
                page.Dispose()
            End If

            Return result
        End Function

        Private Sub DisposeCurrentPage()
            If _currentPage IsNot Nothing Then
                _currentPage.Dispose()
                _currentPage = Nothing
            End If
        End Sub

        Private Sub DisposeCurrentWindowSession()
            If _currentWindowSession IsNot Nothing Then
                _currentWindowSession.Dispose()
                _currentWindowSession = Nothing
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            DisposeCurrentWindowSession()
            DisposeCurrentPage()
        End Sub

        Private Sub ThrowIfDisposed()
            If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationWindowSettings))
        End Sub

    End Class

End Namespace
