' Immutable message for one step of a text composition (begin, update, commit or cancel), produced
' by input providers such as the IME bridge and applied elsewhere to the composition state. The
' private constructor means instances can only come from the four factory functions. Each factory
' fixes the action and fills defaults for the fields that action does not use. Selection values
' are carried exactly as given; clamping to the text happens in the composition state.
Option Strict On
Option Explicit On

Namespace ZenleNor.TextInput

    ''' <summary>
    ''' Comando interno di composizione testuale DRAVOLIO.
    ''' Trasporta provider esterni (IME/emoji) verso lo state senza mescolarsi con naming keyboard fisico.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextCompositionCommand

        Private Sub New(ByVal action As DRAVOLIOTextCompositionAction,
                        ByVal text As String,
                        ByVal selectionStart As Integer,
                        ByVal selectionLength As Integer)

            Me._Action = action
            Me._Text = text
            Me._SelectionStart = selectionStart
            Me._SelectionLength = selectionLength

        End Sub

        Private _Action As DRAVOLIOTextCompositionAction
        Friend ReadOnly Property Action As DRAVOLIOTextCompositionAction
            Get
                Return Me._Action
            End Get
        End Property

        Private _Text As String
        Friend ReadOnly Property Text As String
            Get
                Return Me._Text
            End Get
        End Property

        Private _SelectionStart As Integer
        Friend ReadOnly Property SelectionStart As Integer
            Get
                Return Me._SelectionStart
            End Get
        End Property

        Private _SelectionLength As Integer
        Friend ReadOnly Property SelectionLength As Integer
            Get
                Return Me._SelectionLength
            End Get
        End Property

        ''' <summary>
        ''' By default this is an empty composition with the caret at 0, which is how the IME bridge
        ''' starts a composition.
        ''' </summary>
        Friend Shared Function Begin(Optional ByVal text As String = "",
                                     Optional ByVal selectionStart As Integer = 0,
                                     Optional ByVal selectionLength As Integer = 0) As DRAVOLIOTextCompositionCommand
            Return New DRAVOLIOTextCompositionCommand(DRAVOLIOTextCompositionAction.Begin, text, selectionStart, selectionLength)
        End Function

        Friend Shared Function Update(ByVal text As String,
                                      ByVal selectionStart As Integer,
                                      ByVal selectionLength As Integer) As DRAVOLIOTextCompositionCommand
            Return New DRAVOLIOTextCompositionCommand(DRAVOLIOTextCompositionAction.Update, text, selectionStart, selectionLength)
        End Function

        ''' <summary>
        ''' The text defaults to Nothing rather than an empty string, and the selection is always 0.
        ''' The composition state's TakeCommitText treats a Nothing override as "use the current
        ''' composition text".
        ''' </summary>
        Friend Shared Function Commit(Optional ByVal text As String = Nothing) As DRAVOLIOTextCompositionCommand
            Return New DRAVOLIOTextCompositionCommand(DRAVOLIOTextCompositionAction.Commit, text, 0, 0)
        End Function

        ''' <summary>
        ''' Carries an empty string, never Nothing, and a zero selection.
        ''' </summary>
        Friend Shared Function Cancel() As DRAVOLIOTextCompositionCommand
            Return New DRAVOLIOTextCompositionCommand(DRAVOLIOTextCompositionAction.Cancel, String.Empty, 0, 0)
        End Function

    End Class

End Namespace
