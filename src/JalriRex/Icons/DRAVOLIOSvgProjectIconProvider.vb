' Keeps a shared registry that maps each icon kind to a list of SVG path layers, and draws those
' layers with SkiaSharp. On the first draw of a kind, its layers are parsed into SKPath objects,
' and those parsed paths are cached together with the union of their bounds. Drawing fits that
' union into the target rectangle using a padding rule, a uniform scale and per-kind optical
' tuning. It then fills and strokes each layer with the caller's two paints, which are reset and
' reconfigured for every layer. SetIcon, ClearIcons, ClearCache and RegisterDefaultCatalog must be
' used to change icons, because they dispose cached paths and force the next draw to re-parse.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Collections.Generic
Imports SkiaSharp

Namespace JalriRex.Icons

    Public NotInheritable Class DRAVOLIOSvgProjectIconProvider

        ''' <summary>
        ''' Only the private constructor exists, so the class cannot be instantiated and is used
        ''' through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Enum IconColorMode
            ''' <summary>
            ''' Each layer uses its own Fill and Stroke, and falls back to the tint where a value is
            ''' Nothing.
            ''' </summary>
            PreserveLayerColors = 0
            ''' <summary>
            ''' Fill and stroke both use the tint, but a layer whose Fill has alpha 0 is still left
            ''' unfilled.
            ''' </summary>
            TintAll = 1
        End Enum

#Region " Data Types "

        ''' <summary>
        ''' One drawable layer of an icon, given in the icon's own coordinate units.
        ''' </summary>
        Public NotInheritable Class ColoredPath
            ''' <summary>
            ''' SVG path data. Blank, ignorable or unparseable data leaves an empty slot, so the
            ''' layer is skipped when drawing.
            ''' </summary>
            Public Property Data As String
            ''' <summary>
            ''' Nothing means the tint is used in PreserveLayerColors mode, and alpha 0 suppresses
            ''' the fill in both modes.
            ''' </summary>
            Public Property Fill As SKColor?
            Public Property Stroke As SKColor?
            ''' <summary>
            ''' The stroke width as a fraction of BaseSize. The drawn width is BaseSize × factor ×
            ''' StrokeScale, and a value of 0 or less disables the stroke.
            ''' </summary>
            Public Property StrokeWidthFactor As Single
            ''' <summary>
            ''' Only the first positive BaseSize among an icon's layers is used for the whole icon.
            ''' </summary>
            Public Property BaseSize As Single = 24.0F
        End Class

        ''' <summary>
        ''' Per-kind visual corrections applied on top of the geometric fit.
        ''' </summary>
        Private Structure IconOpticalTuning
            ''' <summary>
            ''' Padding as a fraction of the shorter side of the bounds, never less than 1.5 × dpi.
            ''' </summary>
            Public PadFactor As Single
            ''' <summary>
            ''' Multiplies the fitted scale, with a floor of 0.01.
            ''' </summary>
            Public ScaleFactor As Single
            ''' <summary>
            ''' Offsets in device-independent units, multiplied by dpi and added after centring. A
            ''' positive Y offset moves the icon down.
            ''' </summary>
            Public OffsetXDip As Single
            Public OffsetYDip As Single
            ''' <summary>
            ''' Multiplies the stroke width, with a floor of 0.01.
            ''' </summary>
            Public StrokeScale As Single

            ''' <summary>
            ''' Used by GetOpticalTuning for any kind that has no explicit case.
            ''' </summary>
            Public Shared ReadOnly Property [Default] As IconOpticalTuning
                Get
                    Return New IconOpticalTuning With {
                    .PadFactor = 0.06F,
                    .ScaleFactor = 1.0F,
                    .OffsetXDip = 0.0F,
                    .OffsetYDip = 0.0F,
                    .StrokeScale = 1.0F
                }
                End Get
            End Property
        End Structure

#End Region

#Region " Storage "

        ''' <summary>
        ''' Writing here directly is seen only for kinds with no built cache entry. Once a kind is
        ''' cached, GetCache returns the cached entry, so use SetIcon to change it.
        ''' </summary>
        Public Shared ReadOnly Colored As New Dictionary(Of DRAVOLIOSvgProjectIconKind, List(Of ColoredPath))

#End Region

#Region " Registration "

        ''' <summary>
        ''' Empties both dictionaries, disposing parsed paths, and then registers the ten built-in
        ''' kinds.
        ''' </summary>
        Public Shared Sub RegisterDefaultCatalog()
            Colored.Clear()
            ClearCache()

            SetIcon(DRAVOLIOSvgProjectIconKind.All, CreateAllIcon())
            SetIcon(DRAVOLIOSvgProjectIconKind.UI, CreateUIIcon())
            SetIcon(DRAVOLIOSvgProjectIconKind.Files, CreateFilesIcon())
            SetIcon(DRAVOLIOSvgProjectIconKind.Media, CreateMediaIcon())
            SetIcon(DRAVOLIOSvgProjectIconKind.Communication, CreateCommunicationIcon())
            SetIcon(DRAVOLIOSvgProjectIconKind.Security, CreateSecurityIcon())
            SetIcon(DRAVOLIOSvgProjectIconKind.Network, CreateNetworkIcon())
            SetIcon(DRAVOLIOSvgProjectIconKind.Devices, CreateDevicesIcon())
            SetIcon(DRAVOLIOSvgProjectIconKind.System, CreateSystemIcon())
            SetIcon(DRAVOLIOSvgProjectIconKind.Unsorted, CreateUnsortedIcon())
        End Sub

        ''' <summary>
        ''' The given list instance is stored as is. Nothing becomes an empty list, which draws as
        ''' the fallback circle.
        ''' </summary>
        Public Shared Sub SetIcon(kind As DRAVOLIOSvgProjectIconKind, layers As List(Of ColoredPath))
            Colored(kind) = If(layers, New List(Of ColoredPath)())
            Dim old As IconCache = Nothing
            ' Disposes the old parsed paths and drops the entry, so the next draw rebuilds from
            ' the new layers.
            If _cache.TryGetValue(kind, old) Then DisposeParsed(old?.Parsed)
            _cache.Remove(kind)
        End Sub

        Public Shared Sub ClearIcons()
            Colored.Clear()
            ClearCache()
        End Sub

        ''' <summary>
        ''' Icon definitions in Colored are kept, so every kind is re-parsed on its next draw.
        ''' </summary>
        Public Shared Sub ClearCache()
            For Each pair In _cache
                DisposeParsed(pair.Value?.Parsed)
            Next
            _cache.Clear()
        End Sub

        ''' <summary>
        ''' Nothing entries are skipped. Each Dispose is guarded on its own, so one failure does not
        ''' stop the rest from being disposed.
        ''' </summary>
        Private Shared Sub DisposeParsed(parsed As List(Of SKPath))
            If parsed Is Nothing Then Return
            For Each p In parsed
                Try
                    p?.Dispose()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
            Next
        End Sub

#End Region

#Region " Public Drawing "

        Public Shared Sub DrawIcon(canvas As SKCanvas, kind As DRAVOLIOSvgProjectIconKind, bounds As SKRect,
                               tint As SKColor, dpi As Single, stroke As SKPaint, fill As SKPaint)
            ' Defaults to PreserveLayerColors.
            DrawIcon(canvas, kind, bounds, tint, dpi, stroke, fill, IconColorMode.PreserveLayerColors)
        End Sub

        Public Shared Sub DrawIcon(canvas As SKCanvas,
                               kind As DRAVOLIOSvgProjectIconKind,
                               bounds As SKRect,
                               tint As SKColor,
                               dpi As Single,
                               stroke As SKPaint,
                               fill As SKPaint,
                               colorMode As IconColorMode)
            ' GetCache may return Nothing, and DrawIconCore then draws the fallback circle.
            Dim cache = GetCache(kind)
            Dim tuning = GetOpticalTuning(kind)
            DrawIconCore(canvas, cache, bounds, tint, dpi, stroke, fill, tuning, colorMode)
        End Sub

#End Region

#Region " Cache / Build "

        ''' <summary>
        ''' A Nothing value records that the kind had no usable layers. GetCache does not trust it
        ''' and tries to build again on every call.
        ''' </summary>
        Private Shared ReadOnly _cache As New Dictionary(Of DRAVOLIOSvgProjectIconKind, IconCache)

        Private Shared Function GetCache(kind As DRAVOLIOSvgProjectIconKind) As IconCache
            Dim cached As IconCache = Nothing
            If _cache.TryGetValue(kind, cached) AndAlso cached IsNot Nothing Then
                Return cached
            End If

            Dim layers As List(Of ColoredPath) = Nothing
            ' A missing kind, a Nothing list and an empty list are all treated alike.
            If Not Colored.TryGetValue(kind, layers) OrElse layers Is Nothing OrElse layers.Count = 0 Then
                _cache(kind) = Nothing
                Return Nothing
            End If

            ' BuildCache can also return Nothing when no layer has any area, and that result is
            ' stored as well.
            Dim built = BuildCache(layers)
            _cache(kind) = built
            Return built
        End Function

        Private Shared Function BuildCache(layers As List(Of ColoredPath)) As IconCache
            If layers Is Nothing OrElse layers.Count = 0 Then Return Nothing

            ' The first positive BaseSize wins. For layers of Nothing, BaseSize 0 and BaseSize 32,
            ' the result is 32; if none is positive, 24 is used.
            Dim baseSize As Single = 24.0F
            For Each cp In layers
                If cp IsNot Nothing AndAlso cp.BaseSize > 0 Then
                    baseSize = cp.BaseSize
                    Exit For
                End If
            Next

            ' Parsed stays index-aligned with layers, because a Nothing is added for every skipped
            ' layer.
            Dim parsed As New List(Of SKPath)()
            Dim union As SKRect = SKRect.Empty
            Dim hasUnion As Boolean = False

            For Each cp In layers
                If cp Is Nothing OrElse String.IsNullOrWhiteSpace(cp.Data) Then
                    parsed.Add(Nothing)
                    Continue For
                End If

                Dim data = cp.Data.Trim()
                If IsIgnorableSvgData(data) Then
                    parsed.Add(Nothing)
                    Continue For
                End If

                Dim path As SKPath = Nothing
                Try
                    ' A parse exception and a Nothing result are handled the same way.
                    path = SKPath.ParseSvgPathData(data)
                Catch
                    path = Nothing
                End Try

                If path Is Nothing Then
                    parsed.Add(Nothing)
                    Continue For
                End If

                parsed.Add(path)

                Dim bounds As SKRect = path.Bounds
                ' Paths with no area are drawn but left out of the union. For example, "M12 3v18"
                ' has width 0 and "M10 8h.01" has height 0, so in the All icon the union comes
                ' only from the 3..21 square.
                If Not bounds.IsEmpty AndAlso bounds.Width > 0.0001F AndAlso bounds.Height > 0.0001F Then
                    If Not hasUnion Then
                        union = bounds
                        hasUnion = True
                    Else
                        union = SKRect.Union(union, bounds)
                    End If
                End If
            Next

            ' If no path has area, there is nothing to fit to, so the parsed paths are disposed
            ' and the fallback circle is drawn instead.
            If Not hasUnion Then
                DisposeParsed(parsed)
                Return Nothing
            End If

            Return New IconCache With {
            .BaseSize = baseSize,
            .Paths = layers,
            .Parsed = parsed,
            .UnionBounds = union
        }
        End Function

        ''' <summary>
        ''' Data that begins with any of these prefixes, compared case-insensitively, is dropped
        ''' before parsing. It is neither drawn nor counted in the bounds.
        ''' </summary>
        Private Shared Function IsIgnorableSvgData(data As String) As Boolean
            If String.IsNullOrWhiteSpace(data) Then Return True

            Dim d = data.Trim()

            If d.StartsWith("new", StringComparison.OrdinalIgnoreCase) Then Return True
            If d.StartsWith("M0 0h24", StringComparison.OrdinalIgnoreCase) Then Return True
            If d.StartsWith("M0,0h24", StringComparison.OrdinalIgnoreCase) Then Return True
            If d.StartsWith("M0 0h20", StringComparison.OrdinalIgnoreCase) Then Return True
            If d.StartsWith("M0,0h20", StringComparison.OrdinalIgnoreCase) Then Return True

            Return False
        End Function

#End Region

#Region " Render / Fit "

        Private Shared Sub DrawIconCore(canvas As SKCanvas,
                                    cache As IconCache,
                                    bounds As SKRect,
                                    tint As SKColor,
                                    dpi As Single,
                                    stroke As SKPaint,
                                    fill As SKPaint,
                                    tuning As IconOpticalTuning,
                                    colorMode As IconColorMode)

            ' Bounds of 1 pixel or less draw nothing at all, not even the fallback circle.
            If canvas Is Nothing OrElse bounds.IsEmpty OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return
            ' Both paints are reset and reused for every layer, so any settings the caller put on
            ' them are overwritten.
            If stroke Is Nothing OrElse fill Is Nothing Then Return

            dpi = SafeDpi(dpi)

            If cache Is Nothing OrElse cache.Parsed Is Nothing OrElse cache.Parsed.Count = 0 Then
                DrawFallbackIcon(canvas, bounds, tint, fill)
                Return
            End If

            Dim unionBounds = cache.UnionBounds
            ' The union never excludes stroke width, because it comes only from path geometry. The
            ' padding is what leaves room for strokes.
            If unionBounds.IsEmpty OrElse unionBounds.Width <= 0.0001F OrElse unionBounds.Height <= 0.0001F Then Return

            Dim padFactor = Math.Max(0.0F, tuning.PadFactor)
            ' For 32×32 bounds at dpi 1 with PadFactor 0.092, padPx = max(1.5, 2.944) = 2.944,
            ' which leaves a 26.112-pixel target.
            Dim padPx = Math.Max(1.5F * dpi, Math.Min(bounds.Width, bounds.Height) * padFactor)

            Dim targetW = Math.Max(1.0F, bounds.Width - padPx * 2.0F)
            Dim targetH = Math.Max(1.0F, bounds.Height - padPx * 2.0F)

            ' Uniform scale keeps the aspect ratio. An 18-unit union gives 26.112 / 18 = 1.4507,
            ' and a ScaleFactor of 0.885 brings it to 1.2839.
            Dim scale = Math.Min(targetW / unionBounds.Width, targetH / unionBounds.Height)
            scale *= Math.Max(0.01F, tuning.ScaleFactor)

            ' Maps the centre of the union onto the centre of the bounds. With MidX 16 and a union
            ' MidX of 12, tx = 16 − 12 × 1.2839 ≈ 0.59.
            Dim tx = bounds.MidX - (unionBounds.MidX * scale)
            tx += (tuning.OffsetXDip * dpi)

            Dim ty = bounds.MidY - (unionBounds.MidY * scale)
            ty += (tuning.OffsetYDip * dpi)

            ' The transform is restored in the Finally block, so the caller's canvas matrix is put
            ' back even if drawing throws.
            canvas.Save()
            Try
                canvas.Translate(tx, ty)
                canvas.Scale(scale, scale)

                For i = 0 To cache.Paths.Count - 1
                    ' Stops if Paths has grown past Parsed because the stored layer list was
                    ' changed after caching.
                    If i >= cache.Parsed.Count Then Exit For
                    Dim cp = cache.Paths(i)
                    Dim path = cache.Parsed(i)
                    If cp Is Nothing OrElse path Is Nothing Then Continue For

                    DrawPathLayer(canvas, path, cp, cache.BaseSize, tint, stroke, fill, tuning, colorMode)
                Next
            Finally
                canvas.Restore()
            End Try
        End Sub

        ''' <summary>
        ''' Fills first and strokes second, so the stroke is drawn on top. Widths are in path units
        ''' and are scaled by the canvas transform.
        ''' </summary>
        Private Shared Sub DrawPathLayer(canvas As SKCanvas, path As SKPath,
                         cp As ColoredPath, baseSize As Single,
                         tint As SKColor, stroke As SKPaint, fill As SKPaint,
                         tuning As IconOpticalTuning,
                         colorMode As IconColorMode)

            Dim shouldDrawFill As Boolean
            Dim fillColor As SKColor
            ResolveFill(cp, tint, colorMode, shouldDrawFill, fillColor)

            If shouldDrawFill Then
                ' Reset clears leftover paint state such as a shader, or settings from the
                ' previous layer.
                fill.Reset()
                fill.IsAntialias = True
                fill.IsDither = False
                fill.Style = SKPaintStyle.Fill
                fill.Color = fillColor
                canvas.DrawPath(path, fill)
            End If

            ' With a factor of 0 or less, the layer is only filled.
            If cp.StrokeWidthFactor <= 0.0F Then Return

            stroke.Reset()
            stroke.IsAntialias = True
            stroke.IsDither = False
            stroke.Style = SKPaintStyle.Stroke
            stroke.StrokeCap = SKStrokeCap.Round
            stroke.StrokeJoin = SKStrokeJoin.Round

            ' With BaseSize 24, factor 2/24 and StrokeScale 0.98, the width is 1.96 units, which
            ' is about 2.52 px at scale 1.2839.
            stroke.StrokeWidth = Math.Max(0.01F, baseSize) * cp.StrokeWidthFactor * Math.Max(0.01F, tuning.StrokeScale)

            If colorMode = IconColorMode.TintAll Then
                stroke.Color = tint
            Else
                stroke.Color = If(cp.Stroke.HasValue, cp.Stroke.Value, tint)
            End If

            ' A transparent stroke is skipped rather than drawn.
            If stroke.Color.Alpha = 0 Then Return

            canvas.DrawPath(path, stroke)
        End Sub

        ''' <summary>
        ''' Starts from "fill with the tint" and turns the fill off only when cp is Nothing or the
        ''' resolved Fill has alpha 0. Catalog layers have a Transparent Fill, so they are never
        ''' filled in either mode.
        ''' </summary>
        Private Shared Sub ResolveFill(cp As ColoredPath,
                               tint As SKColor,
                               colorMode As IconColorMode,
                               ByRef shouldDrawFill As Boolean,
                               ByRef fillColor As SKColor)

            shouldDrawFill = True
            fillColor = tint

            If cp Is Nothing Then
                shouldDrawFill = False
                Return
            End If

            If colorMode = IconColorMode.TintAll Then
                If cp.Fill.HasValue AndAlso cp.Fill.Value.Alpha = 0 Then
                    shouldDrawFill = False
                    Return
                End If

                fillColor = tint
                Return
            End If

            If cp.Fill.HasValue Then
                fillColor = cp.Fill.Value
                If fillColor.Alpha = 0 Then
                    shouldDrawFill = False
                End If
            End If
        End Sub

        Private Shared Sub DrawFallbackIcon(canvas As SKCanvas, bounds As SKRect, tint As SKColor, fill As SKPaint)
            ' The radius is one third of the shorter side, for example 10.56 for 32×32 bounds.
            ' Only the fill paint is used.
            Dim r = Math.Min(bounds.Width, bounds.Height) * 0.33F
            fill.Reset()
            fill.IsAntialias = True
            fill.IsDither = False
            fill.Style = SKPaintStyle.Fill
            fill.Color = tint
            canvas.DrawCircle(bounds.MidX, bounds.MidY, r, fill)
        End Sub

        Private Shared Function SafeDpi(dpi As Single) As Single
            ' Zero, negative, NaN and infinite values all become 1, which keeps the padding and
            ' offsets finite.
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
                Return 1.0F
            End If
            Return dpi
        End Function

        ''' <summary>
        ''' Paths and Parsed share indices. UnionBounds is in path units, before any scaling.
        ''' </summary>
        Private NotInheritable Class IconCache
            Public BaseSize As Single
            Public Paths As List(Of ColoredPath)
            Public Parsed As List(Of SKPath)
            Public UnionBounds As SKRect
        End Class

#End Region

#Region " Theme Tuning "

        ''' <summary>
        ''' Positive Y offsets shift kinds such as Network downward by OffsetYDip × dpi, for example
        ''' 0.18 × 2 = 0.36 px. Unsorted uses a much smaller ScaleFactor of 0.62 and more padding.
        ''' </summary>
        Private Shared Function GetOpticalTuning(kind As DRAVOLIOSvgProjectIconKind) As IconOpticalTuning
            Select Case kind
                Case DRAVOLIOSvgProjectIconKind.All
                    Return New IconOpticalTuning With {.PadFactor = 0.092F, .ScaleFactor = 0.885F, .OffsetXDip = 0.0F, .OffsetYDip = 0.0F, .StrokeScale = 0.98F}
                Case DRAVOLIOSvgProjectIconKind.UI
                    Return New IconOpticalTuning With {.PadFactor = 0.08F, .ScaleFactor = 0.915F, .OffsetXDip = 0.0F, .OffsetYDip = 0.0F, .StrokeScale = 0.98F}
                Case DRAVOLIOSvgProjectIconKind.Files
                    Return New IconOpticalTuning With {.PadFactor = 0.076F, .ScaleFactor = 0.935F, .OffsetXDip = 0.0F, .OffsetYDip = 0.04F, .StrokeScale = 1.0F}
                Case DRAVOLIOSvgProjectIconKind.Media
                    Return New IconOpticalTuning With {.PadFactor = 0.078F, .ScaleFactor = 0.93F, .OffsetXDip = 0.0F, .OffsetYDip = 0.02F, .StrokeScale = 1.02F}
                Case DRAVOLIOSvgProjectIconKind.Communication
                    Return New IconOpticalTuning With {.PadFactor = 0.078F, .ScaleFactor = 0.925F, .OffsetXDip = 0.0F, .OffsetYDip = 0.02F, .StrokeScale = 1.0F}
                Case DRAVOLIOSvgProjectIconKind.Security
                    Return New IconOpticalTuning With {.PadFactor = 0.076F, .ScaleFactor = 0.94F, .OffsetXDip = 0.0F, .OffsetYDip = 0.03F, .StrokeScale = 1.02F}
                Case DRAVOLIOSvgProjectIconKind.Network
                    Return New IconOpticalTuning With {.PadFactor = 0.078F, .ScaleFactor = 0.94F, .OffsetXDip = 0.0F, .OffsetYDip = 0.18F, .StrokeScale = 1.04F}
                Case DRAVOLIOSvgProjectIconKind.Devices
                    Return New IconOpticalTuning With {.PadFactor = 0.074F, .ScaleFactor = 0.945F, .OffsetXDip = 0.0F, .OffsetYDip = 0.08F, .StrokeScale = 1.0F}
                Case DRAVOLIOSvgProjectIconKind.System
                    Return New IconOpticalTuning With {.PadFactor = 0.082F, .ScaleFactor = 0.91F, .OffsetXDip = 0.0F, .OffsetYDip = 0.0F, .StrokeScale = 0.98F}
                Case DRAVOLIOSvgProjectIconKind.Unsorted
                    Return New IconOpticalTuning With {.PadFactor = 0.145F, .ScaleFactor = 0.62F, .OffsetXDip = 0.0F, .OffsetYDip = 0.0F, .StrokeScale = 0.86F}
                Case Else
                    Return IconOpticalTuning.Default
            End Select
        End Function

#End Region

#Region " Catalog Factories "

        ''' <summary>
        ''' Coordinates are in a 24-unit box, which matches the default BaseSize used by
        ''' CPFromDTabler.
        ''' </summary>
        Private Shared Function CreateAllIcon() As List(Of ColoredPath)
            Return CPListTabler(
            2.0F,
            "M12 3v18",
            "M3 12h18",
            "M3 5a2 2 0 0 1 2 -2h14a2 2 0 0 1 2 2v14a2 2 0 0 1 -2 2H5a2 2 0 0 1 -2 -2z"
        )
        End Function

        Private Shared Function CreateUIIcon() As List(Of ColoredPath)
            ' Each "h.01" segment has zero height and adds nothing to the union, but the round
            ' caps stroke it into a visible dot.
            Return CPListTabler(
            2.0F,
            "M10 8h.01",
            "M12 12h.01",
            "M14 8h.01",
            "M16 12h.01",
            "M18 8h.01",
            "M6 8h.01",
            "M8 12h.01",
            "M7 16h10",
            "M2 6a2 2 0 0 1 2 -2h16a2 2 0 0 1 2 2v12a2 2 0 0 1 -2 2h-16a2 2 0 0 1 -2 -2z"
        )
        End Function

        Private Shared Function CreateFilesIcon() As List(Of ColoredPath)
            Return CPListTabler(
            2.0F,
            "M20 20a2 2 0 0 0 2 -2V8a2 2 0 0 0 -2 -2h-7.9a2 2 0 0 1 -1.69 -.9L9.6 3.9A2 2 0 0 0 7.93 3H4a2 2 0 0 0 -2 2v13a2 2 0 0 0 2 2Z",
            "M2 10h20"
        )
        End Function

        Private Shared Function CreateMediaIcon() As List(Of ColoredPath)
            ' Uses a stroke width of 1.75 instead of 2.0, which makes the factor 1.75 / 24.
            Return CPListTabler(
            1.75F,
            "M3 9a2 2 0 0 1 2 -2h14a2 2 0 0 1 2 2v9a2 2 0 0 1 -2 2h-14a2 2 0 0 1 -2 -2l0 -9",
            "M16 3l-4 4l-4 -4"
        )
        End Function

        Private Shared Function CreateCommunicationIcon() As List(Of ColoredPath)
            Return CPListTabler(
            2.0F,
            "M22 17a2 2 0 0 1 -2 2H6.828a2 2 0 0 0 -1.414 .586l-2.202 2.202A.71 .71 0 0 1 2 21.286V5a2 2 0 0 1 2 -2h16a2 2 0 0 1 2 2z",
            "M12 11h.01",
            "M16 11h.01",
            "M8 11h.01"
        )
        End Function

        Private Shared Function CreateSecurityIcon() As List(Of ColoredPath)
            Return CPListTabler(
            2.0F,
            "M20 13c0 5 -3.5 7.5 -7.66 8.95a1 1 0 0 1 -.67 -.01C7.5 20.5 4 18 4 13V6a1 1 0 0 1 1 -1c2 0 4.5 -1.2 6.24 -2.72a1.17 1.17 0 0 1 1.52 0C14.51 3.81 17 5 19 5a1 1 0 0 1 1 1z",
            "M4.243 5.21l14.39 12.472"
        )
        End Function

        Private Shared Function CreateNetworkIcon() As List(Of ColoredPath)
            Return CPListTabler(
            2.0F,
            "M12 20h.01",
            "M2 8.82a15 15 0 0 1 20 0",
            "M5 12.859a10 10 0 0 1 14 0",
            "M8.5 16.429a5 5 0 0 1 7 0"
        )
        End Function

        Private Shared Function CreateDevicesIcon() As List(Of ColoredPath)
            Return CPListTabler(
            2.0F,
            "M3 6a2 2 0 0 1 2 -2h14a2 2 0 0 1 2 2v8a2 2 0 0 1 -2 2h-14a2 2 0 0 1 -2 -2z",
            "M2 20h20"
        )
        End Function

        Private Shared Function CreateSystemIcon() As List(Of ColoredPath)
            Return CPListTabler(
            2.0F,
            "M9.671 4.136a2.34 2.34 0 0 1 4.659 0a2.34 2.34 0 0 0 3.319 1.915a2.34 2.34 0 0 1 2.33 4.033a2.34 2.34 0 0 0 0 3.831a2.34 2.34 0 0 1 -2.33 4.033a2.34 2.34 0 0 0 -3.319 1.915a2.34 2.34 0 0 1 -4.659 0a2.34 2.34 0 0 0 -3.32 -1.915a2.34 2.34 0 0 1 -2.33 -4.033a2.34 2.34 0 0 0 0 -3.831A2.34 2.34 0 0 1 6.35 6.051a2.34 2.34 0 0 0 3.319 -1.915",
            "M12 9a3 3 0 1 0 0 6a3 3 0 0 0 0 -6"
        )
        End Function

        Private Shared Function CreateUnsortedIcon() As List(Of ColoredPath)
            ' Both straight lines have no area, so only the two diagonals set the union, which
            ' runs from 7.5 to 16.5 on each axis.
            Return CPListTabler(
            1.75F,
            "M3 12h18",
            "M12 21v-18",
            "M7.5 7.5l9 9",
            "M7.5 16.5l9 -9"
        )
        End Function

        ''' <summary>
        ''' A Fill of Transparent means the layer is never filled, and a Stroke of Nothing means it
        ''' is stroked with the tint. The factor is, for example, 2 / 24 ≈ 0.0833. The 0.001 floor
        ''' avoids dividing by zero.
        ''' </summary>
        Private Shared Function CPFromDTabler(data As String,
                                      Optional strokeWidth As Single = 1.75F,
                                      Optional baseSize As Single = 24.0F) As ColoredPath
            Return New ColoredPath With {
            .Data = data,
            .Fill = SKColors.Transparent,
            .Stroke = Nothing,
            .StrokeWidthFactor = strokeWidth / Math.Max(0.001F, baseSize),
            .BaseSize = baseSize
        }
        End Function

        ''' <summary>
        ''' Blank strings are skipped, so the list can be shorter than the argument list. Every
        ''' entry uses BaseSize 24.
        ''' </summary>
        Private Shared Function CPListTabler(strokeWidth As Single, ParamArray paths() As String) As List(Of ColoredPath)
            Dim list As New List(Of ColoredPath)()
            If paths Is Nothing Then Return list

            For Each p In paths
                If String.IsNullOrWhiteSpace(p) Then Continue For
                list.Add(CPFromDTabler(p, strokeWidth))
            Next

            Return list
        End Function

#End Region

    End Class

End Namespace
