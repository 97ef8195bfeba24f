' Builds the footer's title and metadata line for a media item. Resolve cleans the title and the
' subtitle, with the title falling back to a default. When both pixel dimensions are positive, it
' replaces the subtitle with a line joined by "  •  " from up to three parts: the uppercased
' extension found in the title or subtitle, the size of a file that one of them names on disk, and
' the dimensions. Each path or file-system lookup catches its exceptions, hands them to
' DRAVOLIOExceptionSilencer.SwallowInputBoundary and yields an empty part, so a bad path drops
' that part rather than failing the footer.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.IO

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOMediaFooterMetadataResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Example: title "clip.mp4", a subtitle naming an existing 1,572,864-byte file, and 1920
        ''' by 1080 give "MP4  •  1.5 MB  •  1920 × 1080"; a zero width gives just the cleaned
        ''' subtitle.
        ''' </summary>
        Friend Shared Function Resolve(ByVal title As String,
                                       ByVal subtitle As String,
                                       ByVal defaultTitle As String,
                                       ByVal mediaWidth As Integer,
                                       ByVal mediaHeight As Integer) As DRAVOLIOMediaFooterMetadata

            Dim resolvedTitle As String = NormalizeText(title, defaultTitle)
            Dim resolvedSubtitle As String = NormalizeText(subtitle, String.Empty)
            Return New DRAVOLIOMediaFooterMetadata(resolvedTitle, ResolveMetadataText(resolvedTitle, resolvedSubtitle, mediaWidth, mediaHeight))

        End Function

        ''' <summary>
        ''' Null becomes empty and surrounding whitespace is trimmed. An empty result takes the
        ''' fallback, and a null fallback gives empty. Whatever remains is cut to 220 characters, so
        ''' "   " with fallback "Untitled" returns "Untitled". The fallback itself is not trimmed.
        ''' </summary>
        Friend Shared Function NormalizeText(ByVal value As String, ByVal fallback As String) As String

            Dim text As String = (If(value, String.Empty)).Trim()
            If text.Length = 0 Then text = If(fallback, String.Empty)
            If text.Length > 220 Then text = text.Substring(0, 220)
            Return text

        End Function

        Private Shared Function ResolveMetadataText(ByVal title As String,
                                                    ByVal subtitle As String,
                                                    ByVal mediaWidth As Integer,
                                                    ByVal mediaHeight As Integer) As String

            ' Without usable dimensions no parts are built, and the cleaned subtitle is shown
            ' unchanged, possibly empty.
            If mediaWidth <= 0 OrElse mediaHeight <= 0 Then Return subtitle

            Dim parts As New List(Of String)()
            Dim formatText As String = ResolveFormatText(title, subtitle)
            Dim sizeText As String = ResolveFileSizeText(title, subtitle)
            Dim dimensionText As String = ResolveDimensionText(mediaWidth, mediaHeight)

            ' Empty parts are skipped so a separator is never doubled or left dangling.
            If formatText.Length > 0 Then parts.Add(formatText)
            If sizeText.Length > 0 Then parts.Add(sizeText)
            If dimensionText.Length > 0 Then parts.Add(dimensionText)
            Return String.Join("  •  ", parts.ToArray())

        End Function

        Private Shared Function ResolveDimensionText(ByVal mediaWidth As Integer, ByVal mediaHeight As Integer) As String

            If mediaWidth <= 0 OrElse mediaHeight <= 0 Then Return String.Empty
            Return mediaWidth.ToString(CultureInfo.InvariantCulture) & " × " & mediaHeight.ToString(CultureInfo.InvariantCulture)

        End Function

        Private Shared Function ResolveFormatText(ByVal title As String, ByVal subtitle As String) As String

            ' The title is tried first, and the subtitle only when the title gives no extension;
            ' "report.final.pdf" yields "PDF".
            Dim extension As String = ResolveExtensionFromText(title)
            If extension.Length = 0 Then extension = ResolveExtensionFromText(subtitle)
            If extension.Length = 0 Then Return String.Empty
            Return extension.ToUpperInvariant()

        End Function

        Private Shared Function ResolveExtensionFromText(ByVal text As String) As String

            Dim source As String = NormalizeText(text, String.Empty)
            If source.Length = 0 Then Return String.Empty

            Try
                ' Path.GetExtension returns the text from the last dot, such as ".mp4", or empty
                ' when there is none; invalid path characters can make it throw, which the Catch
                ' absorbs.
                Dim extension As String = Path.GetExtension(source)
                If String.IsNullOrWhiteSpace(extension) Then Return String.Empty
                extension = extension.TrimStart("."c).Trim()
                If extension.Length = 0 Then Return String.Empty
                Return extension
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOMediaFooterMetadataResolver.ResolveExtensionFromText", "ResolveExtensionFromText")
                Return String.Empty
            End Try

        End Function

        Private Shared Function ResolveFileSizeText(ByVal title As String, ByVal subtitle As String) As String

            ' Candidates are the trimmed values of at most 220 characters that Resolve passed in,
            ' not the raw arguments.
            Dim path As String = ResolveExistingPath(title, subtitle)
            If path.Length = 0 Then Return String.Empty

            Try
                Dim info As New FileInfo(path)
                ' Existence is checked again because the file can disappear between
                ' ResolveExistingPath and this read.
                If Not info.Exists Then Return String.Empty
                Return FormatFileSize(info.Length)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOMediaFooterMetadataResolver.ResolveFileSizeText", "ResolveFileSizeText")
                Return String.Empty
            End Try

        End Function

        Private Shared Function ResolveExistingPath(ByVal title As String, ByVal subtitle As String) As String

            ' The subtitle is preferred; a title that is also a path is used only when the
            ' subtitle names no existing file.
            If IsExistingFilePath(subtitle) Then Return subtitle
            If IsExistingFilePath(title) Then Return title
            Return String.Empty

        End Function

        Private Shared Function IsExistingFilePath(ByVal pathCandidate As String) As Boolean

            If String.IsNullOrWhiteSpace(pathCandidate) Then Return False
            Try
                ' File.Exists returns False for directories, so only file paths lead to a size.
                Return File.Exists(pathCandidate)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOMediaFooterMetadataResolver.IsExistingFilePath", "IsExistingFilePath")
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Units step by 1024, and "0.#" keeps at most one decimal and drops a trailing zero. So
        ''' 1536 gives "1.5 KB", 2048 gives "2 KB" and 1000 stays "1000 B". A negative count yields
        ''' empty.
        ''' </summary>
        Private Shared Function FormatFileSize(ByVal byteCount As Long) As String

            If byteCount < 0 Then Return String.Empty

            If byteCount >= 1073741824L Then
                Return (byteCount / 1073741824.0).ToString("0.#", CultureInfo.InvariantCulture) & " GB"
            ElseIf byteCount >= 1048576L Then
                Return (byteCount / 1048576.0).ToString("0.#", CultureInfo.InvariantCulture) & " MB"
            ElseIf byteCount >= 1024L Then
                Return (byteCount / 1024.0).ToString("0.#", CultureInfo.InvariantCulture) & " KB"
            Else
                Return byteCount.ToString(CultureInfo.InvariantCulture) & " B"
            End If

        End Function

    End Class

End Namespace
