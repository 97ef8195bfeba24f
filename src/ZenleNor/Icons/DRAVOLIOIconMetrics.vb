' Holds shared layout constants and small geometry and color helpers for icons drawn on a 24 by 24
' grid. ContentBox insets that grid by 3 on every side, giving 3,3 to 21,21. The private
' constructor prevents creating instances, so every member is used through the class.
Imports System.ComponentModel
Imports SkiaSharp

Namespace ZenleNor.Icons
	''' <summary>
	''' Shared metrics for icons laid out inside a 24 by 24 viewBox whose origin
	''' is at Left = 0 and Top = 0.
	''' </summary>
	<EditorBrowsable(EditorBrowsableState.Advanced)>
	Friend NotInheritable Class DRAVOLIOIconMetrics
		Friend Const ViewBoxSize As Single = 24.0F
		Friend Const ContentInset As Single = 3.0F
		Friend Const StrokeNormal As Single = 1.82F
		Friend Const StrokeSupportExtra As Single = 0.58F
		Friend Const StrokeSupportAlpha As Byte = 46
		Friend Const FillShadowAlpha As Byte = 34
		Friend Const FillHighlightAlpha As Byte = 38

		Private Sub New()
		End Sub

		Friend Shared Function ViewBox() As SKRect
			Return New SKRect(0.0F, 0.0F, ViewBoxSize, ViewBoxSize)
		End Function

		Friend Shared Function ContentBox() As SKRect
			Return New SKRect(ContentInset, ContentInset, ViewBoxSize - ContentInset, ViewBoxSize - ContentInset)
		End Function

		''' <summary>
		''' Moves every edge inward by the amount, so width and height each drop by twice that
		''' amount. For example, shrinking the content box by 2 gives 5,5 to 19,19, and a negative
		''' amount grows the box.
		''' </summary>
		Friend Shared Function Shrink(box As SKRect, amount As Single) As SKRect
			Return New SKRect(
				box.Left + amount,
				box.Top + amount,
				box.Right - amount,
				box.Bottom - amount)
		End Function

		''' <summary>
		''' Keeps red, green and blue and replaces only alpha, discarding whatever alpha the input
		''' had.
		''' </summary>
		Friend Shared Function WithAlpha(color As SKColor, alpha As Byte) As SKColor
			Return New SKColor(color.Red, color.Green, color.Blue, alpha)
		End Function

		''' <summary>
		''' Returns 1 for zero, negative, NaN or infinite input and otherwise returns the value
		''' unchanged. For example, -2 becomes 1 and 1.5 stays 1.5.
		''' </summary>
		Friend Shared Function SafeDpi(dpi As Single) As Single
			If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
				Return 1.0F
			End If

			Return dpi
		End Function
	End Class
End Namespace
