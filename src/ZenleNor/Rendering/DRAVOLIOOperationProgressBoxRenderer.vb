' Paints the container behind an operation progress box: a layered shadow, then a material surface
' whose border is drawn in the same call. Draw is the only entry point. It checks its inputs and
' opens a render scope, then pixel-snaps the bounds and resolves the corner radius and theme
' profile. It then draws the shadow before the surface so the surface covers it. The renderer owns
' one shadow painter; after Dispose, Draw does nothing. The strength, material-key and
' shadow-colour helpers match those in ProgressBarRenderer line for line.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Imports ZenleNor.Architecture
Imports ZenleNor.Controls
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Container renderer for DRAVOLIOOperationProgressBox.
    ''' It owns only:
    '''   - Container shadow
    '''   - Container material surface
    '''   - Container border
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOOperationProgressBoxRenderer
        Implements IDisposable

        ''' <summary>
        ''' The only disposable resource here; it is created once in the constructor, reused by
        ''' DrawContainerShadow on every Draw, and released by Dispose.
        ''' </summary>
        Private ReadOnly _shadow As DRAVOLIOShadowPainter
        ''' <summary>
        ''' Set by the first Dispose call; once it is True, further Dispose calls return early and
        ''' Draw returns before touching the canvas.
        ''' </summary>
        Private _disposed As Boolean

        Public Sub New()
            _shadow = New DRAVOLIOShadowPainter()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            If _shadow IsNot Nothing Then
                _shadow.Dispose()
            End If
        End Sub

        Friend Sub Draw(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            boundsPx As SKRect,
            operationContract As DRAVOLIOResolvedComponentContract,
            progressContract As DRAVOLIOResolvedComponentContract,
            materialKey As String,
            borderStrength As DRAVOLIOSurfaceStrength,
            surfaceStrength As DRAVOLIOSurfaceStrength
            )

            ' A disposed renderer, a missing canvas or a missing context makes Draw return
            ' quietly, while a missing contract throws ArgumentNullException.
            If _disposed Then Return
            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return

            If operationContract Is Nothing Then
                Throw New ArgumentNullException(NameOf(operationContract))
            End If

            If progressContract Is Nothing Then
                Throw New ArgumentNullException(NameOf(progressContract))
            End If

            ' Bounds of 2 px or less on either axis draw nothing; for example, a 100 x 2 rect
            ' returns here before any render scope is created.
            If boundsPx.Width <= 2.0F OrElse boundsPx.Height <= 2.0F Then Return

            ' The scope is built from operationContract with the three layers this renderer
            ' paints, and the same three are then required; every step after this uses
            ' progressContract instead.
            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOOperationProgressBox)(
                NameOf(DRAVOLIOOperationProgressBoxRenderer),
                operationContract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Border,
                DRAVOLIORenderLayer.Shadow
            ).RequireAnyLayer(
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Border,
                DRAVOLIORenderLayer.Shadow
            )

            ' The radius is resolved against the snapped rect rather than the raw bounds, and is
            ' then passed through SafeRadius before anything is drawn.
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim rect As SKRect = PixelSnap.SnapRectHalf(boundsPx)
            Dim radius As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(
                progressContract,
                rect,
                dpi
            )
            radius = PixelSnap.SafeRadius(radius)

            ' This one profile supplies the Auto defaults for both strength levels and, later, the
            ' shadow colour.
            Dim surfaceTheme As DRAVOLIOSurfaceThemeProfile =
                DRAVOLIOSurfaceThemeProfileResolver.Resolve(ctx)

            Dim resolvedBorderStrengthLevel As Integer =
                ResolveStrengthLevel(borderStrength, surfaceTheme, True)

            Dim resolvedSurfaceStrengthLevel As Integer =
                ResolveStrengthLevel(surfaceStrength, surfaceTheme, False)

            ' The frame strength comes only from the border level; for example, an Auto border
            ' with a theme default of 4 gives Level4.
            Dim frameStrength As DRAVOLIOSurfaceFrameStrength =
                ToFrameStrength(resolvedBorderStrengthLevel)

            ' Both helpers trim the key. Null, blank or "auto" in any case count as not explicit,
            ' but only null or blank is replaced by the platform default key, so "auto" is passed
            ' on as the key with explicitMaterial False.
            Dim explicitMaterial As Boolean =
                HasExplicitMaterialKey(materialKey)
            Dim resolvedMaterialKey As String =
                NormalizeMaterialKey(materialKey)

            ' The shadow is painted first so the surface drawn next sits on top of it.
            DrawContainerShadow(
                canvas,
                rect,
                radius,
                progressContract,
                dpi,
                surfaceTheme
            )

            ' The surface and its border are drawn in this single call, using the resolved key,
            ' both strength levels and the frame strength; this renderer has no separate border
            ' pass.
            DRAVOLIOSurfaceMaterialComponentGateway.TryDrawProgressSurface(
                canvas,
                ctx,
                rect,
                resolvedMaterialKey,
                dpi,
                radius,
                explicitMaterial,
                1.0F,
                resolvedSurfaceStrengthLevel,
                resolvedBorderStrengthLevel,
                frameStrength
            )
        End Sub

        ''' <summary>
        ''' The shadow's layer geometry comes from the contract's layered spec and its colour from
        ''' the theme, and it is drawn on the same rect and radius as the surface.
        ''' </summary>
        Private Sub DrawContainerShadow(
            canvas As SKCanvas,
            rect As SKRect,
            radius As Single,
            progressContract As DRAVOLIOResolvedComponentContract,
            dpi As Single,
            surfaceTheme As DRAVOLIOSurfaceThemeProfile
            )

            If canvas Is Nothing Then Return
            If progressContract Is Nothing Then Return

            Dim shadowSpec As DRAVOLIOLayeredShadowSpec =
                DRAVOLIOShadowResolver.ResolveLayered(progressContract)

            Dim baseShadowColor As SKColor =
                ResolveContainerShadowBase(surfaceTheme)

            _shadow.DrawLayeredShadow(
                canvas,
                rect,
                radius,
                dpi,
                baseShadowColor,
                shadowSpec
            )
        End Sub

        ''' <summary>
        ''' Returns the first theme shadow colour with a nonzero alpha, checked in this order:
        ''' Chrome.ShadowBase, Chrome.ShadowAmbient, Chrome.ShadowContact, Frame.ShadowBase. With no
        ''' theme, or with all four fully transparent, it falls back to the core ShadowBase value.
        ''' </summary>
        Private Shared Function ResolveContainerShadowBase(
            surfaceTheme As DRAVOLIOSurfaceThemeProfile
            ) As SKColor

            If surfaceTheme IsNot Nothing Then
                If surfaceTheme.Chrome.ShadowBase.Alpha <> 0 Then
                    Return surfaceTheme.Chrome.ShadowBase
                End If

                If surfaceTheme.Chrome.ShadowAmbient.Alpha <> 0 Then
                    Return surfaceTheme.Chrome.ShadowAmbient
                End If

                If surfaceTheme.Chrome.ShadowContact.Alpha <> 0 Then
                    Return surfaceTheme.Chrome.ShadowContact
                End If

                If surfaceTheme.Frame.ShadowBase.Alpha <> 0 Then
                    Return surfaceTheme.Frame.ShadowBase
                End If
            End If

            Return Values.Color.Core.ShadowBase
        End Function

        ''' <summary>
        ''' An explicit strength is cast to its integer value and clamped. Auto takes the theme's
        ''' chrome default for border or surface, also clamped. With no theme, Auto becomes 3.
        ''' </summary>
        Private Shared Function ResolveStrengthLevel(
            value As DRAVOLIOSurfaceStrength,
            surfaceTheme As DRAVOLIOSurfaceThemeProfile,
            isBorder As Boolean
            ) As Integer

            If value <> DRAVOLIOSurfaceStrength.Auto Then
                Return ClampStrength(CInt(value))
            End If

            If surfaceTheme IsNot Nothing Then
                If isBorder Then
                    Return ClampStrength(
                        surfaceTheme.Chrome.DefaultBorderStrengthLevel
                    )
                End If

                Return ClampStrength(
                    surfaceTheme.Chrome.DefaultSurfaceStrengthLevel
                )
            End If

            Return 3
        End Function

        ''' <summary>
        ''' Keeps levels within 1..6: 0 becomes 1, 9 becomes 6 and 4 stays 4.
        ''' </summary>
        Private Shared Function ClampStrength(value As Integer) As Integer
            If value < 1 Then Return 1
            If value > 6 Then Return 6
            Return value
        End Function

        Private Shared Function NormalizeMaterialKey(value As String) As String
            Dim key As String = If(value, String.Empty).Trim()

            If key.Length = 0 Then
                Return "surface.material.platform-default"
            End If

            Return key
        End Function

        Private Shared Function HasExplicitMaterialKey(value As String) As Boolean
            Dim key As String = If(value, String.Empty).Trim()

            Return (
                key.Length > 0 AndAlso
                Not String.Equals(
                    key,
                    "auto",
                    StringComparison.OrdinalIgnoreCase
                )
            )
        End Function

        ''' <summary>
        ''' The input is clamped first, so every integer maps to one of Level1..Level6; for example,
        ''' 0 gives Level1 and 7 gives Level6.
        ''' </summary>
        Private Shared Function ToFrameStrength(
            value As Integer
            ) As DRAVOLIOSurfaceFrameStrength

            Select Case ClampStrength(value)
                Case 1 : Return DRAVOLIOSurfaceFrameStrength.Level1
                Case 2 : Return DRAVOLIOSurfaceFrameStrength.Level2
                Case 3 : Return DRAVOLIOSurfaceFrameStrength.Level3
                Case 4 : Return DRAVOLIOSurfaceFrameStrength.Level4
                Case 5 : Return DRAVOLIOSurfaceFrameStrength.Level5
                Case Else : Return DRAVOLIOSurfaceFrameStrength.Level6
            End Select
        End Function

    End Class

End Namespace
