' Immutable description of one selector entry: the constructor trims id and label, rejects either
' when nothing remains, and floors the count at zero, so every built entry has non-blank text and
' a non-negative count.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Namespace ZenleNor.Components

Public NotInheritable Class DRAVOLIOSelectorItemEntry

    Public ReadOnly Property Id As String
    Public ReadOnly Property Label As String
    Public ReadOnly Property Count As Integer
    Public ReadOnly Property Glyph As DRAVOLIOSelectorItemGlyphKind
    Public ReadOnly Property Accent As SKColor
    Public ReadOnly Property Tag As Object

    Public Sub New(id As String, label As String, count As Integer, glyph As DRAVOLIOSelectorItemGlyphKind, accent As SKColor, Optional tag As Object = Nothing)
        ' Null becomes empty before trimming, so null, "" and "   " all fail the checks below with
        ' ArgumentException.
        Dim normalizedId As String = (If(id, String.Empty)).Trim()
        Dim normalizedLabel As String = (If(label, String.Empty)).Trim()

        If normalizedId.Length = 0 Then
            Throw New ArgumentException("Selector item id cannot be empty.", NameOf(id))
        End If

        If normalizedLabel.Length = 0 Then
            Throw New ArgumentException("Selector item label cannot be empty.", NameOf(label))
        End If

        _Id = normalizedId
        _Label = normalizedLabel
        ' A negative count is stored as zero, e.g. -3 becomes 0.
        _Count = Math.Max(0, count)
        _Glyph = glyph
        _Accent = accent
        _Tag = tag
    End Sub

End Class

End Namespace
