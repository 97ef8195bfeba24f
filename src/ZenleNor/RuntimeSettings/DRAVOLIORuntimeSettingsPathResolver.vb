' Works out where per-application settings files live, without touching the disk. The folder is
' built from the local application data root, fixed folder names, an application name and an
' optional sub-folder. The application name comes from the entry assembly, then the AppDomain
' friendly name, then a literal default. Every caller-supplied or derived segment passes through
' SanitizePathSegment. An empty string return means no path could be formed, so callers must check
' for it before use.
Imports System.IO

Namespace ZenleNor.RuntimeSettings
''' <summary>
''' Builds paths of the form LocalApplicationData\ZenleNor\RuntimeSettings\app\[sub\]file. It
''' only computes strings and creates nothing on disk.
''' </summary>
Friend NotInheritable Class DRAVOLIORuntimeSettingsPathResolver
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Example on Windows: ("a:b.json", "logs") gives
    ''' ...\ZenleNor\RuntimeSettings\&lt;app&gt;\logs\a_b.json. A blank or all-whitespace file name
    ''' gives String.Empty.
    ''' </summary>
    Friend Shared Function ResolveApplicationSettingsFilePath(ByVal fileName As String, Optional ByVal subFolderName As String = Nothing) As String
        Dim cleanFileName As String = SanitizePathSegment(fileName, String.Empty)
        If String.IsNullOrWhiteSpace(cleanFileName) Then Return String.Empty

        Dim settingsFolder As String = ResolveApplicationSettingsFolderPath(subFolderName)
        If String.IsNullOrWhiteSpace(settingsFolder) Then Return String.Empty

        Return Path.Combine(settingsFolder, cleanFileName)
    End Function

    Friend Shared Function ResolveApplicationSettingsFolderPath(Optional ByVal subFolderName As String = Nothing) As String
        Dim localAppDataRoot As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        ' Without a local application data root there is nowhere to anchor the path, so empty is
        ' returned.
        If String.IsNullOrWhiteSpace(localAppDataRoot) Then Return String.Empty

        Dim appName As String = ResolveApplicationStorageName()
        Dim settingsFolder As String = Path.Combine(localAppDataRoot, "ZenleNor", "RuntimeSettings", appName)
        Dim subFolder As String = SanitizePathSegment(subFolderName, String.Empty)
        ' A blank or absent sub-folder leaves the path at the application folder.
        If Not String.IsNullOrWhiteSpace(subFolder) Then
            settingsFolder = Path.Combine(settingsFolder, subFolder)
        End If

        Return settingsFolder
    End Function

    ''' <summary>
    ''' Replaces each character that Path.GetInvalidFileNameChars reports with "_", so directory
    ''' separators cannot turn one segment into several. Empty input and an empty result both yield
    ''' the trimmed fallback.
    ''' </summary>
    Friend Shared Function SanitizePathSegment(ByVal value As String, ByVal fallback As String) As String
        Dim cleaned As String = If(value, String.Empty).Trim()
        If cleaned.Length = 0 Then Return If(fallback, String.Empty).Trim()

        Dim chars As Char() = cleaned.ToCharArray()
        Dim invalid As Char() = Path.GetInvalidFileNameChars()
        For i As Integer = 0 To chars.Length - 1
            If Array.IndexOf(invalid, chars(i)) >= 0 Then chars(i) = "_"c
        Next

        Dim safeValue As String = New String(chars).Trim()
        Return If(safeValue.Length = 0, If(fallback, String.Empty).Trim(), safeValue)
    End Function

    Private Shared Function ResolveApplicationStorageName() As String
        Dim appName As String = String.Empty
        Try
            ' GetEntryAssembly returns Nothing when the process was not started from a managed
            ' entry point, which moves the lookup to the friendly name.
            Dim entry As System.Reflection.Assembly = System.Reflection.Assembly.GetEntryAssembly()
            If entry IsNot Nothing Then
                Dim assemblyName As System.Reflection.AssemblyName = entry.GetName()
                If assemblyName IsNot Nothing Then appName = assemblyName.Name
            End If
        Catch ex As Exception
            ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "RuntimeSettings.ResolveEntryAssemblyName")
            appName = String.Empty
        End Try

        If String.IsNullOrWhiteSpace(appName) Then
            Try
                appName = AppDomain.CurrentDomain.FriendlyName
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "RuntimeSettings.ResolveFriendlyApplicationName")
                appName = String.Empty
            End Try
        End If

        ' The literal default ensures the application folder segment is never empty.
        If String.IsNullOrWhiteSpace(appName) Then appName = "DefaultApplication"
        Return SanitizePathSegment(appName, "DefaultApplication")
    End Function
End Class
End Namespace
