' Collects panel shell settings through a fluent builder and turns them into an immutable
' DRAVOLIOPanelShellSpec when Build is called. Every With call changes this same instance and
' returns it, so chained calls and later calls on a kept reference all share one state. The header
' spec is given the builder's density again whenever the header or the density changes, and once
' more in Build, so the header never carries a density different from the shell's. The material
' key and the material object are kept in step, and whichever of their two setters ran last
' decides both.
Option Strict On
Option Explicit On


Imports JalriRex.Icons
Imports JalriRex.Values
Imports JalriRex.General

Namespace JalriRex.Rendering

    Public NotInheritable Class DRAVOLIOPanelShellBuilder

        ''' <summary>
        ''' Bounds are in pixels, while the padding setters below take DIP values.
        ''' </summary>
        Private _boundsPx As SkiaSharp.SKRect

        Private _density As DRAVOLIOPanelShellDensity = DRAVOLIOPanelShellDensity.Normal
        Private _header As DRAVOLIOPanelShellHeaderSpec = DRAVOLIOPanelShellHeaderSpec.None
        Private _borderStrength As DRAVOLIOPanelShellStrength = DRAVOLIOPanelShellStrength.ThemeDefault
        Private _surfaceStrength As DRAVOLIOPanelShellStrength = DRAVOLIOPanelShellStrength.ThemeDefault
        Private _padding As DRAVOLIOPanelShellPadding = DRAVOLIOPanelShellPadding.ThemeDefault
        ''' <summary>
        ''' This key changes together with _surfaceMaterial; "auto" is the fallback when no key or
        ''' material is given.
        ''' </summary>
        Private _surfaceMaterialKey As String = "auto"
        Private _surfaceMaterial As IPanelShellSurfaceMaterial = Nothing

        Friend Sub New(boundsPx As SkiaSharp.SKRect)
            _boundsPx = boundsPx
        End Sub

        Public Function WithBounds(boundsPx As SkiaSharp.SKRect) As DRAVOLIOPanelShellBuilder
            _boundsPx = boundsPx
            Return Me
        End Function

        Public Function WithDensity(value As DRAVOLIOPanelShellDensity) As DRAVOLIOPanelShellBuilder
            _density = value
            ' The current header is copied with the new density; headers set later get the density
            ' from their own setter.
            _header = _header.WithDensity(value)
            Return Me
        End Function

        Public Function WithoutHeader() As DRAVOLIOPanelShellBuilder
            _header = DRAVOLIOPanelShellHeaderSpec.None.WithDensity(_density)
            Return Me
        End Function

        Public Function WithHeader(
        title As String,
        Optional subtitle As String = "",
        Optional iconKind As DRAVOLIOIconKind = DRAVOLIOIconKind.Info,
        Optional showIcon As Boolean = False,
        Optional showCloseButton As Boolean = False,
        Optional size As DRAVOLIOPanelShellHeaderSize = DRAVOLIOPanelShellHeaderSize.Normal
    ) As DRAVOLIOPanelShellBuilder
            _header = DRAVOLIOPanelShellHeaderSpec.Create(
            title,
            subtitle,
            iconKind,
            showIcon,
            showCloseButton,
            size,
            _density
        )
            Return Me
        End Function

        Public Function WithHeader(headerSpec As DRAVOLIOPanelShellHeaderSpec) As DRAVOLIOPanelShellBuilder
            ' A Nothing spec falls back to the header-less None spec, so _header is never Nothing.
            _header = If(headerSpec, DRAVOLIOPanelShellHeaderSpec.None).WithDensity(_density)
            Return Me
        End Function

        Public Function WithHeaderSize(value As DRAVOLIOPanelShellHeaderSize) As DRAVOLIOPanelShellBuilder
            ' WithSize returns a copy. ShowIcon and ShowCloseButton flags that were masked off
            ' while the size was None stay off after resizing, because Copy reads the stored
            ' values.
            _header = _header.WithSize(value).WithDensity(_density)
            Return Me
        End Function

        Public Function WithStrengths(border As DRAVOLIOPanelShellStrength, surface As DRAVOLIOPanelShellStrength) As DRAVOLIOPanelShellBuilder
            _borderStrength = border
            _surfaceStrength = surface
            Return Me
        End Function

        Public Function WithBorderStrength(value As DRAVOLIOPanelShellStrength) As DRAVOLIOPanelShellBuilder
            _borderStrength = value
            Return Me
        End Function

        Public Function WithSurfaceStrength(value As DRAVOLIOPanelShellStrength) As DRAVOLIOPanelShellBuilder
            _surfaceStrength = value
            Return Me
        End Function


        Public Function WithSurfaceMaterialKey(materialKey As String) As DRAVOLIOPanelShellBuilder
            ' A Nothing key and a whitespace-only key both end as "auto", and " frost " becomes
            ' "frost". Clearing _surfaceMaterial drops any object set earlier, so the key alone
            ' decides.
            _surfaceMaterialKey = (If(materialKey, String.Empty)).Trim()
            If _surfaceMaterialKey.Length = 0 Then
                _surfaceMaterialKey = "auto"
            End If

            _surfaceMaterial = Nothing
            Return Me
        End Function

        Friend Function WithSurfaceMaterial(material As IPanelShellSurfaceMaterial) As DRAVOLIOPanelShellBuilder
            _surfaceMaterial = material
            ' The key mirrors the material's Id, so Build hands out a matching key and object
            ' pair.
            _surfaceMaterialKey = If(material Is Nothing, "auto", material.Id)
            Return Me
        End Function

        Public Function WithPadding(allDip As Single) As DRAVOLIOPanelShellBuilder
            _padding = DRAVOLIOPanelShellPadding.All(allDip)
            Return Me
        End Function

        Public Function WithPadding(horizontalDip As Single, verticalDip As Single) As DRAVOLIOPanelShellBuilder
            _padding = DRAVOLIOPanelShellPadding.Symmetric(horizontalDip, verticalDip)
            Return Me
        End Function

        Public Function WithPadding(leftDip As Single, topDip As Single, rightDip As Single, bottomDip As Single) As DRAVOLIOPanelShellBuilder
            ' Arguments are in the order left, top, right, bottom, all in DIPs.
            _padding = New DRAVOLIOPanelShellPadding(leftDip, topDip, rightDip, bottomDip)
            Return Me
        End Function

        Public Function Build() As DRAVOLIOPanelShellSpec
            ' Density is applied to the header here once more. Each call creates a new spec from
            ' the current state, so the builder can keep being changed and built again.
            Return New DRAVOLIOPanelShellSpec(
            _boundsPx,
            _density,
            _header.WithDensity(_density),
            _borderStrength,
            _surfaceStrength,
            _padding,
            _surfaceMaterialKey,
            _surfaceMaterial
        )
        End Function

    End Class


End Namespace
