' Persists window presentation state as a small UTF-8 text file of name=value lines, one file per
' key, under a WindowPresentation folder that the runtime settings path resolver locates. Save
' writes Version, ProfileKind, WindowState and Bounds lines. Load reads them back in any order,
' ignores unknown or malformed lines, and accepts the result only when it has a usable rectangle
' or is maximized. Every file-system error is logged and turned into Nothing or False, so callers
' treat a missing file and a broken one alike.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.IO
Imports System.Text
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Application

    ''' <summary>
    ''' 持久化窗体呈现偏好。
    ''' <para>呈现偏好只保存窗口矩形、窗口状态和选择的 Profile，不保存业务内容、报表明细或页面控件状态。</para>
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWindowPresentationStore

        Private Const FolderName As String = "WindowPresentation"
        Private Const FileExtension As String = ".txt"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' 读取指定呈现存储键的状态。
        ''' </summary>
        ''' <param name="key">呈现状态稳定键。</param>
        ''' <returns>读取到的呈现状态；不存在或无效时返回 Nothing。</returns>
        Friend Shared Function Load(key As String) As DRAVOLIOWindowPresentationState
            ' A key that sanitizes to blank yields an empty path, so Nothing is returned without
            ' touching the disk.
            Dim filePath As String = ResolvePath(key)
            If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
                Return Nothing
            End If

            Try
                Dim state As New DRAVOLIOWindowPresentationState()
                Dim lines() As String = File.ReadAllLines(filePath, Encoding.UTF8)
                For Each lineRecord As String In lines
                    Dim line As String = If(lineRecord, String.Empty).Trim()
                    If line.Length = 0 Then
                        Continue For
                    End If

                    ' Lines with no '=' or with nothing before it are skipped, and the value is
                    ' everything after the first '='. Names match case-insensitively, Version and
                    ' unknown names are ignored, and a repeated name overwrites the earlier value.
                    Dim separatorIndex As Integer = line.IndexOf("="c)
                    If separatorIndex <= 0 Then
                        Continue For
                    End If

                    Dim name As String = line.Substring(0, separatorIndex).Trim()
                    Dim value As String = line.Substring(separatorIndex + 1).Trim()

                    Select Case name.ToUpperInvariant()
                        Case "PROFILEKIND"
                            Dim kind As DRAVOLIOWindowPresentationProfileKind = DRAVOLIOWindowPresentationProfileKind.Standard
                            ' An unparsable kind leaves the default Standard; this Enum.TryParse
                            ' ignores case and also accepts numeric text, including numbers that
                            ' match no named member.
                            If [Enum].TryParse(value, True, kind) Then
                                state.ProfileKind = kind
                            End If

                        Case "WINDOWSTATE"
                            Dim windowState As FormWindowState = FormWindowState.Normal
                            If [Enum].TryParse(value, True, windowState) Then
                                state.WindowState = windowState
                            End If

                        Case "BOUNDS"
                            state.Bounds = ParseBounds(value)
                    End Select
                Next

                ' A state that is neither Maximized nor holding a positive rectangle is discarded;
                ' for example, WindowState=Minimized with Bounds=0,0,0,0 returns Nothing. A
                ' Maximized state without bounds is still returned, and Plan's restore step then
                ' rejects it.
                If state.HasBounds OrElse state.WindowState = FormWindowState.Maximized Then
                    Return state
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex,
                                                              "WindowPresentationStore.Load",
                                                              NameOf(Load))
                Return Nothing
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' 保存指定呈现存储键的状态。
        ''' </summary>
        ''' <param name="key">呈现状态稳定键。</param>
        ''' <param name="state">窗体呈现状态。</param>
        ''' <returns>保存成功时返回 True。</returns>
        Friend Shared Function Save(key As String, state As DRAVOLIOWindowPresentationState) As Boolean
            If state Is Nothing Then
                Return False
            End If

            Try
                ' Path resolution sits inside the Try, so a resolver failure also ends in False.
                Dim filePath As String = ResolvePath(key)
                If String.IsNullOrWhiteSpace(filePath) Then
                    Return False
                End If

                Dim directoryPath As String = Path.GetDirectoryName(filePath)
                ' The folder is created on the first save.
                If Not String.IsNullOrWhiteSpace(directoryPath) AndAlso Not Directory.Exists(directoryPath) Then
                    Directory.CreateDirectory(directoryPath)
                End If

                Dim builder As New StringBuilder()
                ' Bounds are written even when empty, as 0,0,0,0, which ParseBounds turns back
                ' into Rectangle.Empty.
                builder.AppendLine("Version=1")
                builder.AppendLine("ProfileKind=" & state.ProfileKind.ToString())
                builder.AppendLine("WindowState=" & state.WindowState.ToString())
                builder.AppendLine("Bounds=" & FormatBounds(state.Bounds))

                ' The text goes to a .tmp file first; the old file is deleted before the move
                ' because File.Move will not overwrite an existing destination.
                Dim tempPath As String = filePath & ".tmp"
                File.WriteAllText(tempPath, builder.ToString(), Encoding.UTF8)
                If File.Exists(filePath) Then
                    File.Delete(filePath)
                End If
                File.Move(tempPath, filePath)
                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex,
                                                              "WindowPresentationStore.Save",
                                                              NameOf(Save))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 将呈现存储键折叠为当前设置边界内的文件路径。
        ''' </summary>
        ''' <param name="key">呈现状态稳定键。</param>
        ''' <returns>呈现状态文件路径；无法解析时返回空字符串。</returns>
        Private Shared Function ResolvePath(key As String) As String
            Dim fileName As String = ZenleNor.RuntimeSettings.DRAVOLIORuntimeSettingsPathResolver.SanitizePathSegment(key,
                                                                                                                    String.Empty)
            If String.IsNullOrWhiteSpace(fileName) Then
                Return String.Empty
            End If

            Return ZenleNor.RuntimeSettings.DRAVOLIORuntimeSettingsPathResolver.ResolveApplicationSettingsFilePath(
                    fileName & FileExtension,
                    FolderName)
        End Function

        ''' <summary>
        ''' 解析窗口还原矩形文本。
        ''' </summary>
        ''' <param name="value">窗口还原矩形文本。</param>
        ''' <returns>解析后的窗口矩形；无效时返回空矩形。</returns>
        Private Shared Function ParseBounds(value As String) As Rectangle
            If String.IsNullOrWhiteSpace(value) Then
                Return Rectangle.Empty
            End If

            ' Exactly four comma-separated invariant-culture integers are required; for example,
            ' -1600,120,1280,800 is the rectangle at X -1600 and Y 120, sized 1280 by 800.
            ' Negative positions are kept because screens left of or above the primary one have
            ' negative coordinates.
            Dim parts() As String = value.Split(","c)
            If parts Is Nothing OrElse parts.Length <> 4 Then
                Return Rectangle.Empty
            End If

            Dim left As Integer
            Dim top As Integer
            Dim width As Integer
            Dim height As Integer
            If Not Integer.TryParse(parts(0).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, left) OrElse
               Not Integer.TryParse(parts(1).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, top) OrElse
               Not Integer.TryParse(parts(2).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, width) OrElse
               Not Integer.TryParse(parts(3).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, height) Then
                Return Rectangle.Empty
            End If

            ' A non-positive size makes the whole value invalid, so a position alone is never
            ' restored.
            If width <= 0 OrElse height <= 0 Then
                Return Rectangle.Empty
            End If

            Return New Rectangle(left, top, width, height)
        End Function

        ''' <summary>
        ''' 将窗口还原矩形格式化为文本。
        ''' </summary>
        ''' <param name="bounds">窗口还原矩形。</param>
        ''' <returns>窗口矩形文本。</returns>
        Private Shared Function FormatBounds(bounds As Rectangle) As String
            ' The invariant culture is used so the text parses back the same way whatever the
            ' user's locale.
            Return bounds.X.ToString(CultureInfo.InvariantCulture) & "," &
                   bounds.Y.ToString(CultureInfo.InvariantCulture) & "," &
                   bounds.Width.ToString(CultureInfo.InvariantCulture) & "," &
                   bounds.Height.ToString(CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
