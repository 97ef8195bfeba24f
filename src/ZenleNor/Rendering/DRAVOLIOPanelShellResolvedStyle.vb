' Resolves a panel shell spec against the current theme into the fixed values needed for drawing:
' a surface theme profile, a visual style, a material key and two strength levels. TryCreate is
' the only way to build an instance. It checks its inputs, fills theme defaults for unset
' strengths, picks the visual style, and passes the material choice to ResolveMaterialKey before
' calling the private constructor. The constructor normalizes the key and clamps both levels to
' 1–6 again. A False result leaves the out style as Nothing.
Option Strict On

Imports ZenleNor.Theming

Namespace ZenleNor.Rendering

Friend NotInheritable Class DRAVOLIOPanelShellResolvedStyle
    Friend ReadOnly Property SurfaceTheme As DRAVOLIOSurfaceThemeProfile
    Friend ReadOnly Property VisualStyle As DRAVOLIOSurfaceVisualStyle
    Friend ReadOnly Property ResolvedMaterialKey As String
    Friend ReadOnly Property BorderStrengthLevel As Integer
    Friend ReadOnly Property SurfaceStrengthLevel As Integer

    ''' <summary>
    ''' Clamping here as well as in TryCreate keeps every instance's levels within 1–6, even though
    ''' TryCreate passes nonzero spec strengths through unclamped; a spec strength of 8, for
    ''' example, is stored as 6.
    ''' </summary>
    Private Sub New(surfaceTheme As DRAVOLIOSurfaceThemeProfile,
                    visualStyle As DRAVOLIOSurfaceVisualStyle,
                    resolvedMaterialKey As String,
                    borderStrengthLevel As Integer,
                    surfaceStrengthLevel As Integer)
        Me.SurfaceTheme = surfaceTheme
        Me.VisualStyle = visualStyle
        Me.ResolvedMaterialKey = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(resolvedMaterialKey)
        Me.BorderStrengthLevel = ClampStrength(borderStrengthLevel)
        Me.SurfaceStrengthLevel = ClampStrength(surfaceStrengthLevel)
    End Sub

    Friend Shared Function TryCreate(ctx As JalriRexContext,
                                     spec As DRAVOLIOPanelShellSpec,
                                     ByRef style As DRAVOLIOPanelShellResolvedStyle) As Boolean
        ' Cleared first so that every False return leaves the caller with Nothing instead of a
        ' stale value.
        style = Nothing

        If ctx Is Nothing OrElse
           ctx.Theme Is Nothing OrElse
           spec Is Nothing Then
            Return False
        End If

        Dim panelTheme = DRAVOLIOAppThemeContracts.Families(ctx.Theme).PanelShell
        If panelTheme Is Nothing Then
            Return False
        End If

        ' A spec strength whose integer value is 0 takes the theme's chrome default, clamped here;
        ' a default of 9 becomes 6. A nonzero spec value is kept as is and clamped later by the
        ' constructor.
        Dim borderStrengthLevel = If(CInt(spec.BorderStrength) = 0,
                                     ClampStrength(panelTheme.Chrome.DefaultBorderStrength),
                                     CInt(spec.BorderStrength))

        Dim surfaceStrengthLevel = If(CInt(spec.SurfaceStrength) = 0,
                                      ClampStrength(panelTheme.Chrome.DefaultSurfaceStrength),
                                      CInt(spec.SurfaceStrength))

        ' A style object on the spec wins, and the key is looked up in the registry only without
        ' one; if both give Nothing, the whole resolve fails.
        Dim visualStyle = If(spec.SurfaceVisualStyle,
                             DRAVOLIOSurfaceVisualStyleRegistry.Resolve(spec.SurfaceVisualStyleKey))

        If visualStyle Is Nothing Then
            Return False
        End If

        Dim resolvedMaterialKey = ResolveMaterialKey(spec.SurfaceMaterialKey, visualStyle, borderStrengthLevel)
        Dim surfaceTheme = DRAVOLIOSurfaceThemeProfileResolver.Resolve(ctx)

        style = New DRAVOLIOPanelShellResolvedStyle(surfaceTheme,
                                               visualStyle,
                                               resolvedMaterialKey,
                                               borderStrengthLevel,
                                               surfaceStrengthLevel)

        Return True
    End Function

    Private Shared Function ResolveMaterialKey(materialKey As String,
                                               visualStyle As DRAVOLIOSurfaceVisualStyle,
                                               borderStrengthLevel As Integer) As String
        ' Null becomes empty before trimming, so Nothing, blank text and "auto" in any casing all
        ' count as no explicit key.
        Dim normalizedMaterialKey = If(materialKey, String.Empty).Trim()
        Dim hasExplicitMaterialKey = normalizedMaterialKey.Length > 0 AndAlso
                                     Not String.Equals(normalizedMaterialKey,
                                                       "auto",
                                                       StringComparison.OrdinalIgnoreCase)

        ' From TryCreate, which rejects a missing style, this takes the style's own material key;
        ' the platform-default key covers a Nothing style.
        If Not hasExplicitMaterialKey Then
            normalizedMaterialKey = If(visualStyle IsNot Nothing,
                                       visualStyle.SurfaceMaterialKey,
                                       "surface.material.platform-default")
        End If

        ' The flag tells the gateway whether the key came from the spec or from the fallback, and
        ' it is passed together with the border level.
        Return DRAVOLIOSurfaceMaterialComponentGateway.ResolvePanelShellRuntimeMaterialKey(
            normalizedMaterialKey,
            borderStrengthLevel,
            hasExplicitMaterialKey)
    End Function

    Private Shared Function ToFrameStrength(value As Integer) As DRAVOLIOSurfaceFrameStrength
        ' The input is clamped first, so 0 or less maps to Level1 and 6 or more to Level6; for
        ' example, 9 becomes 6 and then Level6.
        Select Case ClampStrength(value)
            Case 1
                Return DRAVOLIOSurfaceFrameStrength.Level1
            Case 2
                Return DRAVOLIOSurfaceFrameStrength.Level2
            Case 3
                Return DRAVOLIOSurfaceFrameStrength.Level3
            Case 4
                Return DRAVOLIOSurfaceFrameStrength.Level4
            Case 5
                Return DRAVOLIOSurfaceFrameStrength.Level5
            Case Else
                Return DRAVOLIOSurfaceFrameStrength.Level6
        End Select
    End Function

    ''' <summary>
    ''' Keeps strength levels in the inclusive range 1–6: -3 gives 1, 4 stays 4, and 12 gives 6.
    ''' </summary>
    Private Shared Function ClampStrength(value As Integer) As Integer
        If value < 1 Then
            Return 1
        End If

        If value > 6 Then
            Return 6
        End If

        Return value
    End Function

End Class

End Namespace
