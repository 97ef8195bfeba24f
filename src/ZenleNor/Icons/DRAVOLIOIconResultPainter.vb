' Paints icon results into a layout rectangle with SkiaSharp; every member is Shared and the only
' state is one sampling setting. Draw first shrinks the bounds to a centred square, then takes one
' of three paths. Thumbnails fill the square with a centre crop clipped to rounded corners. Other
' images are scaled to fit inside the square, keeping their aspect ratio. Results without an image
' are drawn as built-in vector icons in an aspect-fitted sub-rectangle. Opacity becomes paint
' alpha, and DPI scales the thumbnail corner radius and goes to the icon painter.
Option Strict On
Option Explicit On

Imports ZenleNor
Imports SkiaSharp

Namespace ZenleNor.Icons

    ''' <summary>
    ''' Draws DRAVOLIOIconResult instances using component-level visual constraints.
    '''
    ''' Important:
    ''' - External icon images are square icon slots.
    ''' - Shell thumbnails are square preview slots and cover/clip correctly.
    ''' - DRAVOLIO-owned system icons keep their designed aspect ratio.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOIconResultPainter

        ''' <summary>
        ''' A single Mitchell cubic sampling value reused by both image paths.
        ''' </summary>
        Private Shared ReadOnly _imageSampling As New SKSamplingOptions(SKCubicResampler.Mitchell)

        Private Sub New()
        End Sub

        Friend Shared Sub Draw(canvas As SKCanvas,
                               result As DRAVOLIOIconResult,
                               bounds As SKRect,
                               dpi As Single,
                               Optional opacity As Single = 1.0F)

            If canvas Is Nothing OrElse result Is Nothing Then
                Return
            End If

            If Not result.HasIcon Then Return
            ' Bounds of one unit or less in either direction draw nothing.
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            ' For bounds 0,0,100,40 the side is 40, giving 30,0,70,40.
            Dim drawBounds As SKRect = FitSquare(bounds)

            ' An SKImage takes precedence, so a result that also has a built-in kind is drawn from
            ' its image.
            If result.HasSkImage AndAlso result.Image IsNot Nothing Then
                If result.ImageRole = DRAVOLIOIconImageRole.Thumbnail Then
                    DrawThumbnailImage(canvas, result.Image, drawBounds, dpi, opacity)
                Else
                    DrawIconImage(canvas, result.Image, drawBounds, opacity)
                End If
                Return
            End If

            If result.HasDravolioIcon Then
                DrawDravolioIcon(canvas, result.IconKind, drawBounds, dpi, opacity)
            End If

        End Sub

        ''' <summary>
        ''' The square is narrowed again by FitAspectRect using the kind's aspect and fill ratios.
        ''' Example: a 40×40 folder slot gives 37.6 wide (0.94 × 40) and 37.6 / 1.34 ≈ 28.06 high,
        ''' centred. Colour and palette come from the kind; opacity affects only the base colour's
        ''' alpha.
        ''' </summary>
        Friend Shared Sub DrawDravolioIcon(canvas As SKCanvas,
                                      kind As DRAVOLIOIconKind,
                                      bounds As SKRect,
                                      dpi As Single,
                                      Optional opacity As Single = 1.0F)

            If canvas Is Nothing Then Return
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            Dim safeDpi As Single = ResolveSafeDpi(dpi)
            Dim palette As DRAVOLIOIconPalette = ResolveIconPalette(kind)

            Dim drawBounds As SKRect =
                FitAspectRect(
                    FitSquare(bounds),
                    ResolveDravolioIconAspectRatio(kind),
                    ResolveDravolioIconFillRatio(kind)
                )

            DRAVOLIOIconPainter.Draw(
                New DRAVOLIOIconDrawContext(
                    canvas,
                    drawBounds,
                    safeDpi,
                    New SKColor(124, 137, 160, ResolveAlpha(opacity)),
                    DRAVOLIOIconStyle.Colored,
                    palette),
                kind
            )

        End Sub

        ''' <summary>
        ''' Entry point for a raw image with no result object; it uses the same fit-inside path that
        ''' Draw uses for non-thumbnail images.
        ''' </summary>
        Friend Shared Sub DrawImage(canvas As SKCanvas,
                                    image As SKImage,
                                    bounds As SKRect,
                                    Optional opacity As Single = 1.0F)

            DrawIconImage(canvas, image, FitSquare(bounds), opacity)

        End Sub

        ''' <summary>
        ''' Entry point for a raw image drawn as a cropped, rounded thumbnail, as Draw does for the
        ''' Thumbnail role.
        ''' </summary>
        Friend Shared Sub DrawThumbnail(canvas As SKCanvas,
                                        image As SKImage,
                                        bounds As SKRect,
                                        dpi As Single,
                                        Optional opacity As Single = 1.0F)

            DrawThumbnailImage(canvas, image, FitSquare(bounds), dpi, opacity)

        End Sub

        ''' <summary>
        ''' The whole image stays visible and empty bands may remain. Example: 64×32 into a 40×40
        ''' square scales by min(0.625, 1.25) = 0.625, giving 40×20 centred vertically.
        ''' </summary>
        Private Shared Sub DrawIconImage(canvas As SKCanvas,
                                         image As SKImage,
                                         bounds As SKRect,
                                         opacity As Single)

            If canvas Is Nothing OrElse image Is Nothing Then Return
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return
            If image.Width <= 0 OrElse image.Height <= 0 Then Return

            Dim sourceRect As New SKRect(0.0F, 0.0F, CSng(image.Width), CSng(image.Height))
            Dim destinationRect As SKRect = FitRect(sourceRect, bounds)

            Using paint As SKPaint = CreateImagePaint(opacity)
                canvas.DrawImage(
                    image,
                    sourceRect,
                    destinationRect,
                    _imageSampling,
                    paint)
            End Using

        End Sub

        Private Shared Sub DrawThumbnailImage(canvas As SKCanvas,
                                              image As SKImage,
                                              bounds As SKRect,
                                              dpi As Single,
                                              opacity As Single)

            If canvas Is Nothing OrElse image Is Nothing Then Return
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return
            If image.Width <= 0 OrElse image.Height <= 0 Then Return

            Dim safeDpi As Single = ResolveSafeDpi(dpi)
            ' Corner radius grows with DPI: 1.5 gives 6, and an invalid DPI falls back to 4.
            Dim radius As Single = 4.0F * safeDpi

            Dim sourceRect As New SKRect(0.0F, 0.0F, CSng(image.Width), CSng(image.Height))
            Dim destinationRect As SKRect = bounds

            ' Save and the Restore in Finally keep the rounded clip from affecting later drawing,
            ' even if a draw call throws.
            canvas.Save()

            Try
                Using clipPath As New SKPath()
                    clipPath.AddRoundRect(destinationRect, radius, radius, SKPathDirection.Clockwise)
                    ' The last argument turns on antialiasing, so the rounded edges are smoothed.
                    canvas.ClipPath(clipPath, SKClipOperation.Intersect, True)

                    ' Crops the source to the destination's aspect, so the image fills the square
                    ' with no bands and its centre is kept.
                    Dim coverSource As SKRect =
                        CoverSourceRect(sourceRect, destinationRect)

                    Using paint As SKPaint = CreateImagePaint(opacity)
                        canvas.DrawImage(
                            image,
                            coverSource,
                            destinationRect,
                            _imageSampling,
                            paint)
                    End Using
                End Using
            Finally
                canvas.Restore()
            End Try

        End Sub

        ''' <summary>
        ''' Drive, the three folder kinds, and a file palette for every other kind.
        ''' </summary>
        Private Shared Function ResolveIconPalette(kind As DRAVOLIOIconKind) As DRAVOLIOIconPalette

            Select Case kind
                Case DRAVOLIOIconKind.Drive
                    Return DRAVOLIOIconPalette.DriveDefault()

                Case DRAVOLIOIconKind.Folder,
                     DRAVOLIOIconKind.NewFolder,
                     DRAVOLIOIconKind.OpenFolder
                    Return DRAVOLIOIconPalette.FolderDefault()

                Case Else
                    Return DRAVOLIOIconPalette.FileDefault()
            End Select

        End Function

        ''' <summary>
        ''' Width-to-height ratio of the drawn shape. Folders and drives are wider than tall; every
        ''' other kind is square.
        ''' </summary>
        Private Shared Function ResolveDravolioIconAspectRatio(kind As DRAVOLIOIconKind) As Single

            Select Case kind
                Case DRAVOLIOIconKind.Folder,
                     DRAVOLIOIconKind.NewFolder,
                     DRAVOLIOIconKind.OpenFolder
                    Return 1.34F

                Case DRAVOLIOIconKind.Drive
                    Return 1.42F

                Case Else
                    Return 1.0F
            End Select

        End Function

        ''' <summary>
        ''' Fraction of the square the shape may use, leaving a small margin around it.
        ''' </summary>
        Private Shared Function ResolveDravolioIconFillRatio(kind As DRAVOLIOIconKind) As Single

            Select Case kind
                Case DRAVOLIOIconKind.Folder,
                     DRAVOLIOIconKind.NewFolder,
                     DRAVOLIOIconKind.OpenFolder
                    Return 0.94F

                Case DRAVOLIOIconKind.Drive
                    Return 0.92F

                Case Else
                    Return 0.9F
            End Select

        End Function

        ''' <summary>
        ''' The RGB is white and the alpha carries the opacity applied to the image.
        ''' </summary>
        Private Shared Function CreateImagePaint(opacity As Single) As SKPaint

            Return New SKPaint With
                   {
                       .IsAntialias = True,
                       .Color = New SKColor(255, 255, 255, ResolveAlpha(opacity))
                   }

        End Function

        ''' <summary>
        ''' Empty or negative bounds are returned unchanged, so callers' size checks decide whether
        ''' anything draws.
        ''' </summary>
        Private Shared Function FitSquare(bounds As SKRect) As SKRect

            If bounds.Width <= 0.0F OrElse bounds.Height <= 0.0F Then
                Return bounds
            End If

            Dim side As Single = Math.Min(bounds.Width, bounds.Height)

            If side <= 0.0F Then
                Return bounds
            End If

            Return New SKRect(
                bounds.MidX - (side * 0.5F),
                bounds.MidY - (side * 0.5F),
                bounds.MidX + (side * 0.5F),
                bounds.MidY + (side * 0.5F))

        End Function

        ''' <summary>
        ''' Tries the full available width first and shrinks to the available height if that is too
        ''' tall. Example: a drive in 40×40 with fill 0.92 gives 36.8 wide and 36.8 / 1.42 ≈ 25.92
        ''' high. An aspect of 0.5 gives 36 × 72, which is clamped to 18 × 36.
        ''' </summary>
        Private Shared Function FitAspectRect(bounds As SKRect,
                                              aspectRatio As Single,
                                              fillRatio As Single) As SKRect

            If bounds.Width <= 0.0F OrElse bounds.Height <= 0.0F Then
                Return bounds
            End If

            ' A zero, negative, NaN or infinite aspect falls back to a square shape.
            If aspectRatio <= 0.0F OrElse
               Single.IsNaN(aspectRatio) OrElse
               Single.IsInfinity(aspectRatio) Then
                aspectRatio = 1.0F
            End If

            fillRatio = Clamp01(fillRatio)
            ' A fill ratio of zero or below becomes 1, the whole bounds, rather than an empty
            ' rectangle.
            If fillRatio <= 0.0F Then fillRatio = 1.0F

            Dim availableWidth As Single = bounds.Width * fillRatio
            Dim availableHeight As Single = bounds.Height * fillRatio

            Dim drawWidth As Single = availableWidth
            Dim drawHeight As Single = drawWidth / aspectRatio

            If drawHeight > availableHeight Then
                drawHeight = availableHeight
                drawWidth = drawHeight * aspectRatio
            End If

            Return New SKRect(
                bounds.MidX - (drawWidth * 0.5F),
                bounds.MidY - (drawHeight * 0.5F),
                bounds.MidX + (drawWidth * 0.5F),
                bounds.MidY + (drawHeight * 0.5F))

        End Function

        ''' <summary>
        ''' Scales by the smaller of the two ratios, so the source fits entirely inside dst, centred
        ''' on dst.
        ''' </summary>
        Private Shared Function FitRect(src As SKRect, dst As SKRect) As SKRect

            If src.Width <= 0.0F OrElse src.Height <= 0.0F Then Return dst
            If dst.Width <= 0.0F OrElse dst.Height <= 0.0F Then Return dst

            Dim scale As Single = Math.Min(dst.Width / src.Width, dst.Height / src.Height)
            Dim width As Single = src.Width * scale
            Dim height As Single = src.Height * scale

            Return New SKRect(
                dst.MidX - (width * 0.5F),
                dst.MidY - (height * 0.5F),
                dst.MidX + (width * 0.5F),
                dst.MidY + (height * 0.5F))

        End Function

        ''' <summary>
        ''' Returns the centred part of src that has dst's aspect. Example: 200×100 into a square
        ''' gives a crop width of 100, left 50, so 50..150 × 0..100. A 100×200 source gives a crop
        ''' height of 100, so 0..100 × 50..150.
        ''' </summary>
        Private Shared Function CoverSourceRect(src As SKRect, dst As SKRect) As SKRect

            If src.Width <= 0.0F OrElse src.Height <= 0.0F Then Return src
            If dst.Width <= 0.0F OrElse dst.Height <= 0.0F Then Return src

            Dim srcAspect As Single = src.Width / src.Height
            Dim dstAspect As Single = dst.Width / dst.Height

            If srcAspect > dstAspect Then
                Dim cropWidth As Single = src.Height * dstAspect
                Dim left As Single = src.MidX - (cropWidth * 0.5F)

                Return New SKRect(left, src.Top, left + cropWidth, src.Bottom)
            End If

            Dim cropHeight As Single = src.Width / dstAspect
            Dim top As Single = src.MidY - (cropHeight * 0.5F)

            Return New SKRect(src.Left, top, src.Right, top + cropHeight)

        End Function

        ''' <summary>
        ''' Non-positive, NaN or infinite values fall back to 1.
        ''' </summary>
        Private Shared Function ResolveSafeDpi(dpi As Single) As Single

            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
                Return 1.0F
            End If

            Return dpi

        End Function

        ''' <summary>
        ''' NaN and both infinities map to 1, not 0, so an invalid opacity draws fully opaque.
        ''' </summary>
        Private Shared Function Clamp01(value As Single) As Single

            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 1.0F
            End If

            If value < 0.0F Then Return 0.0F
            If value > 1.0F Then Return 1.0F

            Return value

        End Function

        ''' <summary>
        ''' CInt rounds to nearest with ties to even, so opacity 0.5 gives 127.5 and then 128, and 1
        ''' gives 255.
        ''' </summary>
        Private Shared Function ResolveAlpha(opacity As Single) As Byte

            Dim safeOpacity As Single = Clamp01(opacity)

            Return CByte(
                Math.Max(
                    0,
                    Math.Min(
                        255,
                        CInt(safeOpacity * 255.0F))))

        End Function

    End Class

End Namespace
