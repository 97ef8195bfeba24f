' Draws a woven slate texture into a pixel rectangle, creating a painter for each call and
' disposing it afterwards. A null canvas or an empty or non-positive rectangle is skipped.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports JalriRex.Rendering

Namespace JalriRex.Components

Friend NotInheritable Class WovenSlateSurface

  Private Sub New()
  End Sub

  Public Shared Sub Draw(canvas As SKCanvas, rectPx As SKRect, dpi As Single, Optional cornerRadiusDip As Single = 11.0F)
    If canvas Is Nothing OrElse rectPx.IsEmpty OrElse rectPx.Width <= 0.0F OrElse rectPx.Height <= 0.0F Then Exit Sub

    Using painter As New DRAVOLIOWovenSlateTexturePainter()
      painter.Draw(canvas, rectPx, dpi, cornerRadiusDip)
    End Using
  End Sub

End Class

End Namespace
