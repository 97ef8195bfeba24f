' Wraps one color, EmptyText, in an immutable structure that PreviewCardTheme exposes as its text
' group.
Imports SkiaSharp
Namespace JalriRex.Theming

    Public Structure PreviewCardTextTheme

        Public ReadOnly EmptyText As SKColor

        Public Sub New(emptyText As SKColor)
            Me.EmptyText = emptyText
        End Sub

    End Structure

End Namespace
