' Makes the application's base directory part of the Windows native DLL search path, so that the
' SkiaSharp and HarfBuzzSharp native libraries can be found there. It does this once per process,
' behind a lock and a flag.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace JalriRex.Host
Public Module DRAVOLIORuntimeBootstrap

    Private _ensured As Boolean

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Function SetDllDirectory(lpPathName As String) As Boolean
    End Function

    Private ReadOnly _gate As New Object()

    ''' <summary>
    ''' Ensures native SkiaSharp/HarfBuzz DLLs are discoverable on Windows.
    ''' </summary>
    Public Sub EnsureNativeDependencies()
        ' Checking the flag both outside and inside the lock keeps later calls cheap and stops two
        ' threads from running the setup at the same time.
        If _ensured Then Return
        SyncLock _gate
            If _ensured Then Return
            Try
                ' Trailing separators are trimmed, so "C:\app\" becomes "C:\app" before it is
                ' passed to the native call.
                Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
                TrySetDllDirectory(baseDir)
                ValidateNativeDependency(baseDir, "libSkiaSharp.dll")
                ValidateNativeDependency(baseDir, "libHarfBuzzSharp.dll")
            Catch ex As Exception
            Finally
                ' The flag is set in Finally, so the setup is attempted only once, even when a
                ' step throws.
                _ensured = True
            End Try
        End SyncLock
    End Sub

    Private Sub ValidateNativeDependency(baseDir As String, fileName As String)
        If String.IsNullOrWhiteSpace(baseDir) OrElse String.IsNullOrWhiteSpace(fileName) Then Return
        Call File.Exists(Path.Combine(baseDir, fileName))
    End Sub

    Private Sub TrySetDllDirectory(dir As String)
        Try
            If String.IsNullOrWhiteSpace(dir) Then Return
            ' SetDllDirectory adds this folder to the search path for DLLs that are loaded later.
            SetDllDirectory(dir)
        Catch
        End Try
    End Sub

End Module
End Namespace
