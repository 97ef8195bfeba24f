' Plain mutable record that carries one frame's text-input layout state from the builder to its
' readers; it computes nothing itself.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace JalriRex.TextInput

    ''' <summary>
    ''' One record of single-line layout state, filled by DRAVOLIOTextInputLayoutSnapshotBuilder.
    ''' When builder inputs are missing, it keeps its defaults.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInputLayoutSnapshot

        Public Property ContentRect As SKRect
        Public Property DisplayText As String
        Public Property IsRtl As Boolean
        Public Property Paint As SKPaint
        Public Property PaintSignature As String

        Public Property BaselineY As Single
        ''' <summary>
        ''' Starts True, and the builder never changes it.
        ''' </summary>
        Public Property CrispRendering As Boolean = True

        Public Property ScrollOffsetPx As Single
        Public Property VerticalScrollOffsetPx As Single

        Public Property CaretIndex As Integer
        Public Property CaretX As Single

        Public Property SelectionStart As Integer
        Public Property SelectionLength As Integer

        ''' <summary>
        ''' The builder fills InlineLayout and sets ParagraphLayout to Nothing.
        ''' </summary>
        Public Property InlineLayout As DRAVOLIOTextInlineLayout
        Public Property ParagraphLayout As DRAVOLIOTextParagraphLayout

        ''' <summary>
        ''' The builder copies TextVersion from the state; LayoutVersion and ThemeVersion keep their
        ''' default of 0 there.
        ''' </summary>
        Public Property TextVersion As Integer
        Public Property LayoutVersion As Integer
        Public Property ThemeVersion As Integer

    End Class

End Namespace
