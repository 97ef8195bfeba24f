' Models one keyboard shortcut as a WinForms key code plus a Shift/Control/Alt mask, with a
' display text that is either supplied or built from those keys. The constructor, FromKeyData and
' Matches all split key data with the same two masking helpers, so stored gestures and incoming
' keystrokes are compared on equal terms.
Imports System
Imports System.Linq
Imports System.Windows.Forms

Namespace ZenleNor.CommandActions
    ''' <summary>
    ''' Repräsentiert ein konkretes Keyboard-Gesture (KeyData-Repräsentation).
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandShortcutGesture
        ''' <summary>
        ''' Built with Keys.None, so IsEmpty is true for it and Matches returns False for any input.
        ''' </summary>
        Friend Shared ReadOnly Empty As New DRAVOLIOCommandShortcutGesture(Keys.None, Keys.None, String.Empty)

        Friend Sub New(keyCode As Keys, modifiers As Keys, Optional displayText As String = "")
            _KeyCode = NormalizeKeyCode(keyCode)
            _Modifiers = NormalizeModifiers(modifiers)
            ' Empty or whitespace-only text falls back to generated text. For example, Keys.S with
            ' Control and Shift yields "Ctrl+Shift+S".
            _DisplayText = If(String.IsNullOrWhiteSpace(displayText), ResolveDisplayText(Me.KeyCode, Me.Modifiers), displayText.Trim())
        End Sub

        Friend ReadOnly Property KeyCode As Keys

        Friend ReadOnly Property Modifiers As Keys

        Friend ReadOnly Property DisplayText As String

        Friend ReadOnly Property IsEmpty As Boolean
            Get
                Return KeyCode = Keys.None
            End Get
        End Property

        Friend Function Matches(keyData As Keys) As Boolean
            If IsEmpty Then Return False

            ' Any flag bits outside the key code and the three modifiers are dropped, so extra
            ' bits in keyData never cause a mismatch.
            Dim currentKey As Keys = NormalizeKeyCode(keyData)
            Dim currentModifiers As Keys = NormalizeModifiers(keyData)
            Return currentKey = KeyCode AndAlso currentModifiers = Modifiers
        End Function

        Friend Shared Function FromKeyData(keyData As Keys, Optional displayText As String = "") As DRAVOLIOCommandShortcutGesture
            Return New DRAVOLIOCommandShortcutGesture(NormalizeKeyCode(keyData), NormalizeModifiers(keyData), displayText)
        End Function

        Friend Shared Function Create(keyCode As Keys, Optional modifiers As Keys = Keys.None, Optional displayText As String = "") As DRAVOLIOCommandShortcutGesture
            Return New DRAVOLIOCommandShortcutGesture(keyCode, modifiers, displayText)
        End Function

        Private Shared Function NormalizeKeyCode(keyData As Keys) As Keys
            Return keyData And Keys.KeyCode
        End Function

        Private Shared Function NormalizeModifiers(keyData As Keys) As Keys
            ' Keeps only Shift, Control and Alt and discards every other modifier bit.
            Return keyData And (Keys.Shift Or Keys.Control Or Keys.Alt)
        End Function

        Private Shared Function ResolveDisplayText(keyCode As Keys, modifiers As Keys) As String
            If keyCode = Keys.None Then
                Return String.Empty
            End If

            Dim parts As New List(Of String)()
            ' Modifiers are always listed in Ctrl, Shift, Alt order, however they were combined.
            If (modifiers And Keys.Control) = Keys.Control Then parts.Add("Ctrl")
            If (modifiers And Keys.Shift) = Keys.Shift Then parts.Add("Shift")
            If (modifiers And Keys.Alt) = Keys.Alt Then parts.Add("Alt")
            parts.Add(keyCode.ToString())
            Return String.Join("+", parts.ToArray())
        End Function
    End Class
End Namespace
