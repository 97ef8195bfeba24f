' Supplies the value rules, surface material lookups and SkiaSharp drawing used by the image
' viewer's media buttons. The value policies clamp text, rotation, zoom and export quality, and
' map export formats to SkiaSharp encodings. The surface policy reads material keys and strength
' levels for each region from a registered slot profile, and falls back to fixed keys when the
' profile has no usable entry. DRAVOLIOMediaButtonRenderer draws a button by snapping its rect,
' resolving its radius and palette, and painting the surface. It then passes the same snapped rect
' to the content painter, which draws a glyph through the glyph painter and, for tile buttons, a
' fitted label. The hit tester maps a pixel point back to the action id of a button.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports ZenleNor.General
Imports ZenleNor.Localization
Imports ZenleNor.Rendering
Imports SkiaSharp

Namespace ZenleNor.Components

    ''' <summary>
    ''' Static-only holder for the viewer's value normalisation. The private constructor keeps it
    ''' from being instantiated.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOImageViewerVisualPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Null and whitespace-only input both take the fallback. The fallback is not trimmed, but
        ''' it is cut to 220 characters like any other text. When both arguments are Nothing, the
        ''' result is an empty string.
        ''' </summary>
        Friend Shared Function NormalizeText(value As String, fallback As String) As String
            Dim text As String = If(value, String.Empty).Trim()
            If text.Length = 0 Then text = If(fallback, String.Empty)
            ' The 220-character cap applies after the fallback is chosen, so an overlong fallback
            ' is shortened too.
            If text.Length > 220 Then text = text.Substring(0, 220)
            Return text
        End Function

        ''' <summary>
        ''' Snaps any angle to the nearest quarter turn in the range 0..270. For example, -450 Mod
        ''' 360 gives -90, which the next line lifts to 270. Then 270 / 90 = 3.0, and the result
        ''' stays 270.
        ''' </summary>
        Friend Shared Function NormalizeRotation(degrees As Integer) As Integer
            Dim result As Integer = degrees Mod 360
            ' VB Mod keeps the sign of the dividend, so negative angles need this shift to land in
            ' 0..359 before rounding.
            If result < 0 Then result += 360
            ' Ties round away from zero, so 45 becomes 90 (45 / 90 = 0.5, rounded to 1) and 135
            ' becomes 180 (1.5 rounded to 2).
            result = CInt(Math.Round(result / 90.0R, MidpointRounding.AwayFromZero)) * 90
            ' Rounding can reach 360, as with 315 (3.5 rounded to 4, times 90), and this Mod folds
            ' that back to 0.
            result = result Mod 360
            If result < 0 Then result += 360
            Return result
        End Function

        ''' <summary>
        ''' Clamps a zoom factor between bounds that combine the caller's limits with the viewer
        ''' tokens. The lower bound is the larger of MinUsefulScale and minimum. The upper bound is
        ''' the smaller of maximum and MaxZoom, but never below the lower bound. If the caller
        ''' passes a maximum below the effective minimum, every input returns the lower bound.
        ''' </summary>
        Friend Shared Function NormalizeZoom(value As Single, minimum As Single, maximum As Single) As Single
            ' NaN or infinite input is treated as 1.0 and then clamped like any other value, so
            ' the caller never gets a non-finite zoom.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then value = 1.0F
            Dim low As Single = Math.Max(ZenleNor.Values.ImageViewerTokens.MinUsefulScale, minimum)
            ' The outer Math.Max keeps high at or above low, so the clamp on the next line cannot
            ' be given an inverted range.
            Dim high As Single = Math.Max(low, Math.Min(maximum, ZenleNor.Values.ImageViewerTokens.MaxZoom))
            Return Math.Max(low, Math.Min(high, value))
        End Function

        ''' <summary>
        ''' Clamps the encoder quality to 1..100. For example, 0 becomes 1 and 150 becomes 100.
        ''' </summary>
        Friend Shared Function NormalizeExportQuality(value As Integer) As Integer
            If value < 1 Then Return 1
            If value > 100 Then Return 100
            Return value
        End Function

        ''' <summary>
        ''' Only Jpeg and Webp have their own branches. Png, and any value not named in the Select,
        ''' including undefined enum values, encode as PNG.
        ''' </summary>
        Friend Shared Function MapExportFormat(value As DRAVOLIOImageExportFormat) As SKEncodedImageFormat
            Select Case value
                Case DRAVOLIOImageExportFormat.Jpeg
                    Return SKEncodedImageFormat.Jpeg
                Case DRAVOLIOImageExportFormat.Webp
                    Return SKEncodedImageFormat.Webp
                Case Else
                    Return SKEncodedImageFormat.Png
            End Select
        End Function

        ''' <summary>
        ''' Reads the right-to-left flag from the current localization on every call, so the answer
        ''' follows the culture in effect at the moment of the call.
        ''' </summary>
        Friend Shared Function ResolveRightToLeft() As Boolean
            Return DRAVOLIOLocalization.IsCurrentRightToLeft()
        End Function

        ''' <summary>
        ''' This and the following capability flags are constants that each return True
        ''' unconditionally. Any caller that branches on them always takes the True path.
        ''' </summary>
        Friend Shared ReadOnly Property HasDedicatedImageSurface As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasDRAVOLIOOwnedSurfaceMaterials As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoParallelImageServicePath As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoRunnerOrBackgroundJobPath As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function

        Friend Shared Function HasPremiumDashboardComposition() As Boolean
            Return True
        End Function

    End Class

    ''' <summary>
    ''' Resolves surface material keys and strength levels for the viewer's regions. Each lookup
    ''' checks the registered profile first and then a fixed fallback.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOImageViewerSurfacePolicy
        ''' <summary>
        ''' Profile id used by the parameterless CreateComposition and by every strength resolver.
        ''' Only the CreateComposition overload that takes a profile id can use another profile.
        ''' </summary>
        Friend Const DefaultProfileId As String = "surface.material-profile.media-surface"

        Private Sub New()
        End Sub

        Friend Shared Function CreateComposition() As DRAVOLIOComponentSurfaceMaterialComposition
            Return CreateComposition(DefaultProfileId)
        End Function

        ''' <summary>
        ''' Builds one authored-material entry for each of Root, Toolbar, Viewport, Footer and
        ''' Overlay, in that order. Floating gets no entry here. For each region, the profile's
        ''' non-blank MaterialKey wins; otherwise the region's fixed fallback key is used. The
        ''' profile is looked up again for each of the five regions.
        ''' </summary>
        Friend Shared Function CreateComposition(profileId As String) As DRAVOLIOComponentSurfaceMaterialComposition
            Return DRAVOLIOComponentSurfaceMaterialComposition.Create() _
                .UseAuthoredMaterial(DRAVOLIOComponentSurfaceRegion.Root, ResolveMaterialKey(profileId, DRAVOLIOComponentSurfaceRegion.Root, ResolveFallbackMaterialKey(DRAVOLIOComponentSurfaceRegion.Root))) _
                .UseAuthoredMaterial(DRAVOLIOComponentSurfaceRegion.Toolbar, ResolveMaterialKey(profileId, DRAVOLIOComponentSurfaceRegion.Toolbar, ResolveFallbackMaterialKey(DRAVOLIOComponentSurfaceRegion.Toolbar))) _
                .UseAuthoredMaterial(DRAVOLIOComponentSurfaceRegion.Viewport, ResolveMaterialKey(profileId, DRAVOLIOComponentSurfaceRegion.Viewport, ResolveFallbackMaterialKey(DRAVOLIOComponentSurfaceRegion.Viewport))) _
                .UseAuthoredMaterial(DRAVOLIOComponentSurfaceRegion.Footer, ResolveMaterialKey(profileId, DRAVOLIOComponentSurfaceRegion.Footer, ResolveFallbackMaterialKey(DRAVOLIOComponentSurfaceRegion.Footer))) _
                .UseAuthoredMaterial(DRAVOLIOComponentSurfaceRegion.Overlay, ResolveMaterialKey(profileId, DRAVOLIOComponentSurfaceRegion.Overlay, ResolveFallbackMaterialKey(DRAVOLIOComponentSurfaceRegion.Overlay)))
        End Function

        ''' <summary>
        ''' Uses the same default profile as the parameterless CreateComposition, and falls back to
        ''' the platform-default key, which is what ResolveFallbackMaterialKey gives for Root.
        ''' </summary>
        Friend Shared Function ResolveRootMaterialKey() As String
            Return ResolveMaterialKey(DefaultProfileId, DRAVOLIOComponentSurfaceRegion.Root, "surface.material.platform-default")
        End Function

        ''' <summary>
        ''' Fixed keys used when the profile has no assignment for a region. Overlay and Floating
        ''' share the toolbar-glass key. Root and undefined region values get the platform default,
        ''' because NormalizeRegion maps undefined values to Root first.
        ''' </summary>
        Friend Shared Function ResolveFallbackMaterialKey(region As DRAVOLIOComponentSurfaceRegion) As String
            Select Case NormalizeRegion(region)
                Case DRAVOLIOComponentSurfaceRegion.Toolbar
                    Return "surface.material.media-command-rail"
                Case DRAVOLIOComponentSurfaceRegion.Viewport
                    Return "surface.material.frosted-glass"
                Case DRAVOLIOComponentSurfaceRegion.Footer
                    Return "surface.material.media-footer-chrome"
                Case DRAVOLIOComponentSurfaceRegion.Overlay, DRAVOLIOComponentSurfaceRegion.Floating
                    Return "surface.material.media-toolbar-glass"
                Case Else
                    Return "surface.material.platform-default"
            End Select
        End Function

        ''' <summary>
        ''' A matching profile assignment supplies its SurfaceStrengthLevel as is, without clamping.
        ''' Only the fallback is clamped to 1..6, so a fallback of 9 yields 6 and 0 yields 1.
        ''' </summary>
        Friend Shared Function ResolveSurfaceStrengthLevel(region As DRAVOLIOComponentSurfaceRegion, fallbackLevel As Integer) As Integer
            Dim assignment As DRAVOLIOSurfaceMaterialSlotAssignment = ResolveAssignment(DefaultProfileId, NormalizeRegion(region))
            If assignment IsNot Nothing Then Return assignment.SurfaceStrengthLevel
            Return ClampStrength(fallbackLevel)
        End Function

        ''' <summary>
        ''' A profile assignment wins. Otherwise a fallback that is a defined
        ''' DRAVOLIOSurfaceFrameStrength member is returned, and any other cast integer becomes
        ''' Level3.
        ''' </summary>
        Friend Shared Function ResolveFrameStrength(region As DRAVOLIOComponentSurfaceRegion, fallbackStrength As DRAVOLIOSurfaceFrameStrength) As DRAVOLIOSurfaceFrameStrength
            Dim assignment As DRAVOLIOSurfaceMaterialSlotAssignment = ResolveAssignment(DefaultProfileId, NormalizeRegion(region))
            If assignment IsNot Nothing Then Return assignment.FrameStrength
            If [Enum].IsDefined(GetType(DRAVOLIOSurfaceFrameStrength), fallbackStrength) Then Return fallbackStrength
            Return DRAVOLIOSurfaceFrameStrength.Level3
        End Function

        ''' <summary>
        ''' Clamps the fallback to 1..6 without consulting the profile. The region argument does not
        ''' affect the result.
        ''' </summary>
        Friend Shared Function ResolveBorderStrengthLevel(region As DRAVOLIOComponentSurfaceRegion, fallbackLevel As Integer) As Integer
            Return ClampStrength(fallbackLevel)
        End Function

        ''' <summary>
        ''' A found assignment whose MaterialKey is null, empty or whitespace is treated as absent.
        ''' The given fallback is trimmed, and if it is blank too, the platform-default key is
        ''' returned, so the result is never empty.
        ''' </summary>
        Private Shared Function ResolveMaterialKey(profileId As String, region As DRAVOLIOComponentSurfaceRegion, fallbackMaterialKey As String) As String
            Dim assignment As DRAVOLIOSurfaceMaterialSlotAssignment = ResolveAssignment(profileId, NormalizeRegion(region))
            If assignment IsNot Nothing Then
                If Not String.IsNullOrWhiteSpace(assignment.MaterialKey) Then Return assignment.MaterialKey
            End If
            Dim fallback As String = If(fallbackMaterialKey, String.Empty).Trim()
            If fallback.Length = 0 Then Return "surface.material.platform-default"
            Return fallback
        End Function

        ''' <summary>
        ''' Returns Nothing when the registry has no profile for the id, or when no assignment
        ''' targets the region's slot. Null entries in the assignment list are skipped, and the
        ''' first assignment with a matching slot wins when several share a slot.
        ''' </summary>
        Private Shared Function ResolveAssignment(profileId As String, region As DRAVOLIOComponentSurfaceRegion) As DRAVOLIOSurfaceMaterialSlotAssignment
            Dim profile As DRAVOLIOSurfaceMaterialSlotProfile = DRAVOLIOSurfaceMaterialSlotProfileRegistry.Resolve(profileId)
            If profile Is Nothing Then Return Nothing
            Dim slot As DRAVOLIOSurfaceSlot = ToSurfaceSlot(region)
            For Each assignment As DRAVOLIOSurfaceMaterialSlotAssignment In profile.Assignments()
                If assignment IsNot Nothing AndAlso assignment.Slot = slot Then Return assignment
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Maps each component region to the profile slot of the same name. Root and undefined
        ''' values map to the Root slot.
        ''' </summary>
        Private Shared Function ToSurfaceSlot(region As DRAVOLIOComponentSurfaceRegion) As DRAVOLIOSurfaceSlot
            Select Case NormalizeRegion(region)
                Case DRAVOLIOComponentSurfaceRegion.Toolbar
                    Return DRAVOLIOSurfaceSlot.Toolbar
                Case DRAVOLIOComponentSurfaceRegion.Viewport
                    Return DRAVOLIOSurfaceSlot.Viewport
                Case DRAVOLIOComponentSurfaceRegion.Footer
                    Return DRAVOLIOSurfaceSlot.Footer
                Case DRAVOLIOComponentSurfaceRegion.Overlay
                    Return DRAVOLIOSurfaceSlot.Overlay
                Case DRAVOLIOComponentSurfaceRegion.Floating
                    Return DRAVOLIOSurfaceSlot.Floating
                Case Else
                    Return DRAVOLIOSurfaceSlot.Root
            End Select
        End Function

        ''' <summary>
        ''' Guards the lookups against integers cast to the enum that name no member. These fall
        ''' back to Root, so they still resolve to a Root assignment or key instead of missing.
        ''' </summary>
        Private Shared Function NormalizeRegion(value As DRAVOLIOComponentSurfaceRegion) As DRAVOLIOComponentSurfaceRegion
            If [Enum].IsDefined(GetType(DRAVOLIOComponentSurfaceRegion), value) Then Return value
            Return DRAVOLIOComponentSurfaceRegion.Root
        End Function

        ''' <summary>
        ''' Strength levels are kept within 1..6.
        ''' </summary>
        Private Shared Function ClampStrength(value As Integer) As Integer
            If value < 1 Then Return 1
            If value > 6 Then Return 6
            Return value
        End Function

    End Class

    ''' <summary>
    ''' Draws the inside of a media button, meaning its glyph and, for tile buttons, its label, over
    ''' a surface that has already been painted.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMediaButtonContentPainter
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns without drawing when canvas or ctx is Nothing. The button's Compact flag selects
        ''' between a glyph-only layout and a tile layout with a glyph above a label. contentOffsetY
        ''' shifts all content down, for example for the pressed state.
        ''' </summary>
        Friend Shared Sub Draw(
            canvas As SKCanvas,
            ctx As Theming.JalriRexContext,
            rect As SKRect,
            button As DRAVOLIOMediaButtonModel,
            dpi As Single,
            palette As DRAVOLIOMediaButtonPalette,
            contentOffsetY As Single)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If button.Compact Then
                DrawCompactContent(canvas, button, rect, dpi, palette, contentOffsetY)
            Else
                DrawTileContent(canvas, ctx, button, rect, dpi, palette, contentOffsetY)
            End If
        End Sub

        ''' <summary>
        ''' The glyph is a centred square capped at 22 DIP and at 58% of the rect height. For
        ''' example, at scale 1 with a 32 px tall rect, the size is min(22, 18.56) = 18.56 px.
        ''' </summary>
        Private Shared Sub DrawCompactContent(
            canvas As SKCanvas,
            button As DRAVOLIOMediaButtonModel,
            rect As SKRect,
            dpi As Single,
            palette As DRAVOLIOMediaButtonPalette,
            contentOffsetY As Single)
            Dim scale As Single = PixelSnap.SafeDpi(dpi)
            Dim iconSize As Single = Math.Min(22.0F * scale, rect.Height * 0.58F)
            Dim iconRect As SKRect = New SKRect(
                rect.MidX - iconSize * 0.5F,
                rect.MidY - iconSize * 0.5F + contentOffsetY,
                rect.MidX + iconSize * 0.5F,
                rect.MidY + iconSize * 0.5F + contentOffsetY)
            ' The shadow copy is drawn first, 0.55 DIP lower, and only when its colour has some
            ' alpha, so the main glyph on the next call paints over it.
            If palette.IconShadow.Alpha > 0 Then
                DRAVOLIOMediaButtonGlyphPainter.Draw(canvas, button.GlyphKind, DRAVOLIOMediaButtonLayoutResolver.OffsetRect(iconRect, 0.0F, 0.55F * scale), scale, palette.IconShadow)
            End If
            DRAVOLIOMediaButtonGlyphPainter.Draw(canvas, button.GlyphKind, iconRect, scale, palette.Icon)
        End Sub

        ''' <summary>
        ''' The vertical positions of the icon and label come from the content profile that the
        ''' layout resolver computes for this rect and scale. Its OpticalOffsetY is added to the
        ''' caller's offset, so both parts move together.
        ''' </summary>
        Private Shared Sub DrawTileContent(
            canvas As SKCanvas,
            ctx As Theming.JalriRexContext,
            button As DRAVOLIOMediaButtonModel,
            rect As SKRect,
            dpi As Single,
            palette As DRAVOLIOMediaButtonPalette,
            contentOffsetY As Single)
            Dim scale As Single = PixelSnap.SafeDpi(dpi)
            Dim profile As DRAVOLIOMediaButtonContentProfile = DRAVOLIOMediaButtonLayoutResolver.ResolveContentProfile(rect, scale)
            ' A single combined offset is applied to the icon and to the label, which keeps their
            ' spacing fixed when the button is pressed.
            Dim opticalOffset As Single = contentOffsetY + profile.OpticalOffsetY

            Dim iconRect As SKRect = New SKRect(
                rect.MidX - profile.IconSize * 0.5F,
                profile.IconTop + opticalOffset,
                rect.MidX + profile.IconSize * 0.5F,
                profile.IconTop + profile.IconSize + opticalOffset)
            ' Same shadow-then-glyph order as in the compact layout.
            If palette.IconShadow.Alpha > 0 Then
                DRAVOLIOMediaButtonGlyphPainter.Draw(canvas, button.GlyphKind, DRAVOLIOMediaButtonLayoutResolver.OffsetRect(iconRect, 0.0F, 0.55F * scale), scale, palette.IconShadow)
            End If
            DRAVOLIOMediaButtonGlyphPainter.Draw(canvas, button.GlyphKind, iconRect, scale, palette.Icon)

            ' The label spans the rect's width less the profile's side inset on each side. Its top
            ' and bottom come from the profile rows, shifted by the same optical offset as the
            ' icon.
            Dim labelRect As SKRect = New SKRect(
                rect.Left + profile.LabelSideInset,
                profile.LabelTop + opticalOffset,
                rect.Right - profile.LabelSideInset,
                profile.LabelBottom + opticalOffset)
            ' The label shadow is drawn only when its colour has alpha, offset 0.55 DIP down, and
            ' before the main label so that the main label sits on top.
            If palette.LabelShadow.Alpha > 0 Then
                DrawTileLabel(canvas, ctx, button.Text, DRAVOLIOMediaButtonLayoutResolver.OffsetRect(labelRect, 0.0F, 0.55F * scale), scale, palette.LabelShadow, profile.LabelTextSize)
            End If
            DrawTileLabel(canvas, ctx, button.Text, labelRect, scale, palette.Label, profile.LabelTextSize)
        End Sub

        ''' <summary>
        ''' Draws a single line of centred text. It shrinks the text to fit the width of bounds, but
        ''' never below a floor of 12.2 DIP. The paint comes from the context's Button text style,
        ''' and the Using block disposes it.
        ''' </summary>
        Private Shared Sub DrawTileLabel(
            canvas As SKCanvas,
            ctx As Theming.JalriRexContext,
            text As String,
            bounds As SKRect,
            dpi As Single,
            color As SKColor,
            requestedTextSize As Single)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse String.IsNullOrEmpty(text) Then Return
            ' Bounds of 1 px or less in either direction draw nothing.
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            Dim scale As Single = PixelSnap.SafeDpi(dpi)
            Using paint As SKPaint = ctx.Typography.CreatePaint(Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Button, color)
                If paint Is Nothing Then Return

                paint.IsAntialias = True
                paint.SubpixelText = True
                paint.LcdRenderText = True
                ' With Center alignment, the x passed to DrawText is the middle of the text, which
                ' is why bounds.MidX is used below.
                paint.TextAlign = SKTextAlign.Center
                paint.FakeBoldText = False
                paint.TextSize = requestedTextSize

                ' Measurement uses the requested size, so the fit ratio on the following lines is
                ' relative to that size.
                Dim measuredWidth As Single = paint.MeasureText(text)
                ' One DIP of the width is kept as slack. The Math.Max keeps the divisor at 1 or
                ' more even when bounds is only slightly wider than 1 px.
                Dim maximumWidth As Single = Math.Max(1.0F, bounds.Width - 1.0F * scale)
                If measuredWidth > maximumWidth Then
                    ' The size scales by the ratio of available to measured width. For example,
                    ' requested 14, measured 120 and available 100 at scale 1 give 14 × 100 / 120
                    ' ≈ 11.67. The 12.2 floor then raises this to 12.2, so the text can still be
                    ' wider than the bounds.
                    Dim fittedTextSize As Single = paint.TextSize * (maximumWidth / measuredWidth)
                    paint.TextSize = Math.Max(12.2F * scale, fittedTextSize)
                End If
                ' The vertical baseline is delegated to the typography service, which receives the
                ' fitted paint, so it sees the final text size.
                Dim baselineY As Single = ctx.Typography.BaselineY(bounds, paint)
                canvas.DrawText(text, bounds.MidX, baselineY, paint)
            End Using
        End Sub

    End Class

    ''' <summary>
    ''' Draws each media glyph as stroked lines and arcs placed by fractions of the target rect,
    ''' with minimum sizes given in DIP.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMediaButtonGlyphPainter
        Private Sub New()
        End Sub

        Friend Shared Sub Draw(canvas As SKCanvas, glyphKind As DRAVOLIOMediaButtonGlyphKind, rect As SKRect, dpi As Single, color As SKColor)
            ' Rects of 1 px or less in either dimension draw nothing. A glyph kind with no Case,
            ' such as an unlisted or undefined value, also draws nothing.
            If canvas Is Nothing OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

            Select Case glyphKind
                Case DRAVOLIOMediaButtonGlyphKind.ZoomIn
                    DrawZoomGlyph(canvas, rect, dpi, color, True)
                Case DRAVOLIOMediaButtonGlyphKind.ZoomOut
                    DrawZoomGlyph(canvas, rect, dpi, color, False)
                Case DRAVOLIOMediaButtonGlyphKind.Fit
                    DrawFitGlyph(canvas, rect, dpi, color)
                Case DRAVOLIOMediaButtonGlyphKind.Actual
                    DrawActualSizeGlyph(canvas, rect, dpi, color)
                Case DRAVOLIOMediaButtonGlyphKind.RotateLeft
                    DrawRotateGlyph(canvas, rect, dpi, color, False)
                Case DRAVOLIOMediaButtonGlyphKind.RotateRight
                    DrawRotateGlyph(canvas, rect, dpi, color, True)
                Case DRAVOLIOMediaButtonGlyphKind.Export
                    DrawExportGlyph(canvas, rect, dpi, color)
                Case DRAVOLIOMediaButtonGlyphKind.Reset
                    DrawResetGlyph(canvas, rect, dpi, color)
                Case DRAVOLIOMediaButtonGlyphKind.FlipHorizontal
                    DrawFlipGlyph(canvas, rect, dpi, color, False)
                Case DRAVOLIOMediaButtonGlyphKind.FlipVertical
                    DrawFlipGlyph(canvas, rect, dpi, color, True)
            End Select
        End Sub

        ''' <summary>
        ''' Builds a round-capped, round-joined stroke whose width is thicknessDip scaled by dpi,
        ''' with a minimum of 1.35 px. For example, the default 1.68 at scale 1 gives 1.68, and at
        ''' scale 0.5 it gives max(1.35, 0.84) = 1.35. The caller owns the returned paint and must
        ''' dispose it.
        ''' </summary>
        Private Shared Function CreateIconStroke(dpi As Single, color As SKColor, Optional thicknessDip As Single = 1.68F) As SKPaint
            Return New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.35F, thicknessDip * PixelSnap.SafeDpi(dpi)),
                .Color = color,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeJoin = SKStrokeJoin.Round
            }
        End Function

        ''' <summary>
        ''' Draws a magnifier: a lens circle, a diagonal handle and a minus bar. When plus is True
        ''' it also draws a vertical bar, making a plus sign.
        ''' </summary>
        Private Shared Sub DrawZoomGlyph(canvas As SKCanvas, rect As SKRect, dpi As Single, color As SKColor, plus As Boolean)
            Dim scale As Single = PixelSnap.SafeDpi(dpi)
            Using stroke As SKPaint = CreateIconStroke(scale, color, 1.68F)
                Dim lensCenterX As Single = rect.Left + rect.Width * 0.43F
                Dim lensCenterY As Single = rect.Top + rect.Height * 0.4F
                ' The radius is a quarter of the shorter side, so the lens stays circular in a
                ' non-square rect.
                Dim lensRadius As Single = Math.Min(rect.Width, rect.Height) * 0.25F
                canvas.DrawCircle(lensCenterX, lensCenterY, lensRadius, stroke)
                ' Moving 0.68 of the radius along both axes places the handle start close to the
                ' rim on the 45° diagonal, since the rim point there is at about 0.707 of the
                ' radius.
                Dim handleX As Single = lensCenterX + lensRadius * 0.68F
                Dim handleY As Single = lensCenterY + lensRadius * 0.68F
                canvas.DrawLine(handleX, handleY, rect.Right - rect.Width * 0.14F, rect.Bottom - rect.Height * 0.14F, stroke)
                ' The bar's half-length has a floor of 4.8 DIP. In a 20 px square at scale 1, the
                ' radius is 5 and 0.54 × 5 = 2.7, so the floor wins and the bar spans 9.6 of the
                ' lens's 10 px diameter.
                Dim crossSize As Single = Math.Max(4.8F * scale, lensRadius * 0.54F)
                canvas.DrawLine(lensCenterX - crossSize, lensCenterY, lensCenterX + crossSize, lensCenterY, stroke)
                If plus Then canvas.DrawLine(lensCenterX, lensCenterY - crossSize, lensCenterX, lensCenterY + crossSize, stroke)
            End Using
        End Sub

        ''' <summary>
        ''' Draws four L-shaped corner brackets. Both the inset and the arm length are taken from
        ''' the width and used on both axes, so the brackets assume a roughly square rect.
        ''' </summary>
        Private Shared Sub DrawFitGlyph(canvas As SKCanvas, rect As SKRect, dpi As Single, color As SKColor)
            Using stroke As SKPaint = CreateIconStroke(PixelSnap.SafeDpi(dpi), color)
                Dim inset As Single = rect.Width * 0.18F
                Dim bracket As Single = rect.Width * 0.205F
                Dim left As Single = rect.Left + inset
                Dim right As Single = rect.Right - inset
                Dim top As Single = rect.Top + inset
                Dim bottom As Single = rect.Bottom - inset
                canvas.DrawLine(left, top, left + bracket, top, stroke)
                canvas.DrawLine(left, top, left, top + bracket, stroke)
                canvas.DrawLine(right, top, right - bracket, top, stroke)
                canvas.DrawLine(right, top, right, top + bracket, stroke)
                canvas.DrawLine(left, bottom, left + bracket, bottom, stroke)
                canvas.DrawLine(left, bottom, left, bottom - bracket, stroke)
                canvas.DrawLine(right, bottom, right - bracket, bottom, stroke)
                canvas.DrawLine(right, bottom, right, bottom - bracket, stroke)
            End Using
        End Sub

        ''' <summary>
        ''' Draws a rounded frame with diagonal ticks at its top-left and bottom-right corners, with
        ''' the bold text "1:1" centred inside.
        ''' </summary>
        Private Shared Sub DrawActualSizeGlyph(canvas As SKCanvas, rect As SKRect, dpi As Single, color As SKColor)
            Dim scale As Single = PixelSnap.SafeDpi(dpi)
            Using stroke As SKPaint = CreateIconStroke(scale, color, 1.62F)
                Dim inset As Single = rect.Width * 0.18F
                Dim frame As SKRect = New SKRect(rect.Left + inset, rect.Top + inset, rect.Right - inset, rect.Bottom - inset)
                ' Corner radius and tick length each have a DIP floor, so they stay visible on
                ' small rects.
                Dim radius As Single = Math.Max(2.0F * scale, rect.Width * 0.06F)
                canvas.DrawRoundRect(frame, radius, radius, stroke)
                Dim cornerLength As Single = Math.Max(3.8F * scale, rect.Width * 0.12F)
                canvas.DrawLine(frame.Left, frame.Top + cornerLength, frame.Left + cornerLength, frame.Top, stroke)
                canvas.DrawLine(frame.Right - cornerLength, frame.Bottom, frame.Right, frame.Bottom - cornerLength, stroke)
                ' This text paint sets no typeface, so the label uses the paint's default font
                ' rather than the context typography used for button labels.
                Using textPaint As SKPaint = New SKPaint() With {
                    .IsAntialias = True,
                    .SubpixelText = True,
                    .TextAlign = SKTextAlign.Center,
                    .TextSize = Math.Max(8.0F * scale, rect.Height * 0.23F),
                    .Color = color,
                    .FakeBoldText = True
                }
                    Dim metrics As SKFontMetrics = textPaint.FontMetrics
                    ' In Skia, Ascent is negative and Descent positive, so subtracting their
                    ' average centres the text box on frame.MidY. For example, an ascent of -10
                    ' and a descent of 3 place the baseline 3.5 px below MidY.
                    Dim baseline As Single = frame.MidY - (metrics.Ascent + metrics.Descent) * 0.5F
                    canvas.DrawText("1:1", frame.MidX, baseline, textPaint)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Draws an open arc with a two-line arrowhead. The two directions mirror each other about
        ''' the vertical axis: the clockwise arc runs from 208° through 285° and ends at 133°. The
        ''' counter-clockwise arc runs from -28° through -285° and ends at 47°, which is 180° minus
        ''' each of those angles. Skia measures angles from the positive x axis, and positive sweeps
        ''' turn clockwise on screen.
        ''' </summary>
        Private Shared Sub DrawRotateGlyph(canvas As SKCanvas, rect As SKRect, dpi As Single, color As SKColor, clockwise As Boolean)
            Dim scale As Single = PixelSnap.SafeDpi(dpi)
            Using stroke As SKPaint = CreateIconStroke(scale, color)
                Dim inset As Single = rect.Width * 0.19F
                Dim frame As SKRect = New SKRect(rect.Left + inset, rect.Top + inset, rect.Right - inset, rect.Bottom - inset)
                If clockwise Then
                    canvas.DrawArc(frame, 208.0F, 285.0F, False, stroke)
                    ' The arrowhead sits on the right edge of the frame, a third of the way down.
                    ' Both of its strokes start there and point back to the left.
                    Dim endPoint As SKPoint = New SKPoint(frame.Right - frame.Width * 0.02F, frame.Top + frame.Height * 0.33F)
                    Dim headSize As Single = Math.Max(5.0F * scale, rect.Width * 0.13F)
                    canvas.DrawLine(endPoint.X, endPoint.Y, endPoint.X - headSize * 0.95F, endPoint.Y - headSize * 0.12F, stroke)
                    canvas.DrawLine(endPoint.X, endPoint.Y, endPoint.X - headSize * 0.25F, endPoint.Y + headSize * 0.9F, stroke)
                Else
                    canvas.DrawArc(frame, -28.0F, -285.0F, False, stroke)
                    ' Mirror of the clockwise head: it sits on the left edge, and its strokes
                    ' point to the right.
                    Dim endPoint As SKPoint = New SKPoint(frame.Left + frame.Width * 0.02F, frame.Top + frame.Height * 0.33F)
                    Dim headSize As Single = Math.Max(5.0F * scale, rect.Width * 0.13F)
                    canvas.DrawLine(endPoint.X, endPoint.Y, endPoint.X + headSize * 0.95F, endPoint.Y - headSize * 0.12F, stroke)
                    canvas.DrawLine(endPoint.X, endPoint.Y, endPoint.X + headSize * 0.25F, endPoint.Y + headSize * 0.9F, stroke)
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Draws an upward arrow rising out of an open-top tray. The arrow shaft runs from 64% up
        ''' to 13% of the height. The tray's sides go from that same 64% level down to 12% above the
        ''' bottom, joined by a base line.
        ''' </summary>
        Private Shared Sub DrawExportGlyph(canvas As SKCanvas, rect As SKRect, dpi As Single, color As SKColor)
            Dim scale As Single = PixelSnap.SafeDpi(dpi)
            Using stroke As SKPaint = CreateIconStroke(scale, color)
                Dim cx As Single = rect.MidX
                Dim arrowTop As Single = rect.Top + rect.Height * 0.13F
                Dim arrowBase As Single = rect.Top + rect.Height * 0.64F
                Dim trayTop As Single = rect.Bottom - rect.Height * 0.12F
                Dim trayLeft As Single = rect.Left + rect.Width * 0.19F
                Dim trayRight As Single = rect.Right - rect.Width * 0.19F
                ' The arrowhead arms run at 45° from the tip, each headSize long on both axes. For
                ' example, a 20 px rect at scale 1 gives max(5, 3.6) = 5 px.
                Dim headSize As Single = Math.Max(5.0F * scale, rect.Width * 0.18F)
                canvas.DrawLine(cx, arrowBase, cx, arrowTop, stroke)
                canvas.DrawLine(cx, arrowTop, cx - headSize, arrowTop + headSize, stroke)
                canvas.DrawLine(cx, arrowTop, cx + headSize, arrowTop + headSize, stroke)
                canvas.DrawLine(trayLeft, arrowBase, trayLeft, trayTop, stroke)
                canvas.DrawLine(trayLeft, trayTop, trayRight, trayTop, stroke)
                canvas.DrawLine(trayRight, trayTop, trayRight, arrowBase, stroke)
            End Using
        End Sub

        ''' <summary>
        ''' Draws a single circular arrow: an arc starting at 205° and sweeping 310° clockwise. The
        ''' arrowhead is at the right edge of the frame, a quarter of the way down.
        ''' </summary>
        Private Shared Sub DrawResetGlyph(canvas As SKCanvas, rect As SKRect, dpi As Single, color As SKColor)
            Dim scale As Single = PixelSnap.SafeDpi(dpi)
            Using stroke As SKPaint = CreateIconStroke(scale, color)
                Dim inset As Single = rect.Width * 0.18F
                Dim frame As SKRect = New SKRect(rect.Left + inset, rect.Top + inset, rect.Right - inset, rect.Bottom - inset)
                canvas.DrawArc(frame, 205.0F, 310.0F, False, stroke)
                Dim endPoint As SKPoint = New SKPoint(frame.Right - frame.Width * 0.05F, frame.Top + frame.Height * 0.25F)
                Dim headSize As Single = Math.Max(4.8F * scale, rect.Width * 0.125F)
                canvas.DrawLine(endPoint.X, endPoint.Y, endPoint.X - headSize * 0.85F, endPoint.Y - headSize * 0.08F, stroke)
                canvas.DrawLine(endPoint.X, endPoint.Y, endPoint.X - headSize * 0.18F, endPoint.Y + headSize * 0.88F, stroke)
            End Using
        End Sub

        ''' <summary>
        ''' Builds its own stroke paint instead of calling CreateIconStroke. It uses the same width
        ''' rule, max(1.35, 1.68 × scale), but without dithering. When vertical is True, it draws a
        ''' horizontal mirror line with up and down arrows; otherwise it draws a vertical line with
        ''' left and right arrows.
        ''' </summary>
        Private Shared Sub DrawFlipGlyph(canvas As SKCanvas, rect As SKRect, dpi As Single, color As SKColor, vertical As Boolean)
            Dim scale As Single = PixelSnap.SafeDpi(dpi)
            Dim strokeWidth As Single = Math.Max(1.35F, 1.68F * scale)
            Dim cx As Single = rect.MidX
            Dim cy As Single = rect.MidY
            Dim top As Single = rect.Top + rect.Height * 0.15F
            Dim bottom As Single = rect.Bottom - rect.Height * 0.15F
            Dim left As Single = rect.Left + rect.Width * 0.12F
            Dim right As Single = rect.Right - rect.Width * 0.12F
            ' headSize sets both the arrowhead arm length and the gap at the centre. Each shaft
            ' stops 0.45 × headSize short of the mirror line.
            Dim headSize As Single = Math.Max(4.4F * scale, rect.Width * 0.132F)
            Using stroke As SKPaint = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = strokeWidth,
                .Color = color,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeJoin = SKStrokeJoin.Round
            }
                ' The vertical flip uses the middle row as the mirror, and the arrows point away
                ' from it to the top and bottom insets.
                If vertical Then
                    canvas.DrawLine(left, cy, right, cy, stroke)
                    canvas.DrawLine(cx, top, cx, cy - headSize * 0.45F, stroke)
                    canvas.DrawLine(cx - headSize, top + headSize, cx, top, stroke)
                    canvas.DrawLine(cx + headSize, top + headSize, cx, top, stroke)
                    canvas.DrawLine(cx, cy + headSize * 0.45F, cx, bottom, stroke)
                    canvas.DrawLine(cx - headSize, bottom - headSize, cx, bottom, stroke)
                    canvas.DrawLine(cx + headSize, bottom - headSize, cx, bottom, stroke)
                Else
                    canvas.DrawLine(cx, top, cx, bottom, stroke)
                    canvas.DrawLine(left, cy, cx - headSize * 0.45F, cy, stroke)
                    canvas.DrawLine(left + headSize, cy - headSize, left, cy, stroke)
                    canvas.DrawLine(left + headSize, cy + headSize, left, cy, stroke)
                    canvas.DrawLine(cx + headSize * 0.45F, cy, right, cy, stroke)
                    canvas.DrawLine(right - headSize, cy - headSize, right, cy, stroke)
                    canvas.DrawLine(right - headSize, cy + headSize, right, cy, stroke)
                End If
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Maps a pointer position to the action of the button under it.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMediaButtonHitTester
        Private Sub New()
        End Sub

        ''' <summary>
        ''' actionId is reset to 0 before any check, so it is 0 whenever the function returns False,
        ''' including for a Nothing array. Buttons are checked in array order, and the first whose
        ''' Rect contains the point wins, so when rects overlap the earlier entry takes precedence.
        ''' The test uses the stored Rect, not the half-pixel-snapped rect the renderer draws.
        ''' </summary>
        Friend Shared Function TryHitTest(buttons() As DRAVOLIOMediaButtonModel, pointPx As SKPoint, ByRef actionId As Integer) As Boolean
            actionId = 0
            If buttons Is Nothing Then Return False
            For index As Integer = 0 To buttons.Length - 1
                Dim button As DRAVOLIOMediaButtonModel = buttons(index)
                ' SKRect.Contains includes the left and top edges but excludes the right and
                ' bottom edges, so a point on a shared border between adjacent buttons belongs to
                ' the button on the right or below.
                If button.Rect.Contains(pointPx.X, pointPx.Y) Then
                    actionId = button.ActionId
                    Return True
                End If
            Next
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Entry point for drawing one media button. It paints the surface and then the content into
    ''' the same snapped rect.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMediaButtonRenderer
        Private Sub New()
        End Sub

        Friend Shared Sub Draw(
            canvas As SKCanvas,
            ctx As Theming.JalriRexContext,
            style As DRAVOLIOMediaVisualStyle,
            button As DRAVOLIOMediaButtonModel,
            state As DRAVOLIOMediaButtonState,
            dpi As Single)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse style Is Nothing Then Return
            ' Buttons with a raw rect of 1 px or less in either dimension are skipped before any
            ' snapping or palette work.
            If button.Rect.Width <= 1.0F OrElse button.Rect.Height <= 1.0F Then Return

            Dim scale As Single = PixelSnap.SafeDpi(dpi)
            ' The half-pixel-snapped rect is used for both the surface and the content, so the
            ' glyph and label are centred on the surface as actually drawn.
            Dim buttonRect As SKRect = PixelSnap.SnapRectHalf(button.Rect)
            Dim cornerRadius As Single = DRAVOLIOMediaButtonLayoutResolver.ResolveRadius(buttonRect, scale, button.Compact)
            Dim palette As DRAVOLIOMediaButtonPalette = DRAVOLIOMediaButtonPaletteResolver.Resolve(style, state)
            ' Content moves down 1 DIP only while the button is both pressed and enabled, so a
            ' disabled button shows no press movement.
            Dim contentOffsetY As Single = If(state.Pressed AndAlso state.Enabled, 1.0F * scale, 0.0F)
            ' The surface is painted before the content, because the content painter draws the
            ' glyph and label on top of it.
            DRAVOLIOMediaButtonSurfacePainter.Draw(canvas, buttonRect, cornerRadius, scale, palette)
            DRAVOLIOMediaButtonContentPainter.Draw(canvas, ctx, buttonRect, button, scale, palette, contentOffsetY)
        End Sub
    End Class

End Namespace
