' Computes, for a checkbox placed in a given pixel rectangle, the box square, the label strip and
' the clickable region, so drawing and hit-testing read the same geometry from one LayoutInfo.
' BuildLayout scales token sizes by a DPI taken from the context. It measures the label with the
' context's typography when one is available and otherwise estimates the width from the character
' count.
Imports SkiaSharp
Imports ZenleNor.Theming
Imports ZenleNor.General
Imports ZenleNor.TextRendering
Imports ZenleNor.Values

Namespace ZenleNor.Components
	''' <summary>
	''' Shared layout helper for DRAVOLIOMessageBox checkbox rendering and hit-testing.
	''' Keeps the main host and the interactive child control on the same geometry
	''' so the checkbox footprint and clickable width cannot drift.
	''' </summary>
	Friend NotInheritable Class CheckBoxLayoutHelper

		Private Sub New()
		End Sub

		Friend Shared Function BuildLayout(ByVal ctx As JalriRexContext, ByVal boundsPx As SkiaSharp.SKRect, ByVal text As String) As LayoutInfo
			Dim dpi As Single = ResolveDpi(ctx)
			Dim result As New LayoutInfo() With {
				.Host = boundsPx,
				.BoxRect = SkiaSharp.SKRect.Empty,
				.TextRect = SkiaSharp.SKRect.Empty,
				.InteractiveRect = SkiaSharp.SKRect.Empty
			}

			' Zero or negative bounds return only Host, with every other rect Empty, so an
			' InteractiveRect hit-test finds nothing.
			If boundsPx.Width <= 0.0F OrElse boundsPx.Height <= 0.0F Then Return result

			Dim boxSize As Single = CheckBoxTokens.BoxSize * dpi
			Dim gap As Single = CheckBoxTokens.LabelGap * dpi
			Dim textInset As Single = 4.0F * dpi
			' minSafeGap is never smaller than textInset: at dpi 2 it is 12 against 8, so the
			' clickable area reaches a little past the drawn label strip.
			Dim minSafeGap As Single = System.Math.Max(6.0F * dpi, textInset)
			Dim boxTop As Single = boundsPx.MidY - (boxSize * 0.5F)
			Dim boxRect As New SkiaSharp.SKRect(boundsPx.Left, boxTop, boundsPx.Left + boxSize, boxTop + boxSize)
			boxRect = ZenleNor.General.PixelSnap.SnapRectHalf(boxRect)

			Dim hasText As Boolean = Not String.IsNullOrWhiteSpace(text)
			' The label starts from the snapped box edge, so text follows any shift made by
			' snapping.
			Dim textStartX As Single = boxRect.Right + If(hasText, gap, 0.0F)
			Dim textWidth As Single = If(hasText, MeasureTextWidthPx(ctx, text, dpi), 0.0F)
			' Example: Right 100, textStartX 30, textWidth 80, inset 4 gives min(114, 100) = 100,
			' so the strip is clipped to the host.
			Dim textEndX As Single = If(hasText,
									  System.Math.Min(textStartX + textWidth + textInset, boundsPx.Right),
									  textStartX)
			Dim textRect As New SkiaSharp.SKRect(textStartX, boundsPx.Top, System.Math.Max(textStartX, textEndX), boundsPx.Bottom)

			Dim interactiveRight As Single = If(hasText, textStartX + textWidth + minSafeGap, boxRect.Right)
			' Clamps the clickable edge into [Left, Right]; with no text it covers only the box.
			interactiveRight = System.Math.Min(System.Math.Max(boundsPx.Left, interactiveRight), boundsPx.Right)

			Dim interactiveRect As New SkiaSharp.SKRect(boundsPx.Left, boundsPx.Top, interactiveRight, boundsPx.Bottom)
			result.BoxRect = boxRect
			result.TextRect = textRect
			result.InteractiveRect = interactiveRect
			Return result
		End Function

		Private Shared Function MeasureTextWidthPx(ByVal ctx As JalriRexContext, ByVal text As String, ByVal dpi As Single) As Single
			If String.IsNullOrEmpty(text) Then Return 0.0F

			If ctx IsNot Nothing AndAlso ctx.Typography IsNot Nothing Then
				' Only the width is used, so the colour passed here has no effect; the Using block
				' disposes the paint after measuring.
				Using paint As SkiaSharp.SKPaint = ctx.Typography.CreatePaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, SkiaSharp.SKColors.Black)
					If paint IsNot Nothing Then
						PrepareMeasurementPaint(paint)
						Return System.Math.Max(0.0F, DRAVOLIOShapedText.MeasureWidth(text, paint))
					End If
				End Using
			End If

			' Rough estimate of 7 px per character: 10 characters at dpi 1.5 give 105.
			Return text.Length * 7.0F * dpi
		End Function

		Private Shared Sub PrepareMeasurementPaint(ByVal paint As SkiaSharp.SKPaint)
			If paint Is Nothing Then Return
			paint.IsAntialias = True
			paint.IsDither = True
		End Sub

		Private Shared Function ResolveDpi(ByVal ctx As JalriRexContext) As Single
			' A missing context means a scale of 1.
			If ctx Is Nothing Then Return 1.0F
			Return ZenleNor.General.PixelSnap.SafeDpi(ctx.Dpi)
		End Function

		Friend Structure LayoutInfo
			Friend Host As SkiaSharp.SKRect
			Friend BoxRect As SkiaSharp.SKRect
			Friend TextRect As SkiaSharp.SKRect
			Friend InteractiveRect As SkiaSharp.SKRect
		End Structure

	End Class

End Namespace
