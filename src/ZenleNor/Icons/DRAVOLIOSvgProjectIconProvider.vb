' Draws category icons by stroking SVG path layers with SkiaSharp, fitted and centred inside a
' rectangle the caller gives. RegisterDefaultCatalog fills the Colored table with layer lists
' built by CPListTabler. GetCache lazily parses each kind's layers into SKPaths and their combined
' bounds. DrawIcon joins that cache with a per-kind optical tuning to compute one
' translate-and-scale transform, then draws each layer with it. Colored and _cache are shared
' static state: replacing or clearing icons drops cache entries so the next draw reparses, and a
' kind with no usable layers gets a tinted circle instead.
Imports SkiaSharp

Namespace ZenleNor.Icons

    ''' <summary>
    ''' Internal SVG icon provider for the project category icons.
    ''' </summary>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOSvgProjectIconProvider

        ''' <summary>
        ''' One layer of an icon: SVG path data plus optional colours. A Fill or Stroke of Nothing
        ''' means the caller's tint is used. StrokeWidthFactor is the stroke width as a fraction of
        ''' BaseSize, so 2 on a 24 grid is stored as 0.0833.
        ''' </summary>
        <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
        Private NotInheritable Class ColoredPath
            Friend Property Data As String
            Friend Property Fill As SKColor?
            Friend Property Stroke As SKColor?
            Friend Property StrokeWidthFactor As Single
            Friend Property BaseSize As Single = 24.0F
        End Class

        ''' <summary>
        ''' PreserveLayerColors uses a layer's own Fill and Stroke where they are set. TintAll
        ''' paints every layer with the tint but still skips fills that are fully transparent.
        ''' </summary>
        <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
        Private Enum IconColorMode
            PreserveLayerColors = 0
            TintAll = 1
        End Enum

        ''' <summary>
        ''' All members are Shared, so no instance is ever needed.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Per-kind visual corrections applied on top of the exact fit. PadFactor is the inset as a
        ''' fraction of the shorter side of the bounds, ScaleFactor shrinks or grows the fitted
        ''' size, the offsets are in DIPs and are multiplied by dpi, and StrokeScale multiplies the
        ''' stroke width.
        ''' </summary>
        Private Structure IconOpticalTuning
            Friend PadFactor As Single
            Friend ScaleFactor As Single
            Friend OffsetXDip As Single
            Friend OffsetYDip As Single
            Friend StrokeScale As Single

            Friend Shared ReadOnly Property [Default] As IconOpticalTuning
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

        ''' <summary>
        ''' Parsed result for one kind. Parsed runs parallel to Paths, holding Nothing where a layer
        ''' was skipped, so index i in both lists refers to the same layer. The SKPaths here are
        ''' disposed by ClearCache.
        ''' </summary>
        Private NotInheritable Class IconCache
            Friend BaseSize As Single
            Friend Paths As List(Of ColoredPath)
            Friend Parsed As List(Of SKPath)
            Friend UnionBounds As SKRect
        End Class

        ''' <summary>
        ''' Layer lists per kind as registered; the source that GetCache parses from.
        ''' </summary>
        Private Shared ReadOnly Colored As New Dictionary(Of DRAVOLIOSvgProjectIconKind, List(Of ColoredPath))()
        ''' <summary>
        ''' Parsed paths per kind. Entries may hold Nothing, which GetCache does not treat as a hit.
        ''' </summary>
        Private Shared ReadOnly _cache As New Dictionary(Of DRAVOLIOSvgProjectIconKind, IconCache)()

        ''' <summary>
        ''' Kinds not listed fall back to Default. Unsorted is drawn much smaller (scale 0.62, pad
        ''' 0.145), and Network is shifted down by 0.18 DIP, i.e. 0.36 px at dpi 2.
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

        ''' <summary>
        ''' Must run before DrawIcon can draw anything but the fallback circle, since Colored starts
        ''' empty. Clearing first means repeated calls rebuild the catalog from scratch.
        ''' </summary>
        Friend Shared Sub RegisterDefaultCatalog()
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
        ''' A null list is stored as an empty one. Removing only this kind's cache entry forces a
        ''' reparse on its next draw.
        ''' </summary>
        Private Shared Sub SetIcon(kind As DRAVOLIOSvgProjectIconKind, layers As List(Of ColoredPath))
            Colored(kind) = If(layers, New List(Of ColoredPath)())
            _cache.Remove(kind)
        End Sub

        Friend Shared Sub ClearIcons()
            Colored.Clear()
            ClearCache()
        End Sub

        ''' <summary>
        ''' Disposes every parsed SKPath before dropping the entries. A failing Dispose is swallowed
        ''' so the remaining paths still get disposed and the cache is still cleared.
        ''' </summary>
        Friend Shared Sub ClearCache()
            For Each kv In _cache
                Dim entry = kv.Value

                If entry IsNot Nothing AndAlso entry.Parsed IsNot Nothing Then
                    For Each p In entry.Parsed
                        Try
                            p?.Dispose()
                        Catch ex As Exception
                            ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
                        End Try
                    Next
                End If
            Next

            _cache.Clear()
        End Sub

        ''' <summary>
        ''' A stored Nothing fails the hit test, so kinds without usable data are re-examined on
        ''' every call rather than being remembered as empty.
        ''' </summary>
        Private Shared Function GetCache(kind As DRAVOLIOSvgProjectIconKind) As IconCache
            Dim cached As IconCache = Nothing

            If _cache.TryGetValue(kind, cached) AndAlso cached IsNot Nothing Then
                Return cached
            End If

            Dim layers As List(Of ColoredPath) = Nothing

            ' Missing, null or empty layer lists produce no cache, which sends DrawIconCore to the
            ' fallback circle.
            If Not Colored.TryGetValue(kind, layers) OrElse layers Is Nothing OrElse layers.Count = 0 Then
                _cache(kind) = Nothing
                Return Nothing
            End If

            Dim fresh = BuildCache(layers)
            _cache(kind) = fresh
            Return fresh
        End Function

        ''' <summary>
        ''' Parses each layer and unions the bounds of the usable paths. Returns Nothing when no
        ''' path has a non-degenerate area, after disposing whatever was parsed.
        ''' </summary>
        Private Shared Function BuildCache(layers As List(Of ColoredPath)) As IconCache
            If layers Is Nothing OrElse layers.Count = 0 Then Return Nothing

            Dim baseSize As Single = 24.0F

            ' The first layer with a positive BaseSize sets the size for the whole icon; 24 is
            ' used if none has one.
            For Each layer In layers
                If layer IsNot Nothing AndAlso layer.BaseSize > 0.0F Then
                    baseSize = layer.BaseSize
                    Exit For
                End If
            Next

            Dim parsed As New List(Of SKPath)()
            Dim unionBounds As SKRect = SKRect.Empty
            Dim hasBounds As Boolean = False

            For Each cp In layers
                ' A Nothing placeholder is added rather than skipping, to keep Parsed
                ' index-aligned with layers.
                If cp Is Nothing OrElse String.IsNullOrWhiteSpace(cp.Data) Then
                    parsed.Add(Nothing)
                    Continue For
                End If

                Dim dataText = cp.Data.Trim()

                If IsIgnorableSvgData(dataText) Then
                    parsed.Add(Nothing)
                    Continue For
                End If

                Dim path As SKPath = Nothing

                Try
                    ' Malformed data may throw or return Nothing, and both are treated as a
                    ' skipped layer.
                    path = SKPath.ParseSvgPathData(dataText)
                Catch ex As Exception
                    ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
                    path = Nothing
                End Try

                If path Is Nothing Then
                    parsed.Add(Nothing)
                    Continue For
                End If

                parsed.Add(path)

                Dim bounds = path.Bounds

                ' Zero-width or zero-height paths, such as straight lines or tiny dots, are still
                ' kept for drawing but left out of the bounds. Including them could not enlarge
                ' the area correctly and would let them alone define the union.
                If Not bounds.IsEmpty AndAlso bounds.Width > 0.0001F AndAlso bounds.Height > 0.0001F Then
                    If Not hasBounds Then
                        unionBounds = bounds
                        hasBounds = True
                    Else
                        unionBounds = SKRect.Union(unionBounds, bounds)
                    End If
                End If
            Next

            If Not hasBounds Then
                For Each p In parsed
                    Try
                        p?.Dispose()
                    Catch ex As Exception
                        ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
                    End Try
                Next

                Return Nothing
            End If

            Return New IconCache With {
                .BaseSize = baseSize,
                .Paths = layers,
                .Parsed = parsed,
                .UnionBounds = unionBounds
            }
        End Function

        ''' <summary>
        ''' Data starting with any of these prefixes is dropped before parsing, so it neither draws
        ''' nor affects the union bounds used for fitting.
        ''' </summary>
        Private Shared Function IsIgnorableSvgData(data As String) As Boolean
            If String.IsNullOrWhiteSpace(data) Then Return True

            Dim value = data.Trim()

            If value.StartsWith("new", StringComparison.OrdinalIgnoreCase) Then Return True
            If value.StartsWith("M0 0h24", StringComparison.OrdinalIgnoreCase) Then Return True
            If value.StartsWith("M0,0h24", StringComparison.OrdinalIgnoreCase) Then Return True
            If value.StartsWith("M0 0h20", StringComparison.OrdinalIgnoreCase) Then Return True
            If value.StartsWith("M0,0h20", StringComparison.OrdinalIgnoreCase) Then Return True

            Return False
        End Function

        ''' <summary>
        ''' The public entry point always draws with PreserveLayerColors.
        ''' </summary>
        Friend Shared Sub DrawIcon(
            canvas As SKCanvas,
            kind As DRAVOLIOSvgProjectIconKind,
            bounds As SKRect,
            tint As SKColor,
            dpi As Single,
            stroke As SKPaint,
            fill As SKPaint
        )
            DrawIcon(
                canvas,
                kind,
                bounds,
                tint,
                dpi,
                stroke,
                fill,
                IconColorMode.PreserveLayerColors
            )
        End Sub

        Private Shared Sub DrawIcon(
            canvas As SKCanvas,
            kind As DRAVOLIOSvgProjectIconKind,
            bounds As SKRect,
            tint As SKColor,
            dpi As Single,
            stroke As SKPaint,
            fill As SKPaint,
            colorMode As IconColorMode
        )
            Dim cache = GetCache(kind)
            Dim tuning = GetOpticalTuning(kind)

            DrawIconCore(
                canvas,
                cache,
                bounds,
                tint,
                dpi,
                stroke,
                fill,
                tuning,
                colorMode
            )
        End Sub

        ''' <summary>
        ''' Fits the union bounds into bounds with padding, then draws every layer under one shared
        ''' transform. The stroke and fill paints belong to the caller and are overwritten per
        ''' layer.
        ''' </summary>
        Private Shared Sub DrawIconCore(
            canvas As SKCanvas,
            cache As IconCache,
            bounds As SKRect,
            tint As SKColor,
            dpi As Single,
            stroke As SKPaint,
            fill As SKPaint,
            tuning As IconOpticalTuning,
            colorMode As IconColorMode
        )
            If canvas Is Nothing Then Return
            ' Targets of 1 px or less on either side draw nothing.
            If bounds.IsEmpty OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return
            If stroke Is Nothing OrElse fill Is Nothing Then Return

            dpi = SafeDpi(dpi)

            ' A null or empty cache draws the fallback circle, while an empty union below draws
            ' nothing at all.
            If cache Is Nothing OrElse cache.Parsed Is Nothing OrElse cache.Parsed.Count = 0 Then
                DrawFallbackIcon(canvas, bounds, tint, fill)
                Return
            End If

            Dim union = cache.UnionBounds
            If union.IsEmpty OrElse union.Width <= 0.0001F OrElse union.Height <= 0.0001F Then Return

            Dim padFactor = Math.Max(0.0F, tuning.PadFactor)
            Dim minPadDip = 1.5F * dpi
            ' Example: with a 32×32 target, dpi 1 and pad factor 0.092, pad = max(1.5, 2.944) =
            ' 2.944. The 1.5 DIP minimum only wins on small targets, below about 16 px here.
            Dim pad = Math.Max(minPadDip, Math.Min(bounds.Width, bounds.Height) * padFactor)

            Dim availW = Math.Max(1.0F, bounds.Width - pad * 2.0F)
            Dim availH = Math.Max(1.0F, bounds.Height - pad * 2.0F)
            ' The smaller ratio keeps the aspect ratio and fits both axes. Example: 32 - 2×2.944 =
            ' 26.112 available, and a union 18 wide gives 1.4507; after ScaleFactor 0.885 this
            ' becomes about 1.284.
            Dim scale = Math.Min(availW / union.Width, availH / union.Height)
            scale *= Math.Max(0.01F, tuning.ScaleFactor)

            ' A path point p lands at tx + p×scale, so this places the union's centre on the
            ' target's centre, plus the tuning offset in pixels.
            Dim tx = bounds.MidX - (union.MidX * scale) + (tuning.OffsetXDip * dpi)
            Dim ty = bounds.MidY - (union.MidY * scale) + (tuning.OffsetYDip * dpi)

            ' Save and Restore in Try/Finally keep the translate and scale from leaking to the
            ' caller's canvas, even if drawing throws.
            canvas.Save()

            Try
                canvas.Translate(tx, ty)
                canvas.Scale(scale, scale)

                For i = 0 To cache.Paths.Count - 1
                    ' Guards against Parsed being shorter than Paths. BuildCache normally keeps
                    ' both lists the same length.
                    If i >= cache.Parsed.Count Then
                        Exit For
                    End If

                    Dim cp = cache.Paths(i)
                    Dim path = cache.Parsed(i)

                    If cp Is Nothing OrElse path Is Nothing Then Continue For

                    DrawPathLayer(
                        canvas,
                        path,
                        cp,
                        cache.BaseSize,
                        tint,
                        stroke,
                        fill,
                        tuning,
                        colorMode
                    )
                Next

            Finally
                canvas.Restore()
            End Try
        End Sub

        ''' <summary>
        ''' Fills first, then strokes on top. Stroke width is in path units and is scaled by the
        ''' canvas transform.
        ''' </summary>
        Private Shared Sub DrawPathLayer(
            canvas As SKCanvas,
            path As SKPath,
            cp As ColoredPath,
            baseSize As Single,
            tint As SKColor,
            stroke As SKPaint,
            fill As SKPaint,
            tuning As IconOpticalTuning,
            colorMode As IconColorMode
        )
            Dim shouldDrawFill As Boolean
            Dim fillColor As SKColor

            ResolveFill(
                cp,
                tint,
                colorMode,
                shouldDrawFill,
                fillColor
            )

            If shouldDrawFill Then
                ' Reset clears whatever the previous layer or the caller left on the shared paint
                ' before it is configured again.
                fill.Reset()
                fill.IsAntialias = True
                fill.IsDither = False
                fill.Style = SKPaintStyle.Fill
                fill.Color = fillColor
                canvas.DrawPath(path, fill)
            End If

            ' A layer with no positive stroke factor is fill-only.
            If cp.StrokeWidthFactor <= 0.0F Then Return

            stroke.Reset()
            stroke.IsAntialias = True
            stroke.IsDither = False
            stroke.Style = SKPaintStyle.Stroke
            stroke.StrokeCap = SKStrokeCap.Round
            stroke.StrokeJoin = SKStrokeJoin.Round
            ' Example: 24 × (2/24) × StrokeScale 0.98 = 1.96 path units, which is about 2.5 px at
            ' scale 1.284.
            stroke.StrokeWidth = Math.Max(0.01F, baseSize) * cp.StrokeWidthFactor * Math.Max(0.01F, tuning.StrokeScale)

            If colorMode = IconColorMode.TintAll Then
                stroke.Color = tint
            Else
                stroke.Color = If(cp.Stroke.HasValue, cp.Stroke.Value, tint)
            End If

            ' A transparent stroke colour skips the draw entirely.
            If stroke.Color.Alpha = 0 Then Return
            canvas.DrawPath(path, stroke)
        End Sub

        ''' <summary>
        ''' Decides whether a layer's fill is drawn and in which colour. Layers built by
        ''' CPFromDTabler carry a Transparent fill, so in both modes they resolve to no fill and are
        ''' stroke-only.
        ''' </summary>
        Private Shared Sub ResolveFill(
            cp As ColoredPath,
            tint As SKColor,
            colorMode As IconColorMode,
            ByRef shouldDrawFill As Boolean,
            ByRef fillColor As SKColor
        )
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

            ' With no Fill set, the tint is used.
            If Not cp.Fill.HasValue Then
                Return
            End If

            fillColor = cp.Fill.Value

            If fillColor.Alpha = 0 Then
                shouldDrawFill = False
            End If
        End Sub

        ''' <summary>
        ''' Placeholder when a kind has no usable paths: a tinted disc whose radius is a third of
        ''' the shorter side, e.g. 6.6 for a 30×20 target.
        ''' </summary>
        Private Shared Sub DrawFallbackIcon(
            canvas As SKCanvas,
            bounds As SKRect,
            tint As SKColor,
            fill As SKPaint
        )
            Dim r As Single = Math.Min(bounds.Width, bounds.Height) * 0.33F

            fill.Reset()
            fill.IsAntialias = True
            fill.IsDither = False
            fill.Style = SKPaintStyle.Fill
            fill.Color = tint

            canvas.DrawCircle(bounds.MidX, bounds.MidY, r, fill)
        End Sub

        ''' <summary>
        ''' Non-positive, NaN or infinite values become 1, so padding and offsets are never
        ''' multiplied by a meaningless scale.
        ''' </summary>
        Private Shared Function SafeDpi(dpi As Single) As Single
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then Return 1.0F
            Return dpi
        End Function

        Private Shared Function CreateAllIcon() As List(Of ColoredPath)
            Return CPListTabler(2.0F,
                "M12 3v18",
                "M3 12h18",
                "M3 5a2 2 0 0 1 2 -2h14a2 2 0 0 1 2 2v14a2 2 0 0 1 -2 2H5a2 2 0 0 1 -2 -2z"
            )
        End Function

        Private Shared Function CreateUIIcon() As List(Of ColoredPath)
            Return CPListTabler(2.0F,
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
            Return CPListTabler(2.0F,
                "M20 20a2 2 0 0 0 2 -2V8a2 2 0 0 0 -2 -2h-7.9a2 2 0 0 1 -1.69 -.9L9.6 3.9A2 2 0 0 0 7.93 3H4a2 2 0 0 0 -2 2v13a2 2 0 0 0 2 2Z",
                "M2 10h20"
            )
        End Function

        Private Shared Function CreateMediaIcon() As List(Of ColoredPath)
            Return CPListTabler(1.75F,
                "M3 9a2 2 0 0 1 2 -2h14a2 2 0 0 1 2 2v9a2 2 0 0 1 -2 2h-14a2 2 0 0 1 -2 -2l0 -9",
                "M16 3l-4 4l-4 -4"
            )
        End Function

        Private Shared Function CreateCommunicationIcon() As List(Of ColoredPath)
            Return CPListTabler(2.0F,
                "M22 17a2 2 0 0 1 -2 2H6.828a2 2 0 0 0 -1.414 .586l-2.202 2.202A.71 .71 0 0 1 2 21.286V5a2 2 0 0 1 2 -2h16a2 2 0 0 1 2 2z",
                "M12 11h.01",
                "M16 11h.01",
                "M8 11h.01"
            )
        End Function

        Private Shared Function CreateSecurityIcon() As List(Of ColoredPath)
            Return CPListTabler(2.0F,
                "M20 13c0 5 -3.5 7.5 -7.66 8.95a1 1 0 0 1 -.67 -.01C7.5 20.5 4 18 4 13V6a1 1 0 0 1 1 -1c2 0 4.5 -1.2 6.24 -2.72a1.17 1.17 0 0 1 1.52 0C14.51 3.81 17 5 19 5a1 1 0 0 1 1 1z",
                "M4.243 5.21l14.39 12.472"
            )
        End Function

        Private Shared Function CreateNetworkIcon() As List(Of ColoredPath)
            Return CPListTabler(2.0F,
                "M12 20h.01",
                "M2 8.82a15 15 0 0 1 20 0",
                "M5 12.859a10 10 0 0 1 14 0",
                "M8.5 16.429a5 5 0 0 1 7 0"
            )
        End Function

        Private Shared Function CreateDevicesIcon() As List(Of ColoredPath)
            Return CPListTabler(2.0F,
                "M3 6a2 2 0 0 1 2 -2h14a2 2 0 0 1 2 2v8a2 2 0 0 1 -2 2h-14a2 2 0 0 1 -2 -2z",
                "M2 20h20"
            )
        End Function

        Private Shared Function CreateSystemIcon() As List(Of ColoredPath)
            Return CPListTabler(2.0F,
                "M9.671 4.136a2.34 2.34 0 0 1 4.659 0a2.34 2.34 0 0 0 3.319 1.915a2.34 2.34 0 0 1 2.33 4.033a2.34 2.34 0 0 0 0 3.831a2.34 2.34 0 0 1 -2.33 4.033a2.34 2.34 0 0 0 -3.319 1.915a2.34 2.34 0 0 1 -4.659 0a2.34 2.34 0 0 0 -3.32 -1.915a2.34 2.34 0 0 1 -2.33 -4.033a2.34 2.34 0 0 0 0 -3.831A2.34 2.34 0 0 1 6.35 6.051a2.34 2.34 0 0 0 3.319 -1.915",
                "M12 9a3 3 0 1 0 0 6a3 3 0 0 0 0 -6"
            )
        End Function

        Private Shared Function CreateUnsortedIcon() As List(Of ColoredPath)
            Return CPListTabler(1.75F,
                "M3 12h18",
                "M12 21v-18",
                "M7.5 7.5l9 9",
                "M7.5 16.5l9 -9"
            )
        End Function

        ''' <summary>
        ''' Stores the width as a fraction of baseSize so that DrawPathLayer can multiply it back.
        ''' Clamping the divisor to 0.001 avoids division by zero. A transparent fill and a null
        ''' stroke make the layer stroke-only in the tint colour.
        ''' </summary>
        Private Shared Function CPFromDTabler(
            data As String,
            Optional strokeWidth As Single = 1.75F,
            Optional baseSize As Single = 24.0F
        ) As ColoredPath

            Return New ColoredPath With {
                .Data = data,
                .Fill = SKColors.Transparent,
                .Stroke = Nothing,
                .StrokeWidthFactor = strokeWidth / Math.Max(0.001F, baseSize),
                .BaseSize = baseSize
            }
        End Function

        ''' <summary>
        ''' Blank strings are skipped, so the result can hold fewer layers than arguments. Every
        ''' layer assumes a 24-unit grid.
        ''' </summary>
        Private Shared Function CPListTabler(
            strokeWidth As Single,
            ParamArray paths As String()
        ) As List(Of ColoredPath)

            Dim result As New List(Of ColoredPath)()

            If paths Is Nothing Then Return result

            For Each path In paths
                If String.IsNullOrWhiteSpace(path) Then Continue For
                result.Add(CPFromDTabler(path, strokeWidth, 24.0F))
            Next

            Return result
        End Function

    End Class

End Namespace
