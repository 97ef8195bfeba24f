Imports ZenleNor.Diagnostics
Imports System.IO
Namespace ZenleNor.Layout

    Friend NotInheritable Class DRAVOLIOSizeProfilePersistenceStore
        ' ملف صغير واحد يحفظ kind فقط. لا يوجد Profile JSON ضخم، لأن المفاتيح محصورة ومعروفة.
        ' تغيير LF يحفظ Shared Preference، لذلك يقرأ RuntimeSizeProfileService من هنا مرة واحدة عند Startup.
        ' عند حدوث I/O أو قيمة تالفة تعود الآلة للوضع الآمن Default ولا تتسبب في إسقاط البرنامج.
        Private Const FileName As String = "size-profile.txt"

        Private Sub New()
        End Sub

        ' هذه الدالة تتولى التحميل الأول: الحارس، القراءة الآمنة، التعداد القانوني، القيمة التالفة، fallback الثابت، وSwallowFileSystemBoundary.
        Friend Shared Function LoadOrDefault() As DRAVOLIOSizeProfile
            Dim kind As DRAVOLIOSizeProfileKind = DRAVOLIOSizeProfileKind.Default
            Try
                Dim path As String = ResolveSettingsFilePath()

                ' A missing path or missing file is the normal first-run case and returns Default
                ' without going through the error handler.
                If String.IsNullOrWhiteSpace(path) OrElse Not File.Exists(path) Then
                    Return DRAVOLIOSizeProfile.Default
                End If

                ' The file holds only the kind name. Surrounding whitespace and newlines are
                ' trimmed, and the parse ignores case.
                Dim raw As String = (If(File.ReadAllText(path, System.Text.Encoding.UTF8), String.Empty)).Trim()

                If [Enum].TryParse(raw, True, kind) Then
                    Return DRAVOLIOSizeProfile.FromKind(kind)
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, "SizeProfilePersistence.LoadOrDefault")
            End Try

            ' Reached for content that does not parse, or after a swallowed I/O error.
            Return DRAVOLIOSizeProfile.Default
        End Function

        ' هذه الدالة تتولى الحفظ: تحقق النوع، التطبيع، المسار، الهيكل، الكتابة الآمنة، swallow، وفشل I/O بدون كسر.
        Friend Shared Function Save(profile As DRAVOLIOSizeProfile) As Boolean
            Try
                Dim normalized As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)

                Dim path As String = ResolveSettingsFilePath()

                If String.IsNullOrWhiteSpace(path) Then
                    Return False
                End If

                Dim folder As String = System.IO.Path.GetDirectoryName(path)

                If Not String.IsNullOrWhiteSpace(folder) AndAlso Not Directory.Exists(folder) Then
                    Directory.CreateDirectory(folder)
                End If
                ' Text goes to a sibling .tmp file first, so a failed write leaves the previous
                ' setting in place.
                Dim tempPath As String = path & ".tmp"
                System.IO.File.WriteAllText(tempPath, normalized.Kind.ToString(), System.Text.Encoding.UTF8)

                ' On .NET Framework, File.Move throws if the destination exists, so the old file
                ' is deleted first.
                If File.Exists(path) Then
                    File.Delete(path)
                End If
                File.Move(tempPath, path)

                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, "SizeProfilePersistence.Save")
                ' swallow
                Return False
            End Try
        End Function
        Friend Shared Function ResolveSettingsFilePath() As String
            Return RuntimeSettings.DRAVOLIORuntimeSettingsPathResolver.ResolveApplicationSettingsFilePath(FileName, Nothing)
        End Function

    End Class
End Namespace
