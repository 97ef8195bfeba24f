' Opens the Windows shell Properties dialog for an existing file or folder. ShowProperties trims
' the path, checks that it exists, and fills a SHELLEXECUTEINFO with the "properties" verb and the
' invoke-ID-list mask. It then passes the structure by reference to ShellExecuteEx. Blank or
' missing paths and any exception give False; exceptions go to the silencer, so callers only see a
' Boolean.
Imports System
Imports System.Runtime.InteropServices
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Components

Friend NotInheritable Class DRAVOLIOWindowsShellProperties

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The shell requires this mask for the "properties" verb to open the dialog.
    ''' </summary>
    Private Const SEE_MASK_INVOKEIDLIST As UInteger = &HC
    Private Const SW_SHOW As Integer = 5

    ''' <summary>
    ''' CharSet.Auto on both the structure and the import keeps the string fields and the chosen
    ''' entry point at the same character width.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Private Structure SHELLEXECUTEINFO
        Friend cbSize As Integer
        Friend fMask As UInteger
        Friend hwnd As IntPtr
        <MarshalAs(UnmanagedType.LPTStr)>
        Friend lpVerb As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Friend lpFile As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Friend lpParameters As String
        <MarshalAs(UnmanagedType.LPTStr)>
        Friend lpDirectory As String
        Friend nShow As Integer
        Friend hInstApp As IntPtr
        Friend lpIDList As IntPtr
        <MarshalAs(UnmanagedType.LPTStr)>
        Friend lpClass As String
        Friend hkeyClass As IntPtr
        Friend dwHotKey As UInteger
        Friend hIconOrMonitor As IntPtr
        Friend hProcess As IntPtr
    End Structure

    Friend Shared Function ShowProperties(ByVal path As String) As Boolean
        Dim value As String = If(path, String.Empty).Trim()
        If value.Length <= 0 Then Return False

        Try
            ' Checking first avoids a shell call for a path that is neither a file nor a
            ' directory.
            If Not System.IO.File.Exists(value) AndAlso Not System.IO.Directory.Exists(value) Then Return False

            Dim info As New SHELLEXECUTEINFO()
            ' The shell checks cbSize, so it must match the marshaled size of this exact structure
            ' layout.
            info.cbSize = Marshal.SizeOf(GetType(SHELLEXECUTEINFO))
            info.fMask = SEE_MASK_INVOKEIDLIST
            ' No owner window is passed, so the dialog is not tied to an application window.
            info.hwnd = IntPtr.Zero
            info.lpVerb = "properties"
            info.lpFile = value
            info.lpParameters = Nothing
            info.lpDirectory = Nothing
            info.nShow = SW_SHOW
            info.hInstApp = IntPtr.Zero
            info.lpIDList = IntPtr.Zero
            info.lpClass = Nothing
            info.hkeyClass = IntPtr.Zero
            info.dwHotKey = 0UI
            info.hIconOrMonitor = IntPtr.Zero
            info.hProcess = IntPtr.Zero

            ' The native success flag is returned as-is; a False result from the shell is not
            ' turned into an exception.
            Return ShellExecuteEx(info)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowNativeInterop(
                ex,
                Nothing,
                NameOf(ShowProperties))
            Return False
        End Try
    End Function

    <DllImport("shell32.dll", EntryPoint:="ShellExecuteEx", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function ShellExecuteEx(ByRef lpExecInfo As SHELLEXECUTEINFO) As Boolean
    End Function

End Class

End Namespace
