' Connects Win32 IME messages to a text input and places the IME candidate window. Messages reach
' the Win32 IME bridge only when IME is enabled and both callbacks exist. The candidate point is
' derived from the caret position on the bottom edge of the content rect.
Imports System
Imports SkiaSharp

Namespace ZenleNor.TextInput

    Friend NotInheritable Class DRAVOLIOTextInputImeController

        Friend Function ProcessWin32Message(hwnd As IntPtr,
                                            message As Integer,
                                            wParam As IntPtr,
                                            lParam As IntPtr,
                                            isEnabled As Boolean,
                                            dispatch As Func(Of DRAVOLIOTextCompositionCommand, Boolean),
                                            candidatePointProvider As Func(Of SKPoint)) As Boolean

            ' Each gate returns False without consulting the bridge.
            If Not isEnabled Then Return False
            If dispatch Is Nothing Then Return False
            If candidatePointProvider Is Nothing Then Return False

            Return DRAVOLIOWin32IMEBridge.ProcessMessage(hwnd,
                                                     message,
                                                     wParam,
                                                     lParam,
                                                     dispatch,
                                                     candidatePointProvider)

        End Function

        Friend Function ResolveCandidatePoint(ctx As ZenleNor.Theming.JalriRexContext,
                                              contentR As SKRect,
                                              paint As SKPaint,
                                              layout As DRAVOLIOTextInputLayoutEngine,
                                              state As DRAVOLIOTextInputState,
                                              scrollOffsetPx As Single,
                                              displayText As String,
                                              isRtl As Boolean) As SKPoint

            ' The theme context is only checked for Nothing here. A missing context, or content 2
            ' px or smaller on either side, yields the origin.
            If ctx Is Nothing Then Return New SKPoint(0.0F, 0.0F)
            If contentR.Width <= 2.0F OrElse contentR.Height <= 2.0F Then Return New SKPoint(0.0F, 0.0F)
            ' Without what caret layout needs, the candidate point falls back to the content's
            ' bottom-left corner.
            If paint Is Nothing OrElse layout Is Nothing OrElse state Is Nothing Then
                Return New SKPoint(contentR.Left, contentR.Bottom)
            End If

            Dim caretX = layout.GetCaretX(contentR,
                                          paint,
                                          scrollOffsetPx,
                                          state.CaretIndex,
                                          isRtl,
                                          If(displayText, String.Empty), True)
            ' Keeps the point inside the content horizontally. For example, with Left 10 and Right
            ' 110, a caret X of 130 becomes 110 and a caret X of 4 becomes 10.
            caretX = Math.Max(contentR.Left, Math.Min(contentR.Right, caretX))

            Return New SKPoint(caretX, contentR.Bottom)

        End Function

    End Class

End Namespace
