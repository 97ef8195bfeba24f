' Routes keyboard and text events from a starting control up through its parents until one reports
' the event handled, and returns whether any did. Key down has one extra rule. When the start
' control is a text input and leaves a printable key unhandled, routing stops there, so ancestors
' do not act on a key the text input expects to receive as text. Win32 IME messages climb the same
' chain but are offered only to controls implementing IMASTextInputControl.
Imports System.Windows.Forms
Imports ZenleNor.Theming

Namespace ZenleNor.Controls

    Friend NotInheritable Class DRAVOLIOControlsKeyboardRoutingService
        Private Sub New()
        End Sub

        Friend Shared Function RouteKeyDownChain(ctx As JalriRexContext,
                                                 startControl As DRAVOLIOControlBase,
                                                 keyCode As Keys) As Boolean

            Dim current As DRAVOLIOControlBase = startControl
            Dim isStartControl As Boolean = True

            Do While current IsNot Nothing
                If current.KeyDownInternal(ctx, keyCode) Then
                    Return True
                End If

                ' Applies to the start control only; an ancestor that is a text input does not
                ' stop the climb. Example: a focused text input ignores D5 with no Ctrl or Alt
                ' held, so False is returned at once, while Ctrl+D5 or F5 goes on to the parents.
                If isStartControl AndAlso
       TypeOf current Is IMASTextInputControl AndAlso
       ShouldReserveUnhandledKeyDownForFocusedTextInput(keyCode) Then

                    Return False
                End If

                isStartControl = False
                current = current.ParentControlInternal
            Loop

            Return False
        End Function

        Friend Shared Function RouteKeyUpChain(ctx As JalriRexContext,
                                               startControl As DRAVOLIOControlBase,
                                               keyCode As Keys) As Boolean

            Dim current As DRAVOLIOControlBase = startControl
            Do While current IsNot Nothing
                ' Key up and text input bubble without the reservation rule, so an unhandled key
                ' up still reaches ancestors.
                If current.KeyUpInternal(ctx, keyCode) Then Return True
                current = current.ParentControlInternal
            Loop
            Return False
        End Function

        Friend Shared Function RouteTextInputChain(ctx As JalriRexContext,
                                                   startControl As DRAVOLIOControlBase,
                                                   text As String) As Boolean

            Dim current As DRAVOLIOControlBase = startControl
            Do While current IsNot Nothing
                If current.TextInputInternal(ctx, text) Then Return True
                current = current.ParentControlInternal
            Loop
            Return False
        End Function
        Friend Shared Function RouteWin32ImeMessageChain(
    ctx As JalriRexContext,
    startControl As DRAVOLIOControlBase,
    hwnd As IntPtr,
    message As Integer,
    wParam As IntPtr,
    lParam As IntPtr) As Boolean

            Dim current As DRAVOLIOControlBase = startControl
            Do While current IsNot Nothing
                ' Controls that are not text inputs are skipped; they do not end the walk.
                Dim textInput As IMASTextInputControl = TryCast(current, IMASTextInputControl)
                If textInput IsNot Nothing AndAlso
       textInput.ProcessWin32ImeMessage(hwnd, message, wParam, lParam) Then
                    Return True
                End If

                current = current.ParentControlInternal
            Loop

            Return False
        End Function
        Private Shared Function ShouldReserveUnhandledKeyDownForFocusedTextInput(
    keyCode As Keys) As Boolean

            ' Control.ModifierKeys reads the modifiers currently held; Ctrl or Alt marks a
            ' shortcut, which is left to ancestors, while Shift alone does not, so shifted
            ' characters stay reserved.
            Dim modifiers As Keys = Control.ModifierKeys

            If (modifiers And Keys.Control) = Keys.Control OrElse
       (modifiers And Keys.Alt) = Keys.Alt Then
                Return False
            End If

            ' Covers letters, digits, the space bar, numeric keypad digits and operators, and the
            ' OEM punctuation keys; Enter, Back, Tab, arrows and function keys fall to Case Else
            ' and keep bubbling.
            Select Case keyCode

                Case Keys.Space,
         Keys.A To Keys.Z,
         Keys.D0 To Keys.D9,
         Keys.NumPad0 To Keys.NumPad9,
         Keys.OemSemicolon,
         Keys.Oem1,
         Keys.OemQuestion,
         Keys.Oem2,
         Keys.Oemtilde,
         Keys.Oem3,
         Keys.OemOpenBrackets,
         Keys.Oem4,
         Keys.OemPipe,
         Keys.OemCloseBrackets,
         Keys.Oem6,
         Keys.OemQuotes,
         Keys.Oem7,
         Keys.Oem8,
         Keys.OemBackslash,
         Keys.Oem102,
         Keys.OemClear,
         Keys.Oem6,
         Keys.OemComma,
         Keys.OemMinus,
         Keys.OemOpenBrackets,
         Keys.OemPeriod,
         Keys.OemPipe,
         Keys.Oemplus,
         Keys.OemQuestion,
         Keys.OemQuotes,
         Keys.OemSemicolon,
         Keys.Oemtilde,
         Keys.Decimal,
         Keys.Add,
         Keys.Subtract,
         Keys.Multiply,
         Keys.Divide

                    Return True
                Case Else
                    Return False
            End Select
        End Function

    End Class

End Namespace
