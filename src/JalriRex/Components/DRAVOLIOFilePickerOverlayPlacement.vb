' Computes the rectangle the file picker overlay occupies inside an available area. Margins are
' subtracted, a height is taken as a fraction of what remains within minimum and maximum limits,
' and the width follows from a fixed aspect ratio. The clamps run in a set order so the available
' area wins over the minimum sizes, and each step recomputes one side from the other so the aspect
' ratio holds. Unusable input yields SKRect.Empty.
Imports SkiaSharp

Namespace JalriRex.Components

    ''' <summary>
    ''' Every size is in the units of the rectangle passed to Arrange.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOFilePickerOverlayPlacement

        ''' <summary>
        ''' Negative margins count as zero.
        ''' </summary>
        Public Property MarginLeft As Single = 28.0F
        Public Property MarginTop As Single = 18.0F
        Public Property MarginRight As Single = 28.0F
        Public Property MarginBottom As Single = 18.0F

        Public Property MinWidth As Single = 460.0F
        Public Property MinHeight As Single = 560.0F
        Public Property MaxWidth As Single = 700.0F
        Public Property MaxHeight As Single = 900.0F

        ''' <summary>
        ''' Fractions of the area left after margins, clamped to 0..1 before use.
        ''' </summary>
        Public Property WidthRatio As Single = 0.58F
        Public Property HeightRatio As Single = 0.9F

        ''' <summary>
        ''' Width divided by height; values at or below 0.1, NaN or infinite fall back to 0.76.
        ''' </summary>
        Public Property PreferredAspectRatio As Single = 0.76F
        Public Property CenterWithinAvailableBounds As Boolean = True

        ''' <summary>
        ''' For (0, 0, 1600, 1000): the area after margins is 1544 by 964, height 964 × 0.9 = 867.6,
        ''' width 867.6 × 0.76 = 659.376 under the 700 cap, centered at (470.312, 66.2, 1129.688,
        ''' 933.8).
        ''' </summary>
        Public Function Arrange(availableBounds As SKRect) As SKRect
            If Not IsValidRect(availableBounds) Then Return SKRect.Empty

            Dim arrangeBounds As SKRect = ApplyMargins(availableBounds)

            If Not IsValidRect(arrangeBounds) Then Return SKRect.Empty

            Dim aspect As Single = NormalizeAspectRatio(PreferredAspectRatio)

            Dim targetHeight As Single = arrangeBounds.Height * Clamp01(HeightRatio)
            targetHeight = Math.Min(targetHeight, MaxHeight)
            targetHeight = Math.Max(targetHeight, MinHeight)

            Dim targetWidth As Single = targetHeight * aspect

            Dim maxAllowedWidth As Single = Math.Min(arrangeBounds.Width * Clamp01(WidthRatio), MaxWidth)

            ' When the width fraction leaves less than MinWidth, the cap rises to MinWidth or the
            ' full width, whichever is smaller.
            If maxAllowedWidth < MinWidth Then
                maxAllowedWidth = Math.Min(arrangeBounds.Width, MinWidth)
            End If

            If targetWidth > maxAllowedWidth Then
                targetWidth = maxAllowedWidth
                targetHeight = targetWidth / aspect
            End If

            ' For (0, 0, 600, 500): the area is 544 by 464, height rises to 560, width 425.6 rises
            ' to 460 and height becomes 605.26.
            If targetWidth < MinWidth Then
                targetWidth = Math.Min(MinWidth, arrangeBounds.Width)
                targetHeight = targetWidth / aspect
            End If

            If targetHeight < MinHeight Then
                targetHeight = Math.Min(MinHeight, arrangeBounds.Height)
                targetWidth = targetHeight * aspect
            End If

            ' These two fits run last so the minimums give way to space; continuing the example,
            ' height 605.26 drops to 464 and width to 352.64. The height fit only shrinks the
            ' width further, so the result always ends inside the area.
            If targetWidth > arrangeBounds.Width Then
                targetWidth = arrangeBounds.Width
                targetHeight = targetWidth / aspect
            End If

            If targetHeight > arrangeBounds.Height Then
                targetHeight = arrangeBounds.Height
                targetWidth = targetHeight * aspect
            End If

            ' Reached when a ratio is zero or the area is too thin, leaving no usable size.
            If targetWidth <= 0.0F OrElse targetHeight <= 0.0F Then Return SKRect.Empty

            Dim left As Single
            Dim top As Single

            If CenterWithinAvailableBounds Then
                left = arrangeBounds.Left + (arrangeBounds.Width - targetWidth) * 0.5F
                top = arrangeBounds.Top + (arrangeBounds.Height - targetHeight) * 0.5F
            Else
                ' Not centered: the rectangle sits at the top-left corner of the area inside the
                ' margins.
                left = arrangeBounds.Left
                top = arrangeBounds.Top
            End If

            Return New SKRect(left, top, left + targetWidth, top + targetHeight)
        End Function

        ''' <summary>
        ''' Large margins can leave an inverted rectangle, which Arrange then rejects through
        ''' IsValidRect.
        ''' </summary>
        Private Function ApplyMargins(bounds As SKRect) As SKRect
            Dim leftMargin As Single = Math.Max(0.0F, MarginLeft)
            Dim topMargin As Single = Math.Max(0.0F, MarginTop)
            Dim rightMargin As Single = Math.Max(0.0F, MarginRight)
            Dim bottomMargin As Single = Math.Max(0.0F, MarginBottom)

            Return New SKRect(
            bounds.Left + leftMargin,
            bounds.Top + topMargin,
            bounds.Right - rightMargin,
            bounds.Bottom - bottomMargin
        )
        End Function

        Private Shared Function NormalizeAspectRatio(value As Single) As Single
            If value <= 0.1F OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.76F
            Return value
        End Function

        Private Shared Function Clamp01(value As Single) As Single
            If value < 0.0F Then Return 0.0F
            If value > 1.0F Then Return 1.0F
            Return value
        End Function

        ''' <summary>
        ''' Requires strictly positive width and height as well as a non-empty rect.
        ''' </summary>
        Private Shared Function IsValidRect(rect As SKRect) As Boolean
            Return Not rect.IsEmpty AndAlso rect.Width > 0.0F AndAlso rect.Height > 0.0F
        End Function

    End Class

End Namespace
