' Translates Win32 IME window messages into composition commands for a caller-supplied dispatch
' function, reading the composition text and caret position through the IMM API. ProcessMessage is
' the entry point. A start message opens an empty composition, a composition message can commit
' text, update the text in progress or do both, and an end message cancels. Before start and
' composition messages, the candidate window is moved to a point the caller supplies. Each helper
' gets its own input context and releases it in a Finally block, so no context is held between
' calls.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports SkiaSharp

Namespace JalriRex.TextInput
Friend NotInheritable Class DRAVOLIOWin32IMEBridge

    Private Const WM_IME_STARTCOMPOSITION As Integer = &H10D
    Private Const WM_IME_ENDCOMPOSITION As Integer = &H10E
    Private Const WM_IME_COMPOSITION As Integer = &H10F

    ''' <summary>
    ''' Bits tested in the composition message's lParam, and also the index values passed to
    ''' ImmGetCompositionStringW.
    ''' </summary>
    Private Const GCS_COMPSTR As Integer = &H8
    Private Const GCS_CURSORPOS As Integer = &H80
    Private Const GCS_RESULTSTR As Integer = &H800

    ''' <summary>
    ''' Style that tells the IMM to place the window at ptCurrentPos.
    ''' </summary>
    Private Const CFS_POINT As Integer = 2

    <DllImport("imm32.dll")>
    Private Shared Function ImmGetContext(hwnd As IntPtr) As IntPtr
    End Function

    <DllImport("imm32.dll")>
    Private Shared Function ImmReleaseContext(hwnd As IntPtr, himc As IntPtr) As Boolean
    End Function

    <DllImport("imm32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function ImmGetCompositionStringW(
        himc As IntPtr,
        dwIndex As Integer,
        lpBuf As IntPtr,
        dwBufLen As Integer) As Integer
    End Function

    <DllImport("imm32.dll")>
    Private Shared Function ImmSetCompositionWindow(
        himc As IntPtr,
        ByRef lpCompForm As COMPOSITIONFORM) As Boolean
    End Function

    ''' <summary>
    ''' The type has only shared members, so no instances are created.
    ''' </summary>
    Private Sub New()
    End Sub

    <StructLayout(LayoutKind.Sequential)>
    Private Structure POINT
        Public x As Integer
        Public y As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure RECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

    ''' <summary>
    ''' Sequential layout keeps the marshaled fields in the native order: style, then point, then
    ''' rectangle.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure COMPOSITIONFORM
        Public dwStyle As Integer
        Public ptCurrentPos As POINT
        Public rcArea As RECT
    End Structure

    ''' <summary>
    ''' Returns False for a zero window handle, a null dispatch or any message not listed below, so
    ''' the caller can pass those on; otherwise it returns what dispatch returns.
    ''' </summary>
    Public Shared Function ProcessMessage(
        hwnd As IntPtr,
        message As Integer,
        wParam As IntPtr,
        lParam As IntPtr,
        dispatch As Func(Of DRAVOLIOTextCompositionCommand, Boolean),
        candidatePointProvider As Func(Of SKPoint)) As Boolean

        If hwnd = IntPtr.Zero Then
            Return False
        End If

        If dispatch Is Nothing Then
            Return False
        End If

        Select Case message

            Case WM_IME_STARTCOMPOSITION
                SetCandidateWindow(hwnd, candidatePointProvider)
                Return dispatch.Invoke(
                    DRAVOLIOTextCompositionCommand.Begin(String.Empty, 0, 0)
                )

            Case WM_IME_COMPOSITION
                SetCandidateWindow(hwnd, candidatePointProvider)
                Return ProcessCompositionMessage(hwnd, lParam, dispatch)

            ' The end message is always dispatched as Cancel, whether or not text was committed
            ' before it, and the candidate window is not moved.
            Case WM_IME_ENDCOMPOSITION
                Return dispatch.Invoke(
                    DRAVOLIOTextCompositionCommand.Cancel()
                )

        End Select

        Return False
    End Function

    Private Shared Function ProcessCompositionMessage(
        hwnd As IntPtr,
        lParam As IntPtr,
        dispatch As Func(Of DRAVOLIOTextCompositionCommand, Boolean)) As Boolean

        ' lParam carries the GCS bit flags that name which parts of the composition changed.
        Dim flags As Integer = lParam.ToInt32()

        ' The result string is checked first. When one message carries both a result and a
        ' composition string, the commit is dispatched and then the update.
        Dim committed As Boolean = False

        If (flags And GCS_RESULTSTR) = GCS_RESULTSTR Then
            Dim resultText As String =
                GetCompositionString(hwnd, GCS_RESULTSTR)

            committed = dispatch.Invoke(
                DRAVOLIOTextCompositionCommand.Commit(resultText)
            )

            ' With no composition string in the same message, the commit result is the whole
            ' answer.
            If (flags And GCS_COMPSTR) <> GCS_COMPSTR Then
                Return committed
            End If
        End If

        If (flags And GCS_COMPSTR) = GCS_COMPSTR Then
            Dim compositionText As String =
                GetCompositionString(hwnd, GCS_COMPSTR)

            Dim cursorPosition As Integer =
                GetCompositionCursorPosition(hwnd)

            ' A negative value, either an IMM error code or the -1 returned when no context
            ' exists, puts the caret at the end. A value that is too large is clamped as well, so
            ' for "abc" both -1 and 5 become 3.
            If cursorPosition < 0 Then
                cursorPosition = compositionText.Length
            End If

            If cursorPosition > compositionText.Length Then
                cursorPosition = compositionText.Length
            End If

            ' The message counts as handled if either the commit or the update dispatch returned
            ' True.
            Return dispatch.Invoke(
                DRAVOLIOTextCompositionCommand.Update(
                    compositionText,
                    cursorPosition,
                    0
                )
            ) Or committed

        End If

        ' Reached when lParam has neither flag set.
        Return False
    End Function

    ''' <summary>
    ''' Uses two calls: the first, with a null buffer, asks for the size in bytes, not characters,
    ''' so three UTF-16 characters report 6. The bytes are decoded as UTF-16 and trailing null
    ''' characters are trimmed. A missing context, no data or an error code gives an empty string.
    ''' </summary>
    Private Shared Function GetCompositionString(hwnd As IntPtr, index As Integer) As String
        Dim context As IntPtr = ImmGetContext(hwnd)

        If context = IntPtr.Zero Then
            Return String.Empty
        End If

        Try
            Dim requiredByteCount As Integer =
                ImmGetCompositionStringW(context, index, IntPtr.Zero, 0)

            If requiredByteCount <= 0 Then
                Return String.Empty
            End If

            ' The unmanaged buffer is freed in the inner Finally, even when the second call fails.
            Dim buffer As IntPtr = Marshal.AllocHGlobal(requiredByteCount)

            Try
                Dim copiedByteCount As Integer =
                    ImmGetCompositionStringW(context, index, buffer, requiredByteCount)

                If copiedByteCount <= 0 Then
                    Return String.Empty
                End If

                Dim bytes(copiedByteCount - 1) As Byte
                Marshal.Copy(buffer, bytes, 0, copiedByteCount)

                Return System.Text.Encoding.Unicode.GetString(bytes).TrimEnd(ControlChars.NullChar)

            Finally
                Marshal.FreeHGlobal(buffer)
            End Try

        Finally
            ImmReleaseContext(hwnd, context)
        End Try
    End Function

    ''' <summary>
    ''' For the cursor index, ImmGetCompositionStringW returns the position itself instead of
    ''' filling a buffer, so no buffer is passed.
    ''' </summary>
    Private Shared Function GetCompositionCursorPosition(hwnd As IntPtr) As Integer
        Dim context As IntPtr = ImmGetContext(hwnd)

        If context = IntPtr.Zero Then
            Return -1
        End If

        Try
            Return ImmGetCompositionStringW(
                    context,
                    GCS_CURSORPOS,
                    IntPtr.Zero,
                    0
                )

        Finally
            ImmReleaseContext(hwnd, context)
        End Try
    End Function

    ''' <summary>
    ''' Does nothing when there is no provider, when the provider throws or when no context is
    ''' available.
    ''' </summary>
    Private Shared Sub SetCandidateWindow(hwnd As IntPtr, candidatePointProvider As Func(Of SKPoint))
        If candidatePointProvider Is Nothing Then
            Return
        End If

        Dim point As SKPoint

        Try
            point = candidatePointProvider.Invoke()
        Catch
            Return
        End Try

        Dim context As IntPtr = ImmGetContext(hwnd)

        If context = IntPtr.Zero Then
            Return
        End If

        Try
            Dim candidateForm As New COMPOSITIONFORM()
            candidateForm.dwStyle = CFS_POINT
            ' CInt rounds to the nearest integer and sends halves to the even one, so 10.5 becomes
            ' 10 and 11.5 becomes 12.
            candidateForm.ptCurrentPos = New POINT() With {
                .x = CInt(point.X),
                .y = CInt(point.Y)
            }
            ' The rectangle stays zeroed because the point style reads only ptCurrentPos.
            candidateForm.rcArea = New RECT()

            ImmSetCompositionWindow(context, candidateForm)

        Finally
            ImmReleaseContext(hwnd, context)
        End Try
    End Sub

End Class
End Namespace
