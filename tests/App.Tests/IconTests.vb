Imports System.Linq
Imports ZenleNor.Icons

''' <summary>Every icon kind draws something, by both routes the SDK paints icons with.</summary>
Public Class IconTests
    Private Shared Function Ink(bmp As SKBitmap) As Integer
        Dim n = 0
        For y = 0 To bmp.Height - 1
            For x = 0 To bmp.Width - 1
                If bmp.GetPixel(x, y).Alpha > 0 Then n += 1
            Next
        Next
        Return n
    End Function

    <Fact>
    Public Sub EveryIconKindDrawsAVisibleGlyph()
        Dim blank As New List(Of String)
        For Each kind In [Enum].GetValues(GetType(DRAVOLIOIconKind)).Cast(Of DRAVOLIOIconKind)().Distinct().Where(Function(k) k <> DRAVOLIOIconKind.None)
            ' As toolbar buttons, banners and the drop zone draw them: an outline in one colour.
            Using bmp As New SKBitmap(48, 48), canvas As New SKCanvas(bmp)
                canvas.Clear(SKColors.Transparent)
                DRAVOLIOIconPainter.Draw(canvas, New SKRect(8, 8, 40, 40), 1.0F, kind, SKColors.Black, DRAVOLIOIconStyle.Outline, Nothing)
                canvas.Flush()
                If Ink(bmp) < 20 Then blank.Add("outline " & kind.ToString())
            End Using
            ' As lists and trees draw resolved icons: the coloured style through the result painter.
            Using bmp As New SKBitmap(48, 48), canvas As New SKCanvas(bmp)
                canvas.Clear(SKColors.Transparent)
                DRAVOLIOIconResultPainter.Draw(canvas, DRAVOLIOIconResult.FromDravolioIcon(kind), New SKRect(8, 8, 40, 40), 1.0F)
                canvas.Flush()
                If Ink(bmp) < 20 Then blank.Add("result " & kind.ToString())
            End Using
        Next
        Assert.Empty(blank)
    End Sub
End Class
