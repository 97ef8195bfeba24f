' Translates Win32 IMM32 composition messages into composition commands and passes each one to a
' dispatch function from the caller, returning what it reports. Start-composition becomes Begin,
' end-composition becomes Cancel, and each composition message becomes a Commit, an Update or
' both, with strings read from the window's input context. On start and on each composition
' message, the IME composition window is first moved to a point given by the caller. Every input
' context obtained is released in a Finally block, including on early returns.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports SkiaSharp

Namespace ZenleNor.TextInput

    ''' <summary>
    ''' Ponte Win32 IMM32 verso i comandi composizione testuale DRAVOLIO.
    ''' Usa SetCandidateWindow solo per finestre candidato IME.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWin32IMEBridge

        ''' <summary>
        ''' Win32 IME message identifiers, plus the GCS_ flags that say which strings a
        ''' WM_IME_COMPOSITION carries.
        ''' </summary>
        Private Const WM_IME_STARTCOMPOSITION As Integer = &H10D
        Private Const WM_IME_ENDCOMPOSITION As Integer = &H10E
        Private Const WM_IME_COMPOSITION As Integer = &H10F
        Private Const GCS_COMPSTR As Integer = &H8
        Private Const GCS_CURSORPOS As Integer = &H80
        Private Const GCS_RESULTSTR As Integer = &H800
        Private Const CFS_POINT As Integer = &H2

        ''' <summary>
        ''' These three structures copy the Win32 POINT, RECT and COMPOSITIONFORM layouts field by
        ''' field, so they can be passed by reference to ImmSetCompositionWindow.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Private Structure POINT
            Friend x As Integer
            Friend y As Integer
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Private Structure RECT
            Friend left As Integer
            Friend top As Integer
            Friend right As Integer
            Friend bottom As Integer
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Private Structure COMPOSITIONFORM
            Friend dwStyle As Integer
            Friend ptCurrentPos As POINT
            Friend rcArea As RECT
        End Structure

        ''' <summary>
        ''' All members are Shared, so the constructor is private and no instance is created.
        ''' </summary>
        Private Sub New()
            ' Bridge statico.
        End Sub

        ''' <summary>
        ''' Returns False for a zero window handle, a missing dispatch or any other message;
        ''' otherwise returns the dispatch result. candidatePointProvider may be Nothing, in which
        ''' case the window is not moved.
        ''' </summary>
        Friend Shared Function ProcessMessage(ByVal hwnd As IntPtr,
                                              ByVal message As Integer,
                                              ByVal wParam As IntPtr,
                                              ByVal lParam As IntPtr,
                                              ByVal dispatch As Func(Of DRAVOLIOTextCompositionCommand, Boolean),
                                              ByVal candidatePointProvider As Func(Of SKPoint)) As Boolean
            If hwnd = IntPtr.Zero OrElse dispatch Is Nothing Then Return False

            Select Case message
                Case WM_IME_STARTCOMPOSITION
                    ' Nessun inserimento visibile al posto del cursore.
                    SetCandidateWindow(hwnd, candidatePointProvider)
                    Return dispatch.Invoke(DRAVOLIOTextCompositionCommand.Begin())

                Case WM_IME_COMPOSITION
                    SetCandidateWindow(hwnd, candidatePointProvider)
                    ' The window is moved on every composition message, not only at start, so it
                    ' follows the caret as the composition changes.
                    Return ProcessCompositionMessage(hwnd, lParam, dispatch)

                Case WM_IME_ENDCOMPOSITION
                    ' Cancel is sent even after a commit, so any composition text still pending is
                    ' cleared when composition ends.
                    Return dispatch.Invoke(DRAVOLIOTextCompositionCommand.Cancel())
            End Select

            Return False
        End Function

        Private Shared Function ProcessCompositionMessage(ByVal hwnd As IntPtr,
                                                          ByVal lParam As IntPtr,
                                                          ByVal dispatch As Func(Of DRAVOLIOTextCompositionCommand, Boolean)) As Boolean
            ' The GCS_ flags arrive in the low bits of lParam.
            Dim compositionFlags As Integer = lParam.ToInt32()


            ' The result is checked first. When one message carries both flags, the commit is
            ' dispatched and then the new composition string.
            Dim committed As Boolean = False
            If (compositionFlags And GCS_RESULTSTR) = GCS_RESULTSTR Then
                Dim resultText As String = GetCompositionString(hwnd, GCS_RESULTSTR)
                committed = dispatch.Invoke(DRAVOLIOTextCompositionCommand.Commit(resultText))
                ' When the message carries only a result string there is nothing else to send, so
                ' the commit's outcome is returned.
                If (compositionFlags And GCS_COMPSTR) <> GCS_COMPSTR Then Return committed
            End If

            If (compositionFlags And GCS_COMPSTR) = GCS_COMPSTR Then
                Dim compositionText As String = GetCompositionString(hwnd, GCS_COMPSTR)
                Dim caret As Integer = GetCompositionCursorPosition(hwnd)

                ' A negative cursor, such as the -1 returned without an input context, puts the
                ' caret at the end, and values past the end are clamped too. The caret is sent as
                ' a zero-length selection.
                If caret < 0 Then caret = compositionText.Length
                If caret > compositionText.Length Then caret = compositionText.Length

                ' The update is dispatched in any case, and the message counts as handled if
                ' either the commit or the update was accepted.
                Return dispatch.Invoke(DRAVOLIOTextCompositionCommand.Update(compositionText, caret, 0)) Or committed
            End If


            Return False
        End Function

        Private Shared Function GetCompositionString(ByVal hwnd As IntPtr,
                                                     ByVal index As Integer) As String
            Dim himc As IntPtr = ImmGetContext(hwnd)
            If himc = IntPtr.Zero Then Return String.Empty

            Try
                ' The first call passes no buffer and returns the size in bytes; the second fills
                ' a buffer of that size. The bytes are UTF-16, so 6 bytes decode to 3 characters.
                Dim byteCount As Integer = ImmGetCompositionStringW(himc, index, IntPtr.Zero, 0)
                If byteCount <= 0 Then Return String.Empty

                Dim buffer As IntPtr = Marshal.AllocHGlobal(byteCount)
                Try
                    Dim written As Integer = ImmGetCompositionStringW(himc, index, buffer, byteCount)
                    If written <= 0 Then Return String.Empty

                    Dim raw(written - 1) As Byte
                    Marshal.Copy(buffer, raw, 0, written)

                    Dim text As String = System.Text.Encoding.Unicode.GetString(raw)
                    ' Trailing NUL characters are removed so they never reach the composition
                    ' text.
                    Return text.TrimEnd(ChrW(0))
                Finally
                    Marshal.FreeHGlobal(buffer)
                End Try
            Finally
                ImmReleaseContext(hwnd, himc)
            End Try
        End Function

        ''' <summary>
        ''' For GCS_CURSORPOS the return value is the cursor offset in characters, not a byte count.
        ''' This method returns -1 when there is no input context.
        ''' </summary>
        Private Shared Function GetCompositionCursorPosition(ByVal hwnd As IntPtr) As Integer
            Dim himc As IntPtr = ImmGetContext(hwnd)
            If himc = IntPtr.Zero Then Return -1

            Try
                Return ImmGetCompositionStringW(himc, GCS_CURSORPOS, IntPtr.Zero, 0)
            Finally
                ImmReleaseContext(hwnd, himc)
            End Try
        End Function

        Private Shared Sub SetCandidateWindow(ByVal hwnd As IntPtr,
                                              ByVal candidatePointProvider As Func(Of SKPoint))
            If candidatePointProvider Is Nothing Then Return

            Dim candidatePoint As SKPoint
            ' An exception from the provider goes to the exception silencer and positioning is
            ' skipped, but the caller still dispatches the command afterwards.
            Try
                candidatePoint = candidatePointProvider.Invoke()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(
                    ex, Nothing, NameOf(SetCandidateWindow))
                Return
            End Try

            Dim himc As IntPtr = ImmGetContext(hwnd)
            If himc = IntPtr.Zero Then Return

            Try
                ' CFS_POINT makes IMM32 use only ptCurrentPos, in the window's client coordinates.
                ' The point is rounded to whole pixels, and the unused rectangle is left zeroed.
                Dim form As New COMPOSITIONFORM() With {
                    .dwStyle = CFS_POINT,
                    .ptCurrentPos = New POINT() With {
                        .x = CInt(Math.Round(candidatePoint.X)),
                        .y = CInt(Math.Round(candidatePoint.Y))
                    },
                    .rcArea = New RECT()
                }
                ImmSetCompositionWindow(himc, form)
            Finally
                ImmReleaseContext(hwnd, himc)
            End Try
        End Sub

        <DllImport("imm32.dll", EntryPoint:="ImmGetContext")>
        Private Shared Function ImmGetContext(ByVal hwnd As IntPtr) As IntPtr
        End Function

        <DllImport("imm32.dll", EntryPoint:="ImmReleaseContext")>
        Private Shared Function ImmReleaseContext(ByVal hwnd As IntPtr, ByVal himc As IntPtr) As Boolean
        End Function

        ''' <summary>
        ''' The wide entry point returns UTF-16 data, which matches the Unicode decoding in
        ''' GetCompositionString.
        ''' </summary>
        <DllImport("imm32.dll", EntryPoint:="ImmGetCompositionStringW", CharSet:=CharSet.Unicode)>
        Private Shared Function ImmGetCompositionStringW(ByVal himc As IntPtr,
                                                         ByVal dwIndex As Integer,
                                                         ByVal lpBuf As IntPtr,
                                                         ByVal dwBufLen As Integer) As Integer
        End Function

        <DllImport("imm32.dll", EntryPoint:="ImmSetCompositionWindow")>
        Private Shared Function ImmSetCompositionWindow(ByVal himc As IntPtr,
                                                        ByRef lpCompForm As COMPOSITIONFORM) As Boolean
        End Function

    End Class

End Namespace
