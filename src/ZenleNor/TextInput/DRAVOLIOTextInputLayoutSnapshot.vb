' Holds, as plain settable properties, what one layout pass of a text input produced. That covers
' the input rect, text, direction, paint and scroll, the clamped caret and selection, the caret x
' and baseline, the inline or paragraph layout, and version counters. Properties left unset keep
' their defaults, and CrispRendering defaults to True.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.RuntimeEnvironment

Namespace ZenleNor.TextInput
    ''' <summary>Layout state of a text input.</summary>
    Friend NotInheritable Class DRAVOLIOTextInputLayoutSnapshot
        Friend Property ContentRect As SKRect
        Friend Property DisplayText As String
        Friend Property IsRtl As Boolean
        Friend Property Paint As SKPaint
        Friend Property PaintSignature As String
        Friend Property BaselineY As Single
        Friend Property CrispRendering As Boolean = True
        Friend Property ScrollOffsetPx As Single
        Friend Property VerticalScrollOffsetPx As Single
        Friend Property CaretIndex As Integer
        Friend Property CaretX As Single
        Friend Property SelectionStart As Integer
        Friend Property SelectionLength As Integer
        Friend Property InlineLayout As DRAVOLIOTextInlineLayout
        Friend Property ParagraphLayout As DRAVOLIOTextParagraphLayout
        Friend Property TextVersion As Integer
        Friend Property LayoutVersion As Integer
        Friend Property ThemeVersion As Integer
        Friend Property EnvironmentStamp As DRAVOLIORuntimeEnvironmentStamp
    End Class
End Namespace
