' Collects the settings of a panel shell through chained calls on one mutable instance, and Build
' turns them into a DRAVOLIOPanelShellSpec. Bounds, density, header size, strengths and keys pass
' through DRAVOLIOPanelShellValueNormalizer as they are set, while padding values are stored as
' given. The header spec is re-stamped with the current density whenever the header or the density
' changes, and again in Build, so WithDensity and the header setters can be called in any order.
' The visual style object and its key are kept paired, so setting one resets or derives the other.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports SkiaSharp

Namespace ZenleNor.Rendering

Friend NotInheritable Class DRAVOLIOPanelShellBuilder

    Private _boundsPx As SKRect
    ''' <summary>
    ''' These defaults reach Build when the matching setter is never called: normal density, no
    ''' header, theme-default strengths and padding, and "auto" keys.
    ''' </summary>
    Private _density As DRAVOLIOPanelShellDensity = DRAVOLIOPanelShellDensity.Normal
    Private _header As DRAVOLIOPanelShellHeaderSpec = DRAVOLIOPanelShellHeaderSpec.None
    Private _borderStrength As DRAVOLIOPanelShellStrength = DRAVOLIOPanelShellStrength.ThemeDefault
    Private _surfaceStrength As DRAVOLIOPanelShellStrength = DRAVOLIOPanelShellStrength.ThemeDefault
    Private _padding As DRAVOLIOPanelShellPadding = DRAVOLIOPanelShellPadding.ThemeDefault
    Private _surfaceVisualStyleKey As String = "auto"
    ''' <summary>
    ''' Holds a style object only when WithSurfaceVisualStyle supplied one; setting a key by string
    ''' puts it back to Nothing, so Build then passes only the key.
    ''' </summary>
    Private _surfaceVisualStyle As DRAVOLIOSurfaceVisualStyle = Nothing
    Private _surfaceMaterialKey As String = "auto"

    Friend Sub New(boundsPx As SKRect)
        _boundsPx = DRAVOLIOPanelShellValueNormalizer.NormalizeBoundsPx(boundsPx)
    End Sub

    ''' <summary>
    ''' Each setter changes this instance and returns it, so a builder reused for several Build
    ''' calls carries earlier settings forward.
    ''' </summary>
    Friend Function WithBounds(boundsPx As SKRect) As DRAVOLIOPanelShellBuilder
        _boundsPx = DRAVOLIOPanelShellValueNormalizer.NormalizeBoundsPx(boundsPx)
        Return Me
    End Function

    Friend Function WithDensity(value As DRAVOLIOPanelShellDensity) As DRAVOLIOPanelShellBuilder
        _density = DRAVOLIOPanelShellValueNormalizer.NormalizeDensity(value)
        ' Re-applies the new density to the header that is already set, so a header chosen before
        ' the density still matches it.
        _header = _header.WithDensity(_density)
        Return Me
    End Function

    Friend Function WithoutHeader() As DRAVOLIOPanelShellBuilder
        _header = DRAVOLIOPanelShellHeaderSpec.None.WithDensity(_density)
        Return Me
    End Function

    Friend Function WithHeader(
        title As String,
        Optional subtitle As String = "",
        Optional iconKind As ZenleNor.Icons.DRAVOLIOIconKind = ZenleNor.Icons.DRAVOLIOIconKind.Info,
        Optional showIcon As Boolean = False,
        Optional showCloseButton As Boolean = False,
        Optional size As DRAVOLIOPanelShellHeaderSize = DRAVOLIOPanelShellHeaderSize.Normal) As DRAVOLIOPanelShellBuilder

        _header = DRAVOLIOPanelShellHeaderSpec.Create(
            title,
            subtitle,
            iconKind,
            showIcon,
            showCloseButton,
            size,
            _density)

        Return Me
    End Function

    Friend Function WithHeader(headerSpec As DRAVOLIOPanelShellHeaderSpec) As DRAVOLIOPanelShellBuilder
        ' A Nothing spec becomes the no-header spec rather than staying Nothing, so there is
        ' always a header to stamp with the density.
        _header = (If(headerSpec, DRAVOLIOPanelShellHeaderSpec.None)).WithDensity(_density)
        Return Me
    End Function

    Friend Function WithHeaderSize(value As DRAVOLIOPanelShellHeaderSize) As DRAVOLIOPanelShellBuilder
        ' Keeps the title, icon and other header settings and replaces only the size, then
        ' restores the current density.
        _header = _header.WithSize(DRAVOLIOPanelShellValueNormalizer.NormalizeHeaderSize(value)).WithDensity(_density)
        Return Me
    End Function

    Friend Function WithStrengths(
        border As DRAVOLIOPanelShellStrength,
        surface As DRAVOLIOPanelShellStrength) As DRAVOLIOPanelShellBuilder

        _borderStrength = DRAVOLIOPanelShellValueNormalizer.NormalizeStrength(border)
        _surfaceStrength = DRAVOLIOPanelShellValueNormalizer.NormalizeStrength(surface)
        Return Me
    End Function

    Friend Function WithBorderStrength(value As DRAVOLIOPanelShellStrength) As DRAVOLIOPanelShellBuilder
        _borderStrength = DRAVOLIOPanelShellValueNormalizer.NormalizeStrength(value)
        Return Me
    End Function

    Friend Function WithSurfaceStrength(value As DRAVOLIOPanelShellStrength) As DRAVOLIOPanelShellBuilder
        _surfaceStrength = DRAVOLIOPanelShellValueNormalizer.NormalizeStrength(value)
        Return Me
    End Function

    Friend Function WithSurfaceVisualStyleKey(styleKey As String) As DRAVOLIOPanelShellBuilder
        ' A key the normalizer rejects falls back to "auto"; the style object is dropped because
        ' it may no longer match the new key.
        _surfaceVisualStyleKey = DRAVOLIOPanelShellValueNormalizer.NormalizeKey(styleKey, "auto")
        _surfaceVisualStyle = Nothing
        Return Me
    End Function

    Friend Function WithSurfaceVisualStyle(style As DRAVOLIOSurfaceVisualStyle) As DRAVOLIOPanelShellBuilder
        _surfaceVisualStyle = style
        ' The key is derived from the style's Id, so a Nothing style returns both fields to the
        ' "auto" state.
        _surfaceVisualStyleKey = If(style Is Nothing, "auto", style.Id)
        Return Me
    End Function

    Friend Function WithSurfaceMaterialKey(materialKey As String) As DRAVOLIOPanelShellBuilder
        _surfaceMaterialKey = DRAVOLIOPanelShellValueNormalizer.NormalizeKey(materialKey, "auto")
        Return Me
    End Function

    ''' <summary>
    ''' None of the padding overloads normalizes its values; they reach DRAVOLIOPanelShellPadding
    ''' unchanged.
    ''' </summary>
    Friend Function WithPadding(allDip As Single) As DRAVOLIOPanelShellBuilder
        _padding = DRAVOLIOPanelShellPadding.All(allDip)
        Return Me
    End Function

    Friend Function WithPadding(horizontalDip As Single, verticalDip As Single) As DRAVOLIOPanelShellBuilder
        _padding = DRAVOLIOPanelShellPadding.Symmetric(horizontalDip, verticalDip)
        Return Me
    End Function

    Friend Function WithPadding(leftDip As Single, topDip As Single, rightDip As Single, bottomDip As Single) As DRAVOLIOPanelShellBuilder
        _padding = New DRAVOLIOPanelShellPadding(leftDip, topDip, rightDip, bottomDip)
        Return Me
    End Function

    ''' <summary>
    ''' The header gets the density applied one last time, so the header and density in the spec
    ''' agree no matter the order of the earlier calls.
    ''' </summary>
    Friend Function Build() As DRAVOLIOPanelShellSpec
        Return New DRAVOLIOPanelShellSpec(
            _boundsPx,
            _density,
            _header.WithDensity(_density),
            _borderStrength,
            _surfaceStrength,
            _padding,
            _surfaceVisualStyleKey,
            _surfaceMaterialKey,
            _surfaceVisualStyle)
    End Function

End Class

End Namespace
