' Holds the settings for one panel shell: pixel bounds, density, header, border and surface
' strength, padding, and a surface material chosen by key and optionally by instance. No member
' changes an existing instance; every With method builds a new spec through Copy, which takes each
' argument left out from the current spec. The constructor normalizes what it stores: the header
' is brought to the spec's density, a missing padding becomes the theme default, and the material
' key is trimmed, with a blank key turning into "auto". Create hands out a builder, while
' FromBounds gives a finished spec with every default.
Imports SkiaSharp

Namespace JalriRex.Rendering

    ''' <summary>
    ''' DRAVOLIOPanelShellSpec
    ''' Semantic visual contract for a panelised DRAVOLIO surface.
    '''
    ''' The spec orchestrates frame/surface/logo visuals without owning content
    ''' layout.  Building blocks remain composable and independently usable.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOPanelShellSpec

        Public ReadOnly Property BoundsPx As SKRect
        Public ReadOnly Property Density As DRAVOLIOPanelShellDensity
        Public ReadOnly Property Header As DRAVOLIOPanelShellHeaderSpec
        Public ReadOnly Property BorderStrength As DRAVOLIOPanelShellStrength
        Public ReadOnly Property SurfaceStrength As DRAVOLIOPanelShellStrength
        Public ReadOnly Property Padding As DRAVOLIOPanelShellPadding
        ''' <summary>
        ''' Always trimmed and non-empty; "auto" stands for a blank or missing key.
        ''' </summary>
        Public ReadOnly Property SurfaceMaterialKey As String
        ''' <summary>
        ''' May be Nothing. When set through WithSurfaceMaterial, the key beside it equals the
        ''' material's own Id.
        ''' </summary>
        Friend ReadOnly Property SurfaceMaterial As IPanelShellSurfaceMaterial

        Friend Sub New(boundsPx As SKRect,
                       Optional density As DRAVOLIOPanelShellDensity = DRAVOLIOPanelShellDensity.Normal,
                       Optional header As DRAVOLIOPanelShellHeaderSpec = Nothing,
                       Optional borderStrength As DRAVOLIOPanelShellStrength = DRAVOLIOPanelShellStrength.ThemeDefault,
                       Optional surfaceStrength As DRAVOLIOPanelShellStrength = DRAVOLIOPanelShellStrength.ThemeDefault,
                       Optional padding As DRAVOLIOPanelShellPadding? = Nothing,
                       Optional surfaceMaterialKey As String = "auto",
                       Optional surfaceMaterial As IPanelShellSurfaceMaterial = Nothing)
            Me.BoundsPx = boundsPx
            Me.Density = density
            ' A missing header falls back to DRAVOLIOPanelShellHeaderSpec.None. Either way the
            ' header is passed through WithDensity with this spec's density, so the two stay in
            ' step.
            Me.Header = If(header, DRAVOLIOPanelShellHeaderSpec.None) _
                           .WithDensity(density)
            Me.BorderStrength = borderStrength
            Me.SurfaceStrength = surfaceStrength
            ' Padding arrives as a nullable structure, so Nothing selects
            ' DRAVOLIOPanelShellPadding.ThemeDefault.
            Me.Padding = If(padding, DRAVOLIOPanelShellPadding.ThemeDefault)
            Me.SurfaceMaterialKey = NormalizeMaterialKey(surfaceMaterialKey)
            Me.SurfaceMaterial = surfaceMaterial
        End Sub

        ''' <summary>
        ''' Returns a DRAVOLIOPanelShellBuilder for these bounds rather than a finished spec.
        ''' </summary>
        Public Shared Function Create(boundsPx As SKRect) As DRAVOLIOPanelShellBuilder
            Return New DRAVOLIOPanelShellBuilder(boundsPx)
        End Function

        Public Shared Function FromBounds(boundsPx As SKRect) As DRAVOLIOPanelShellSpec
            Return New DRAVOLIOPanelShellSpec(boundsPx)
        End Function

        Public Function WithBounds(boundsPx As SKRect) As DRAVOLIOPanelShellSpec
            Return Copy(boundsPx:=boundsPx)
        End Function

        ''' <summary>
        ''' Passes the header along at the new density so Header and Density stay in step; Copy
        ''' applies the same density to it once more.
        ''' </summary>
        Public Function WithDensity(value As DRAVOLIOPanelShellDensity) As DRAVOLIOPanelShellSpec
            Return Copy(density:=value,
                        header:=Header.WithDensity(value))
        End Function

        ''' <summary>
        ''' Nothing is turned into DRAVOLIOPanelShellHeaderSpec.None here, because passing Nothing
        ''' to Copy would keep the current header instead of clearing it.
        ''' </summary>
        Public Function WithHeader(headerSpec As DRAVOLIOPanelShellHeaderSpec) As DRAVOLIOPanelShellSpec
            Return Copy(header:=If(headerSpec, DRAVOLIOPanelShellHeaderSpec.None) _
                                .WithDensity(Density))
        End Function

        Public Function WithoutHeader() As DRAVOLIOPanelShellSpec
            Return Copy(header:=DRAVOLIOPanelShellHeaderSpec.None.WithDensity(Density))
        End Function

        Public Function WithHeader(title As String,
                                   Optional subtitle As String = "",
                                   Optional iconKind As Icons.DRAVOLIOIconKind = Icons.DRAVOLIOIconKind.Info,
                                   Optional showIcon As Boolean = False,
                                   Optional showCloseButton As Boolean = False,
                                   Optional size As DRAVOLIOPanelShellHeaderSize = DRAVOLIOPanelShellHeaderSize.Normal) As DRAVOLIOPanelShellSpec
            ' The header is built at the spec's current density; a later WithDensity call
            ' re-applies density to it.
            Dim h = DRAVOLIOPanelShellHeaderSpec.Create(title,
                                                   subtitle,
                                                   iconKind,
                                                   showIcon,
                                                   showCloseButton,
                                                   size,
                                                   Density)
            Return Copy(header:=h)
        End Function

        ''' <summary>
        ''' Copy passes the resized header through WithDensity, so a size change cannot take the
        ''' header off the spec's density.
        ''' </summary>
        Public Function WithHeaderSize(value As DRAVOLIOPanelShellHeaderSize) As DRAVOLIOPanelShellSpec
            Return Copy(header:=Header.WithSize(value))
        End Function

        Public Function WithStrengths(border As DRAVOLIOPanelShellStrength,
                                      surface As DRAVOLIOPanelShellStrength) As DRAVOLIOPanelShellSpec
            Return Copy(borderStrength:=border, surfaceStrength:=surface)
        End Function

        Public Function WithBorderStrength(value As DRAVOLIOPanelShellStrength) As DRAVOLIOPanelShellSpec
            Return Copy(borderStrength:=value)
        End Function

        Public Function WithSurfaceStrength(value As DRAVOLIOPanelShellStrength) As DRAVOLIOPanelShellSpec
            Return Copy(surfaceStrength:=value)
        End Function

        ''' <summary>
        ''' Because a key is given, Copy sets SurfaceMaterial to Nothing, so any material instance
        ''' set earlier is dropped. A blank key becomes "auto".
        ''' </summary>
        Public Function WithSurfaceMaterialKey(materialKey As String) As DRAVOLIOPanelShellSpec
            Return Copy(surfaceMaterialKey:=materialKey)
        End Function

        ''' <summary>
        ''' Keeps key and instance in step. Nothing resets them to "auto" and no instance; otherwise
        ''' the key becomes material.Id, normalized by Copy.
        ''' </summary>
        Friend Function WithSurfaceMaterial(material As IPanelShellSurfaceMaterial) As DRAVOLIOPanelShellSpec
            If material Is Nothing Then
                Return Copy(surfaceMaterialKey:="auto",
                            surfaceMaterial:=Nothing)
            End If

            Return Copy(surfaceMaterialKey:=material.Id,
                        surfaceMaterial:=material)
        End Function

        ''' <summary>
        ''' The three WithPadding overloads differ only in how the DRAVOLIOPanelShellPadding value
        ''' is built before it goes to Copy.
        ''' </summary>
        Public Function WithPadding(allDip As Single) As DRAVOLIOPanelShellSpec
            Return Copy(padding:=DRAVOLIOPanelShellPadding.All(allDip))
        End Function

        Public Function WithPadding(horizontalDip As Single,
                                    verticalDip As Single) As DRAVOLIOPanelShellSpec
            Return Copy(padding:=DRAVOLIOPanelShellPadding.Symmetric(horizontalDip,
                                                                verticalDip))
        End Function

        Public Function WithPadding(leftDip As Single,
                                    topDip As Single,
                                    rightDip As Single,
                                    bottomDip As Single) As DRAVOLIOPanelShellSpec
            Return Copy(padding:=New DRAVOLIOPanelShellPadding(leftDip,
                                                          topDip,
                                                          rightDip,
                                                          bottomDip))
        End Function

        ''' <summary>
        ''' Every parameter defaults to Nothing, meaning "keep the current value". Nullable value
        ''' types let a setting left out be told apart from a real value. As a result, Copy can
        ''' never clear the header, and it clears the material instance only when a key is also
        ''' given.
        ''' </summary>
        Friend Function Copy(Optional boundsPx As SKRect? = Nothing,
                             Optional density As DRAVOLIOPanelShellDensity? = Nothing,
                             Optional header As DRAVOLIOPanelShellHeaderSpec = Nothing,
                             Optional borderStrength As DRAVOLIOPanelShellStrength? = Nothing,
                             Optional surfaceStrength As DRAVOLIOPanelShellStrength? = Nothing,
                             Optional padding As DRAVOLIOPanelShellPadding? = Nothing,
                             Optional surfaceMaterialKey As String = Nothing,
                             Optional surfaceMaterial As IPanelShellSurfaceMaterial = Nothing) As DRAVOLIOPanelShellSpec
            ' Density is resolved first because the header must be normalized against the final
            ' density, not the old one.
            Dim resolvedDensity = If(density, Me.Density)
            Dim normalizedHeader = If(header, Me.Header) _
                                   .WithDensity(resolvedDensity)
            ' A given key decides the material too. With a key, the instance is exactly what was
            ' passed, even Nothing; without one, a passed instance wins, and otherwise the current
            ' one is kept. For example, Copy(surfaceMaterialKey:="material.soft-mist") clears
            ' SurfaceMaterial, while Copy(surfaceMaterial:=m) keeps the old key beside m.
            Dim hasMaterialKey = (surfaceMaterialKey IsNot Nothing)

            Return New DRAVOLIOPanelShellSpec(boundsPx:=If(boundsPx, Me.BoundsPx),
                                         density:=resolvedDensity,
                                         header:=normalizedHeader,
                                         borderStrength:=If(borderStrength, Me.BorderStrength),
                                         surfaceStrength:=If(surfaceStrength, Me.SurfaceStrength),
                                         padding:=If(padding, Me.Padding),
                                         surfaceMaterialKey:=If(hasMaterialKey,
                                                                NormalizeMaterialKey(surfaceMaterialKey),
                                                                Me.SurfaceMaterialKey),
                                         surfaceMaterial:=If(hasMaterialKey,
                                                             surfaceMaterial,
                                                             If(surfaceMaterial, Me.SurfaceMaterial)))
        End Function

        ''' <summary>
        ''' Nothing and whitespace both end as "auto". Other keys are trimmed but keep their case,
        ''' so "  material.soft-mist " becomes "material.soft-mist".
        ''' </summary>
        Private Shared Function NormalizeMaterialKey(value As String) As String
            Dim normalized = If(value, String.Empty).Trim()
            If normalized.Length = 0 Then Return "auto"
            Return normalized
        End Function

    End Class

End Namespace
