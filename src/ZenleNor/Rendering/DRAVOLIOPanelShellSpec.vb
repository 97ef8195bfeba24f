' Describes one panel shell as an immutable value: pixel bounds, density, header, border and
' surface strengths, padding, and how its surface visual style and material are chosen. The
' constructor normalizes each input. Every With method builds a new spec through Copy, which fills
' unspecified values from the current instance and re-applies density to the header so the two
' never disagree. DRAVOLIOPanelShellResolvedStyle.TryCreate reads the strength and style fields,
' and MeasureSurfaceLayout serves the surface layout contract by handing a panel shell description
' to the shared size resolver.
Option Strict On

Imports SkiaSharp
Imports ZenleNor.Icons
Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Rendering

Friend NotInheritable Class DRAVOLIOPanelShellSpec
    Implements IMASSurfaceLayoutContract

    Friend ReadOnly Property BoundsPx As SKRect
    Friend ReadOnly Property Density As DRAVOLIOPanelShellDensity
    Friend ReadOnly Property Header As DRAVOLIOPanelShellHeaderSpec
    Friend ReadOnly Property BorderStrength As DRAVOLIOPanelShellStrength
    Friend ReadOnly Property SurfaceStrength As DRAVOLIOPanelShellStrength
    Friend ReadOnly Property Padding As DRAVOLIOPanelShellPadding
    Friend ReadOnly Property SurfaceVisualStyleKey As String
    Friend ReadOnly Property SurfaceMaterialKey As String
    Friend ReadOnly Property SurfaceVisualStyle As DRAVOLIOSurfaceVisualStyle

    Friend Sub New(boundsPx As SKRect,
                   Optional density As DRAVOLIOPanelShellDensity = DRAVOLIOPanelShellDensity.Normal,
                   Optional header As DRAVOLIOPanelShellHeaderSpec = Nothing,
                   Optional borderStrength As DRAVOLIOPanelShellStrength = DRAVOLIOPanelShellStrength.ThemeDefault,
                   Optional surfaceStrength As DRAVOLIOPanelShellStrength = DRAVOLIOPanelShellStrength.ThemeDefault,
                   Optional padding As DRAVOLIOPanelShellPadding? = Nothing,
                   Optional surfaceVisualStyleKey As String = "auto",
                   Optional surfaceMaterialKey As String = "auto",
                   Optional surfaceVisualStyle As DRAVOLIOSurfaceVisualStyle = Nothing)
        ' Density is normalized once up front so the same value is both stored and pushed into the
        ' header.
        Dim normalizedDensity = DRAVOLIOPanelShellValueNormalizer.NormalizeDensity(density)

        Me.BoundsPx = DRAVOLIOPanelShellValueNormalizer.NormalizeBoundsPx(boundsPx)
        Me.Density = normalizedDensity
        ' A missing header is replaced by the None header before density is applied, so
        ' WithDensity is never called on Nothing.
        Me.Header = (If(header, DRAVOLIOPanelShellHeaderSpec.None)).WithDensity(normalizedDensity)
        Me.BorderStrength = DRAVOLIOPanelShellValueNormalizer.NormalizeStrength(borderStrength)
        Me.SurfaceStrength = DRAVOLIOPanelShellValueNormalizer.NormalizeStrength(surfaceStrength)
        ' Without padding, the theme default padding is used.
        Me.Padding = If(padding, DRAVOLIOPanelShellPadding.ThemeDefault)
        Me.SurfaceVisualStyleKey = NormalizeVisualStyleKey(surfaceVisualStyleKey)
        Me.SurfaceMaterialKey = NormalizeMaterialKey(surfaceMaterialKey)
        ' The style object is stored as given and is not checked against SurfaceVisualStyleKey;
        ' TryCreate prefers this object over the key.
        Me.SurfaceVisualStyle = surfaceVisualStyle
    End Sub

    ''' <summary>
    ''' Measures the rectangular surface around its header/content layout.
    ''' </summary>
    Friend Function MeasureSurfaceLayout(context As DRAVOLIOSizeContext,
                                         availableSize As SKSize,
                                         intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASSurfaceLayoutContract.MeasureSurfaceLayout
        ' A caller-supplied context is used as is. Only without one is a default context built,
        ' with default control density, 1.0F, and a size whose unusable dimensions become
        ' unbounded. The unmodified availableSize still goes to the resolver below.
        Dim resolvedContext = If(context,
                                 New DRAVOLIOSizeContext(ResolveAvailableSurfaceSize(availableSize),
                                                    DRAVOLIOControlDensity.Default,
                                                    1.0F,
                                                    Nothing))
        ' Only the first characteristic depends on this spec: it is True when a header exists
        ' whose size has a nonzero integer value. Every other flag and measure is fixed at False,
        ' 0 or Nothing.
        Dim characteristics As New DRAVOLIOSurfaceLayoutCharacteristics(
            Header IsNot Nothing AndAlso CInt(Header.Size) <> 0,
            False,
            False,
            0.0F,
            0.0F,
            Nothing,
            False,
            Nothing)

        Return DRAVOLIOSurfaceLayoutSizeResolver.Resolve(DRAVOLIOSurfaceLayoutKind.PanelShell,
                                                    resolvedContext,
                                                    availableSize,
                                                    intent,
                                                    characteristics)
    End Function

    ''' <summary>
    ''' NaN, zero, negative and negative-infinite dimensions become positive infinity, while finite
    ''' positive values and positive infinity pass through unchanged; for example, (0, 300) becomes
    ''' (∞, 300).
    ''' </summary>
    Private Shared Function ResolveAvailableSurfaceSize(availableSize As SKSize) As SKSize
        Dim width = availableSize.Width
        Dim height = availableSize.Height

        If Single.IsNaN(width) OrElse width <= 0.0F OrElse Single.IsNegativeInfinity(width) Then
            width = Single.PositiveInfinity
        End If

        If Single.IsNaN(height) OrElse height <= 0.0F OrElse Single.IsNegativeInfinity(height) Then
            height = Single.PositiveInfinity
        End If

        Return New SKSize(width, height)
    End Function

    ''' <summary>
    ''' Create returns a builder for the bounds, whereas FromBounds returns a spec with every other
    ''' setting at its default.
    ''' </summary>
    Friend Shared Function Create(boundsPx As SKRect) As DRAVOLIOPanelShellBuilder
        Return New DRAVOLIOPanelShellBuilder(boundsPx)
    End Function

    Friend Shared Function FromBounds(boundsPx As SKRect) As DRAVOLIOPanelShellSpec
        Return New DRAVOLIOPanelShellSpec(boundsPx)
    End Function

    Friend Function WithBounds(boundsPx As SKRect) As DRAVOLIOPanelShellSpec
        Return Copy(boundsPx:=boundsPx)
    End Function

    ''' <summary>
    ''' The new density applies to the spec and its header alike.
    ''' </summary>
    Friend Function WithDensity(value As DRAVOLIOPanelShellDensity) As DRAVOLIOPanelShellSpec
        Dim normalizedDensity = DRAVOLIOPanelShellValueNormalizer.NormalizeDensity(value)

        Return Copy(density:=normalizedDensity,
                    header:=Header.WithDensity(normalizedDensity))
    End Function

    Friend Function WithHeader(headerSpec As DRAVOLIOPanelShellHeaderSpec) As DRAVOLIOPanelShellSpec
        ' Nothing resets to the None header, unlike Copy, where a Nothing header keeps the current
        ' one.
        Return Copy(header:=If(headerSpec, DRAVOLIOPanelShellHeaderSpec.None).WithDensity(Density))
    End Function

    Friend Function WithoutHeader() As DRAVOLIOPanelShellSpec
        Return Copy(header:=DRAVOLIOPanelShellHeaderSpec.None.WithDensity(Density))
    End Function

    ''' <summary>
    ''' Builds the header with the current density; for example, WithHeader("Files") gives a
    ''' normal-sized header with an empty subtitle, no icon and no close button.
    ''' </summary>
    Friend Function WithHeader(title As String,
                               Optional subtitle As String = "",
                               Optional iconKind As DRAVOLIOIconKind = DRAVOLIOIconKind.Info,
                               Optional showIcon As Boolean = False,
                               Optional showCloseButton As Boolean = False,
                               Optional size As DRAVOLIOPanelShellHeaderSize = DRAVOLIOPanelShellHeaderSize.Normal) As DRAVOLIOPanelShellSpec
        Dim headerSpec = DRAVOLIOPanelShellHeaderSpec.Create(title,
                                                        subtitle,
                                                        iconKind,
                                                        showIcon,
                                                        showCloseButton,
                                                        size,
                                                        Density)

        Return Copy(header:=headerSpec)
    End Function

    Friend Function WithHeaderSize(value As DRAVOLIOPanelShellHeaderSize) As DRAVOLIOPanelShellSpec
        ' The size is normalized before it reaches the header, and Copy then re-applies the spec's
        ' density.
        Return Copy(header:=Header.WithSize(DRAVOLIOPanelShellValueNormalizer.NormalizeHeaderSize(value)))
    End Function

    Friend Function WithStrengths(border As DRAVOLIOPanelShellStrength,
                                  surface As DRAVOLIOPanelShellStrength) As DRAVOLIOPanelShellSpec
        Return Copy(borderStrength:=DRAVOLIOPanelShellValueNormalizer.NormalizeStrength(border),
                    surfaceStrength:=DRAVOLIOPanelShellValueNormalizer.NormalizeStrength(surface))
    End Function

    Friend Function WithBorderStrength(value As DRAVOLIOPanelShellStrength) As DRAVOLIOPanelShellSpec
        Return Copy(borderStrength:=DRAVOLIOPanelShellValueNormalizer.NormalizeStrength(value))
    End Function

    Friend Function WithSurfaceStrength(value As DRAVOLIOPanelShellStrength) As DRAVOLIOPanelShellSpec
        Return Copy(surfaceStrength:=DRAVOLIOPanelShellValueNormalizer.NormalizeStrength(value))
    End Function

    ''' <summary>
    ''' Passing a key through Copy also sets the stored style object to Nothing, so a key set here
    ''' takes effect in TryCreate even if a style object was set before.
    ''' </summary>
    Friend Function WithSurfaceVisualStyleKey(styleKey As String) As DRAVOLIOPanelShellSpec
        Return Copy(surfaceVisualStyleKey:=styleKey)
    End Function

    Friend Function WithSurfaceVisualStyle(style As DRAVOLIOSurfaceVisualStyle) As DRAVOLIOPanelShellSpec
        ' Nothing returns to automatic selection: the key becomes "auto" and no style object is
        ' kept.
        If style Is Nothing Then
            Return Copy(surfaceVisualStyleKey:="auto")
        End If

        ' The key follows the style's Id, so the key and the object name the same style.
        Return Copy(surfaceVisualStyleKey:=style.Id,
                    surfaceVisualStyle:=style)
    End Function

    ''' <summary>
    ''' Passing Nothing keeps the current material key, because Copy treats Nothing as "not given";
    ''' passing "auto" returns to automatic choice.
    ''' </summary>
    Friend Function WithSurfaceMaterialKey(materialKey As String) As DRAVOLIOPanelShellSpec
        Return Copy(surfaceMaterialKey:=materialKey)
    End Function

    ''' <summary>
    ''' The three WithPadding overloads differ only in how the padding is built: one value for all
    ''' sides, horizontal and vertical values, or one value per side.
    ''' </summary>
    Friend Function WithPadding(allDip As Single) As DRAVOLIOPanelShellSpec
        Return Copy(padding:=DRAVOLIOPanelShellPadding.All(allDip))
    End Function

    Friend Function WithPadding(horizontalDip As Single,
                                verticalDip As Single) As DRAVOLIOPanelShellSpec
        Return Copy(padding:=DRAVOLIOPanelShellPadding.Symmetric(horizontalDip, verticalDip))
    End Function

    Friend Function WithPadding(leftDip As Single,
                                topDip As Single,
                                rightDip As Single,
                                bottomDip As Single) As DRAVOLIOPanelShellSpec
        Return Copy(padding:=New DRAVOLIOPanelShellPadding(leftDip, topDip, rightDip, bottomDip))
    End Function

    ''' <summary>
    ''' Nullable and reference arguments left as Nothing keep the current value, so Copy cannot
    ''' clear a field to Nothing except the style object. When a visual style key is given, the
    ''' style object becomes exactly the style argument, even if that is Nothing. Otherwise a given
    ''' style object replaces the old one and Nothing keeps it. For example,
    ''' Copy(surfaceVisualStyleKey:="x") on a spec that holds a style object yields key "x" with no
    ''' object.
    ''' </summary>
    Friend Function Copy(Optional boundsPx As SKRect? = Nothing,
                         Optional density As DRAVOLIOPanelShellDensity? = Nothing,
                         Optional header As DRAVOLIOPanelShellHeaderSpec = Nothing,
                         Optional borderStrength As DRAVOLIOPanelShellStrength? = Nothing,
                         Optional surfaceStrength As DRAVOLIOPanelShellStrength? = Nothing,
                         Optional padding As DRAVOLIOPanelShellPadding? = Nothing,
                         Optional surfaceVisualStyleKey As String = Nothing,
                         Optional surfaceMaterialKey As String = Nothing,
                         Optional surfaceVisualStyle As DRAVOLIOSurfaceVisualStyle = Nothing) As DRAVOLIOPanelShellSpec
        Dim normalizedDensity = DRAVOLIOPanelShellValueNormalizer.NormalizeDensity(
            If(density.HasValue,
               density.Value,
               Me.Density))

        ' A supplied header is re-densified too, so a header built at another density takes this
        ' spec's density.
        Dim resolvedHeader = (If(header, Me.Header)).WithDensity(normalizedDensity)
        Dim useVisualStyleKey = surfaceVisualStyleKey IsNot Nothing
        Dim useMaterialKey = surfaceMaterialKey IsNot Nothing
        ' The full constructor runs again, so the copied values pass through the same
        ' normalization as a fresh spec.
        Return New DRAVOLIOPanelShellSpec(
            If(boundsPx.HasValue, boundsPx.Value, Me.BoundsPx),
            normalizedDensity,
            resolvedHeader,
            If(borderStrength.HasValue, borderStrength.Value, Me.BorderStrength),
            If(surfaceStrength.HasValue, surfaceStrength.Value, Me.SurfaceStrength),
            If(padding.HasValue, padding.Value, Me.Padding),
            If(useVisualStyleKey, NormalizeVisualStyleKey(surfaceVisualStyleKey), Me.SurfaceVisualStyleKey),
            If(useMaterialKey, NormalizeMaterialKey(surfaceMaterialKey), Me.SurfaceMaterialKey),
            If(useVisualStyleKey, surfaceVisualStyle, If(surfaceVisualStyle IsNot Nothing, surfaceVisualStyle, Me.SurfaceVisualStyle)))
    End Function

    ''' <summary>
    ''' Visual style keys and material keys share one normalizer, each passing "auto" as its
    ''' default.
    ''' </summary>
    Private Shared Function NormalizeVisualStyleKey(value As String) As String
        Return DRAVOLIOPanelShellValueNormalizer.NormalizeKey(value, "auto")
    End Function

    Private Shared Function NormalizeMaterialKey(value As String) As String
        Return DRAVOLIOPanelShellValueNormalizer.NormalizeKey(value, "auto")
    End Function

End Class

End Namespace
