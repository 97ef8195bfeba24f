' Places a popup of a given size next to an anchor rectangle. It first aligns the popup with the
' anchor's left, center or right, then puts it below or above the anchor with a gap, and finally
' clamps it into the host bounds. All the work is in one shared function, and the two enums select
' its cases.
Namespace JalriRex.Overlay

''' <summary>
''' Places an overlay next to an anchor rectangle, kept inside the host bounds.
''' </summary>
Public NotInheritable Class OverlayPositioner

    Public Enum HorizontalAlignment As Integer
        Left = 0
        Center = 1
        Right = 2
    End Enum

    Public Enum VerticalPlacement As Integer
        Below = 0
        Above = 1
        Auto = 2
    End Enum

    Private Sub New()
    End Sub

    Public Shared Function Calculate(anchor As SkiaSharp.SKRect,
                                     overlaySize As SkiaSharp.SKSize,
                                     hostBounds As SkiaSharp.SKRect,
                                     Optional vPlacement As VerticalPlacement = VerticalPlacement.Auto,
                                     Optional hAlign As HorizontalAlignment = HorizontalAlignment.Left,
                                     Optional gapPx As Single = 4.0F) As SkiaSharp.SKRect
        Dim width = overlaySize.Width
        Dim height = overlaySize.Height

        ' If either side is 0.5 or less, it returns a zero-size rectangle at the anchor's
        ' bottom-left plus the gap, with no clamping.
        If width <= 0.5F OrElse height <= 0.5F Then
            Return SkiaSharp.SKRect.Create(anchor.Left, anchor.Bottom + gapPx, 0.0F, 0.0F)
        End If

        Dim x As Single
        Select Case hAlign
            Case HorizontalAlignment.Left
                x = anchor.Left
            Case HorizontalAlignment.Center
                x = anchor.MidX - width / 2.0F
            Case HorizontalAlignment.Right
                x = anchor.Right - width
            Case Else
                x = anchor.Left
        End Select

        ' The left clamp runs before the right clamp, so an overlay wider than the host ends up
        ' aligned to the host's right edge and extends past its left edge.
        If x < hostBounds.Left Then x = hostBounds.Left
        If x + width > hostBounds.Right Then x = hostBounds.Right - width

        Dim belowY = anchor.Bottom + gapPx
        Dim aboveY = anchor.Top - gapPx - height
        Dim y As Single

        If vPlacement = VerticalPlacement.Below Then
            y = belowY
        ElseIf vPlacement = VerticalPlacement.Above Then
            y = aboveY
        Else
            Dim spaceBelow = hostBounds.Bottom - (belowY + height)
            Dim spaceAbove = aboveY - hostBounds.Top
            ' Auto prefers below: it stays below when the overlay fits fully there, or when below
            ' has at least as much room as above. Example: host 0..600, anchor 470..500, height
            ' 200, gap 4: below leaves -104, above leaves 266, so the overlay goes above.
            If spaceBelow >= 0.0F OrElse spaceBelow >= spaceAbove Then
                y = belowY
            Else
                y = aboveY
            End If
        End If

        ' The top clamp runs first, so an overlay taller than the host ends up aligned to the
        ' host's bottom.
        If y < hostBounds.Top Then y = hostBounds.Top
        If y + height > hostBounds.Bottom Then y = hostBounds.Bottom - height

        Return New SkiaSharp.SKRect(x, y, x + width, y + height)
    End Function

End Class

End Namespace
