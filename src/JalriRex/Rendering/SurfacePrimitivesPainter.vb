' Dispatches surface painting for components to six material painters that it creates in its
' constructor and releases once in Dispose, and adds shared geometry, color and key helpers. The
' contract-driven acrylic, button and card draw methods follow one path: stop if disposed, return
' silently on a missing canvas or theme context, throw on a missing contract, call
' AssertConsumable, snap the rect through TryResolveBaseRect, then resolve the radius from the
' contract and pass it through SafeRadius. Only then do they hand the snapped rect to a painter.
' The acrylic paths first derive colors from the theme's surface colors, adjusted by the intensity
' profile of the contract's surface family. Spec structures defined here are copied field by field
' into the matching painter spec on each call.
#Region "JalriRex.Rendering.SurfacePrimitivesPainter"

Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Diagnostics
Imports SkiaSharp
Imports JalriRex.General
Imports JalriRex.Theming
Imports JalriRex.Values
Imports JalriRex.Values.CommonEnums
Imports JalriRex.Architecture
Imports JalriRex.Diagnostics.DRAVOLIOExceptionSilencer

Namespace JalriRex.Rendering

    ''' <summary>
    ''' Orchestrates "surface + shadow" painting for components.
    ''' 
    ''' This class does NOT own material implementations; it only dispatches to material painters:
    '''   - Buttons   -> Soft Chrome
    '''   - Chips/pills/segmented -> Soft Chip
    '''   - Acrylic-backed cards/panels -> Cool Acrylic
    '''   - Inputs    -> Input Field
    '''   - Elevated/plain (card, panel)
    '''   - Crystal Ice (glass diagnostics)
    '''
    ''' SSOT rules enforced here:
    '''  - DPI-correct strokes via dpi-safe rect inset (PathInset)
    '''  - Stable radius via DRAVOLIO resolvers (no ad-hoc radius math)
    '''  - ThemeContext owns caches/backbuffers; SKPaints are local to painter primitives
    ''' </summary>
    Friend NotInheritable Class SurfacePrimitivesPainter
        Implements IDisposable

        ''' <summary>
        ''' Set once by Dispose and never cleared. Each instance draw method checks it first,
        ''' directly or through the method it forwards to, so calls after disposal draw nothing
        ''' instead of touching disposed painters.
        ''' </summary>
        Private _disposed As Boolean

        ' Material painters (implementations only; no cross-calls to SurfacePrimitivesPainter)
        Private ReadOnly _coolAcrylic As CoolAcrylicMaterialPainter
        ''' <summary>
        ''' Soft chip painter, used by the segmented chip base and by the chip body and chip FX
        ''' methods. Like the other painter fields it is created in the constructor and is readonly,
        ''' so it is only released through Dispose.
        ''' </summary>
        Private ReadOnly _chip As SoftChipMaterialPainter
        ''' <summary>
        ''' Soft chrome painter, shared by DrawButtonSurface for the full button material and by
        ''' DrawSurfaceBarFx for the bar effect layer.
        ''' </summary>
        Private ReadOnly _chrome As SoftChromeMaterialPainter
        ''' <summary>
        ''' Input field painter. DrawInputBaseFlat and DrawInputSurface forward their arguments to
        ''' it without snapping the rect.
        ''' </summary>
        Private ReadOnly _inputField As InputFieldMaterialPainter
        ''' <summary>
        ''' Elevated surface painter, reached only through DrawCardSurface after its surface family
        ''' check.
        ''' </summary>
        Private ReadOnly _elevated As PremiumElevatedSurfacePainter
        ''' <summary>
        ''' Crystal Ice painter, reached only through the two DrawCrystalIce methods, which pass the
        ''' caller's rect and radius through unchanged.
        ''' </summary>
        Private ReadOnly _crystalIce As CrystalIceMaterialPainter

        ''' <summary>
        ''' All six painters are created eagerly here, so none of the readonly fields is Nothing for
        ''' the lifetime of the instance, and the draw methods call them without null checks.
        ''' </summary>
        Public Sub New()
            _coolAcrylic = New CoolAcrylicMaterialPainter()
            _chip = New SoftChipMaterialPainter()
            _chrome = New SoftChromeMaterialPainter()
            _inputField = New InputFieldMaterialPainter()
            _elevated = New PremiumElevatedSurfacePainter()
            _crystalIce = New CrystalIceMaterialPainter()
        End Sub

        ''' <summary>
        ''' Idempotent: the flag is set before any painter is released, so a second call returns at
        ''' once and no painter is disposed twice.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            ' Each painter goes through SafeDisposeObject, so an exception from one Dispose is
            ' handed to Swallow and the painters after it are still released.
            SafeDisposeObject(_coolAcrylic)
            SafeDisposeObject(_chip)
            SafeDisposeObject(_chrome)
            SafeDisposeObject(_inputField)
            SafeDisposeObject(_elevated)
            SafeDisposeObject(_crystalIce)
        End Sub

        ''' <summary>
        ''' Small helper to keep your debug silencing. Avoid empty catch blocks.
        ''' </summary>
#Region "Dispose only helper"

        ''' <summary>
        ''' Returns on Nothing and hands any exception from Dispose to Swallow, so the catch block
        ''' is never empty.
        ''' </summary>
        Private Shared Sub SafeDisposeObject(ByVal obj As IDisposable)
            If obj Is Nothing Then Return
            Try
                obj.Dispose()
            Catch ex As Exception
                Swallow(ex)
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Centralized ring tier metrics. Prefer this over raw SurfaceRing.GetMetrics calls.
        ''' </summary>
#Region "Ring tier base rail helpers"

        ''' <summary>
        ''' Sanitizes dpi through SafeDpi, then requests metrics with -1 for the four trailing
        ''' arguments, exactly as TryResolveBaseRect does. Callers therefore get the same metrics
        ''' the draw methods use for that dpi.
        ''' </summary>
        Public Shared Function ComputeRingMetrics(ByVal dpi As Single) As SurfaceRing.Metrics
            dpi = PixelSnap.SafeDpi(dpi)
            Return SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
        End Function

        ''' <summary>
        ''' Pass-through to SurfaceRing.SnapBaseRect. Combined with ComputeRingMetrics it reproduces
        ''' the base rect that TryResolveBaseRect hands to the painters, so a component can align
        ''' its own drawing with the painted surface.
        ''' </summary>
        Public Shared Function SnapRectToRingBase(r As SKRect, m As SurfaceRing.Metrics) As SKRect
            Return SurfaceRing.SnapBaseRect(r, m)
        End Function

#End Region

        ''' <summary>
        ''' SSOT radius wrappers: keep ALL radius computation behind DRAVOLIO resolvers.
        ''' </summary>
#Region "Radius helpers (SSOT wrappers)"

        ''' <summary>
        ''' A Nothing contract throws ArgumentNullException before AssertConsumable runs. The result
        ''' comes straight from the resolver. The draw methods in this class pass it through
        ''' PixelSnap.SafeRadius afterwards, so a caller that wants the radius they actually draw
        ''' with has to apply SafeRadius as well.
        ''' </summary>
        Public Shared Function ResolveSurfaceRadiusPx(ByVal contract As DRAVOLIOResolvedComponentContract, ByVal rBase As SKRect, ByVal dpi As Single) As Single
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()
            Return DRAVOLIORadiusResolver.ResolveSurfacePx(contract, rBase, dpi)
        End Function

        ''' <summary>
        ''' Same guards as ResolveSurfaceRadiusPx, but delegates to the resolver's interaction
        ''' radius for the given base rect and dpi.
        ''' </summary>
        Public Shared Function ResolveInteractionRadiusPx(ByVal contract As DRAVOLIOResolvedComponentContract, ByVal rBase As SKRect, ByVal dpi As Single) As Single
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()
            Return DRAVOLIORadiusResolver.ResolveInteractionPx(contract, rBase, dpi)
        End Function

        ''' <summary>
        ''' Same guards again, delegating to the shadow radius. Surface, interaction and shadow
        ''' radii for one contract therefore all come from the same resolver.
        ''' </summary>
        Public Shared Function ResolveShadowRadiusPx(ByVal contract As DRAVOLIOResolvedComponentContract, ByVal rBase As SKRect, ByVal dpi As Single) As Single
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()
            Return DRAVOLIORadiusResolver.ResolveShadowPx(contract, rBase, dpi)
        End Function

        ''' <summary>
        ''' Forwards to CornerRadii.ResolveInsetRadiusPx, the same function BuildStrokeRoundRectInfo
        ''' uses for rim strokes. A caller that insets a shape by the same amount gets a radius that
        ''' matches the painted rim.
        ''' </summary>
        Public Shared Function ResolveInsetRadiusPx(ByVal radiusPx As Single, ByVal insetPx As Single) As Single
            Return CornerRadii.ResolveInsetRadiusPx(radiusPx, insetPx)
        End Function

#End Region

        ''' <summary>
        ''' Palette resolver used by cards/panels (acrylic materials).
        ''' </summary>
#Region "Acrylic theme palette resolver (local)"

        ''' <summary>
        ''' Filled only by TryResolveAcrylicThemePalette. Top, Mid, Bot and Wash feed the acrylic
        ''' body. The two border colors feed the rim and are replaced by Transparent in
        ''' DrawPanelShellAcrylicBody_NoShadow.
        ''' </summary>
        Friend Structure AcrylicPalette
            Public Top As SkiaSharp.SKColor
            Public Mid As SkiaSharp.SKColor
            Public Bot As SkiaSharp.SKColor
            Public Wash As SkiaSharp.SKColor
            Public BorderOuter As SkiaSharp.SKColor
            Public BorderInner As SkiaSharp.SKColor
        End Structure

        ''' <summary>
        ''' Acrylic palette resolution (single-element):
        ''' 1) base palette by theme family
        ''' 2) DRAVOLIO surface intensity profile (semantic modifiers)
        ''' 3) shared chrome foundation tuning
        ''' 4) return one resolved palette
        ''' </summary>
        Friend Shared Function TryResolveAcrylicThemePalette(ByVal ctx As ThemeContext,
                                                         ByVal contract As DRAVOLIOResolvedComponentContract,
                                                         ByRef pal As AcrylicPalette) As Boolean
            ' Reset first so that every False return leaves pal at its default value. A missing
            ' context returns False before the contract is checked, so a Nothing context with a
            ' Nothing contract yields False rather than an exception.
            pal = Nothing

            If ctx Is Nothing Then Return False
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()

            Dim th As IAppTheme = ctx.Theme
            ' A context without a theme, or a theme without a surface theme, also yields False.
            ' DrawAcrylicSurface then draws nothing and has no fallback palette.
            If th Is Nothing Then Return False

            Dim t As IAcrylicSurfaceTheme = th.Surface
            If t Is Nothing Then Return False

#Region "SSOT profile resolution"

            ' The profile is chosen by the contract's surface family. Its emphasis, anchor, sheen
            ' and border strengths below decide how far each theme color is moved.
            Dim sp As SurfaceIntensityProfiles.AcrylicSurfaceIntensityProfile = SurfaceIntensityProfiles.ResolveAcrylic(contract.SurfaceFamily)

            Dim topCol As SKColor = t.SurfaceTop
            Dim midCol As SKColor = t.SurfaceMid
            Dim botCol As SKColor = t.SurfaceBot
            Dim washCol As SKColor = t.MaterialWash

            Dim bOuter As SKColor = t.BorderOuter
            Dim bInner As SKColor = t.BorderInner

            ' A zero alpha counts as an unset border, whatever its RGB. The outer rim then falls
            ' back to the theme's primary text color at alpha 52 and the inner rim to white at
            ' alpha 34, before the strength scaling below.
            If bOuter.Alpha = 0 Then
                bOuter = ColorMath.WithAlpha(th.TextColors.PrimaryText, 52)
            End If

            If bInner.Alpha = 0 Then
                bInner = ColorMath.WithAlpha(SKColors.White, 34)
            End If

            ' Top band emphasis lightens three colors by different amounts. With TopBandEmphasis
            ' 0.5 the Mix factors toward white are 0.05 for the top, 0.02 for the middle and 0.03
            ' for the wash.
            If sp.TopBandEmphasis > 0.0F Then
                topCol = ColorMath.Mix(topCol, SKColors.White, sp.TopBandEmphasis * 0.1F)
                midCol = ColorMath.Mix(midCol, SKColors.White, sp.TopBandEmphasis * 0.04F)
                washCol = ColorMath.Mix(washCol, SKColors.White, sp.TopBandEmphasis * 0.06F)
            End If

            ' Mixes the bottom color toward the TowardBlack result of itself at 0.22, by
            ' BottomAnchorStrength times 0.2. A strength of 1 gives a factor of 0.2; a strength of
            ' 0 or less skips the step.
            If sp.BottomAnchorStrength > 0.0F Then
                botCol = ColorMath.Mix(botCol, ColorMath.TowardBlack(botCol, 0.22F), sp.BottomAnchorStrength * 0.2F)
            End If

            ' Runs after the top band step, so the wash can be lifted toward white twice. With
            ' SheenStrength 0.5 this second factor is 0.06. Both the flag and a positive strength
            ' are required.
            If sp.UseTopSheen AndAlso sp.SheenStrength > 0.0F Then
                washCol = ColorMath.Mix(washCol, SKColors.White, sp.SheenStrength * 0.12F)
            End If

            ' Scales border alpha by 0.72 plus 0.56 times the strength: strength 0 gives 0.72, 0.5
            ' gives 1.0 and 1 gives 1.28. Alpha 52 at strength 1 becomes CInt(66.56) = 67. Alpha
            ' 220 at strength 1 would be 282 and is clamped to 255, so the byte conversion cannot
            ' overflow.
            bOuter = ColorMath.WithAlpha(bOuter, CByte(Math.Max(0, Math.Min(255, CInt(bOuter.Alpha * (0.72F + (sp.OuterBorderStrength * 0.56F)))))))
            bInner = ColorMath.WithAlpha(bInner, CByte(Math.Max(0, Math.Min(255, CInt(bInner.Alpha * (0.72F + (sp.InnerBorderStrength * 0.56F)))))))

            ' Built only after all adjustments, so pal is either fully resolved or left at its
            ' default.
            pal = New AcrylicPalette() With {
            .Top = topCol,
            .Mid = midCol,
            .Bot = botCol,
            .Wash = washCol,
            .BorderOuter = bOuter,
            .BorderInner = bInner
        }

            Return True
#End Region
        End Function

#End Region

        ''' <summary>
        ''' Size and dpi are quantized to integers so that float noise does not defeat equality. The
        ''' key is built by BuildSizeDpiKey and compared field by field in SizeDpiKeyEquals.
        ''' </summary>
        Friend Structure SizeDpiKey
            Public W As Integer
            Public H As Integer
            Public Dpi100 As Integer
        End Structure

        ''' <summary>
        ''' Holds only the four body colors. Borders are not part of it, so two palettes that differ
        ''' only in their rim colors compare equal through AcrylicColorKeyEquals.
        ''' </summary>
        Friend Structure AcrylicColorKey
            Public Top As SKColor
            Public Mid As SKColor
            Public Bot As SKColor
            Public Wash As SKColor
        End Structure

        ''' <summary>
        ''' Internal helper that normalizes a base rect and returns ring metrics + base rect.
        ''' It also enforces DPI-safe rect sanitization.
        ''' </summary>
#Region "Base rect resolver (internal)"

        ''' <summary>
        ''' dpi is ByRef: the caller's variable is replaced by the SafeDpi result. That is why each
        ''' draw method passes that same variable on to the radius resolver and the painter after
        ''' this call. m and baseRect are assigned even when the result is False.
        ''' </summary>
        Friend Shared Function TryResolveBaseRect(ByVal r As SKRect,
                                              ByRef dpi As Single,
                                              ByRef m As SurfaceRing.Metrics,
                                              ByRef baseRect As SKRect) As Boolean

            dpi = PixelSnap.SafeDpi(dpi)
            m = SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)

            baseRect = SurfaceRing.SnapBaseRect(r, m)
            ' False when the snapped rect is 1 px or less in either direction, for example a bar
            ' 0.8 px tall. Every draw method that calls this returns without drawing in that case.
            Return Not (baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F)
        End Function

#End Region

#Region "Public structs (support API)"

        ''' <summary>
        ''' Result of BuildStrokeRoundRectInfo. When HasValue is False, Rect is empty, Radius is 0
        ''' and the stroke should be skipped. StrokeWidth then still holds the width that was passed
        ''' in, not the 1 px floor.
        ''' </summary>
        Friend Structure StrokeRoundRectInfo
            Public Rect As SKRect
            Public Radius As Single
            Public StrokeWidth As Single
            Public HasValue As Boolean
        End Structure

        ''' <summary>
        ''' Copied field for field into SoftChromeMaterialPainter.SoftChromeBarFxSpec by
        ''' DrawSurfaceBarFx. The Dip fields are handed over unscaled, together with the dpi.
        ''' </summary>
        Friend Structure SurfaceBarFxSpec
            Public TopLift As SKColor
            Public Sheen As SKColor
            Public Base As SKColor
            Public BottomShade As SKColor

            Public InnerHighlightBase As SKColor
            Public InnerShadowBase As SKColor
            Public ShadowBase As SKColor

            Public BulgeAlpha As Byte
            Public SpecularAlpha As Byte
            Public ShadowAlpha As Byte

            Public SpecularBandHDip As Single
            Public SpecularTopPadDip As Single

            Public ShadowDyDip As Single
            Public ShadowSigmaDip As Single
            Public ShadowCasterHDip As Single
        End Structure

        ''' <summary>
        ''' Mirrors the six fields of SoftChipMaterialSpec. It is built by BuildChipBaseSpec through
        ''' the chip painter's builder and converted back into a painter spec on each chip draw.
        ''' </summary>
        Friend Structure ChipBaseSpec
            Public Top As SKColor
            Public Bot As SKColor
            Public MidT As Single

            Public TopAlpha As Byte
            Public MidAlpha As Byte
            Public BotAlpha As Byte
        End Structure

        ''' <summary>
        ''' Locked wash and inner gloss values. Only the six-argument DrawChipFx overload reads it,
        ''' copying every field verbatim into SoftChipMaterialFxSpec.
        ''' </summary>
        Friend Structure ChipFxSpec
            Public WashColor As SKColor
            Public WashAlpha As Byte

            Public InnerGlossColor As SKColor
            Public InnerGlossAlpha As Byte
            Public InnerGlossFadeT As Single

            Public InnerInsetMul As Single
            Public InnerRadMul As Single
        End Structure

#End Region

        ''' <summary>
        ''' Builds a DPI-safe stroke rect/radius for a rim stroke inside a base rect.
        ''' </summary>
        Friend Shared Function BuildStrokeRoundRectInfo(ByVal baseRect As SKRect,
                                                        ByVal baseRadius As Single,
                                                        ByVal dpi As Single,
                                                        ByVal edgeInsetPx As Single,
                                                        ByVal strokeWidthPx As Single) As StrokeRoundRectInfo
            ' Preset to the no-value state so that both early returns hand back a consistent empty
            ' result.
            Dim info As StrokeRoundRectInfo = Nothing
            info.Rect = SKRect.Empty
            info.Radius = 0.0F
            info.StrokeWidth = strokeWidthPx
            info.HasValue = False

            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Return info

            ' Floors the stroke at 1 px, so a requested 0.5 px stroke is drawn 1 px wide.
            ' PathInset receives this floored width.
            Dim strokeW As Single = Math.Max(1.0F, strokeWidthPx)
            ' Only SnapStepPx is used from these metrics, to snap the inset rect to the same grid
            ' step the ring metrics define.
            Dim m As SurfaceRing.Metrics = SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            ' One inset value drives both the rect and the radius, which keeps the rim concentric
            ' with the base shape.
            Dim inset As Single = PixelSnap.PathInset(edgeInsetPx, strokeW)
            Dim strokeRect As SKRect = PixelSnap.SnapRect(PixelSnap.InsetAll(baseRect, inset), m.SnapStepPx)
            ' An inset that eats the rect leaves less than 1 px of area, so no stroke is reported.
            If Not PixelSnap.HasArea(strokeRect, 1.0F) Then Return info

            info.Rect = strokeRect
            info.Radius = CornerRadii.ResolveInsetRadiusPx(baseRadius, inset)
            info.StrokeWidth = strokeW
            info.HasValue = True
            Return info
        End Function

#Region "Internal helpers"

        ''' <summary>
        ''' Quantizes dpi to hundredths for key comparison, so 1.5 gives 150. CInt rounds to
        ''' nearest, so tiny float differences collapse to the same key.
        ''' </summary>
        Friend Shared Function ToDpi100(ByVal dpi As Single) As Integer
            Return CInt(dpi * 100.0F)
        End Function

        ''' <summary>
        ''' CInt rounds half to even, and the result is floored at 1. For example, 0.3 gives 1, 12.5
        ''' gives 12 and 13.5 gives 14, so a zero or negative size still produces a usable key.
        ''' </summary>
        Friend Shared Function ToRoundedPxInt(ByVal v As Single) As Integer
            Return Math.Max(1, CInt(v))
        End Function

        ''' <summary>
        ''' Like Clamp01, but the caller chooses the result for NaN and infinity.
        ''' SanitizeUnitSingle(NaN, 0.5) returns 0.5. Both functions clamp -0.2 to 0 and 1.7 to 1.
        ''' </summary>
        Friend Shared Function SanitizeUnitSingle(ByVal v As Single, ByVal fallbackValue As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return fallbackValue
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

        ''' <summary>
        ''' Non-finite input maps to 0, so Clamp01 of positive infinity is 0, not 1.
        ''' </summary>
        Friend Shared Function Clamp01(ByVal v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

        Friend Shared Function WithAlphaByte(ByVal c As SKColor, ByVal a As Byte) As SKColor
            Return New SKColor(c.Red, c.Green, c.Blue, a)
        End Function

        ''' <summary>
        ''' ByRef, so the caller's variable is set to Nothing in the Finally even when Dispose
        ''' throws. A later call cannot dispose the same shader again through that variable. Unlike
        ''' SafeDisposeObject, the exception still propagates.
        ''' </summary>
        Friend Shared Sub DisposeShader(ByRef sh As SKShader)
            If sh Is Nothing Then Return
            Try
                sh.Dispose()
            Finally
                sh = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Saves the canvas, intersects the clip with an antialiased round rect and runs drawAction
        ''' inside it. RestoreToCount in the Finally removes the clip even if drawAction throws. A
        ''' Nothing canvas or action draws nothing.
        ''' </summary>
        Friend Shared Sub WithClipRoundRect(ByVal canvas As SKCanvas,
                                         ByVal r As SKRect,
                                         ByVal radiusPx As Single,
                                         ByVal drawAction As Action)
            If canvas Is Nothing OrElse drawAction Is Nothing Then Return
            Dim save As Integer = canvas.Save()
            Try
                ' The path only has to live until ClipPath has been applied, so it is disposed
                ' before drawAction runs.
                Using clip As New SKPath()
                    clip.AddRoundRect(r, radiusPx, radiusPx)
                    canvas.ClipPath(clip, SKClipOperation.Intersect, True)
                End Using
                drawAction()
            Finally
                canvas.RestoreToCount(save)
            End Try
        End Sub

        ''' <summary>
        ''' Moves the origin to the base rect's top-left corner and gives drawAction a rect of the
        ''' same size at the origin. A base of (40, 20, 140, 60) becomes a translation of 40, 20 and
        ''' a local rect of (0, 0, 100, 40). The transform is undone in the Finally.
        ''' </summary>
        Friend Shared Sub WithTranslatedLocalRect(ByVal canvas As SKCanvas,
                                               ByVal baseRect As SKRect,
                                               ByVal drawAction As Action(Of SKRect))
            If canvas Is Nothing OrElse drawAction Is Nothing Then Return
            Dim save As Integer = canvas.Save()
            Try
                canvas.Translate(baseRect.Left, baseRect.Top)
                Dim localRect As New SKRect(0, 0, baseRect.Width, baseRect.Height)
                drawAction(localRect)
            Finally
                canvas.RestoreToCount(save)
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' For example, a 120.4 by 32.6 rect at dpi 1.25 gives W 120, H 33 and Dpi100 125.
        ''' </summary>
        Friend Shared Function BuildSizeDpiKey(ByVal r As SKRect, ByVal dpi As Single) As SizeDpiKey
            Return New SizeDpiKey() With {
                .W = ToRoundedPxInt(r.Width),
                .H = ToRoundedPxInt(r.Height),
                .Dpi100 = ToDpi100(dpi)
            }
        End Function

        Friend Shared Function BuildAcrylicColorKey(ByVal topCol As SKColor,
                                             ByVal midCol As SKColor,
                                             ByVal botCol As SKColor,
                                             ByVal wash As SKColor) As AcrylicColorKey
            Return New AcrylicColorKey() With {
                .Top = topCol,
                .Mid = midCol,
                .Bot = botCol,
                .Wash = wash
            }
        End Function

        Friend Shared Function SizeDpiKeyEquals(ByVal a As SizeDpiKey, ByVal b As SizeDpiKey) As Boolean
            Return (a.W = b.W AndAlso a.H = b.H AndAlso a.Dpi100 = b.Dpi100)
        End Function

        ''' <summary>
        ''' Uses SkiaSharp's SKColor equality, so all four colors must match in every channel,
        ''' including alpha.
        ''' </summary>
        Friend Shared Function AcrylicColorKeyEquals(ByVal a As AcrylicColorKey, ByVal b As AcrylicColorKey) As Boolean
            Return (a.Top = b.Top AndAlso
                a.Mid = b.Mid AndAlso
                a.Bot = b.Bot AndAlso
                a.Wash = b.Wash)
        End Function

        ' Zentrale Input-Box (Flat) --------------------------
        ''' <summary>
        ''' Zeichnet Input-Chrome (Flat) – SSOT-konform, Contract only.
        ''' </summary>
        Public Sub DrawInputBaseFlat(ByVal canvas As SKCanvas,
                             ByVal ctx As ThemeContext,
                             ByVal r As SKRect,
                             ByVal dpi As Single,
                             ByVal isDisabled As Boolean,
                             ByVal contract As DRAVOLIOResolvedComponentContract)

            ' A Nothing contract throws. Otherwise canvas, ctx, r and dpi are forwarded untouched,
            ' so unlike the acrylic and button paths this wrapper neither snaps the rect nor
            ' resolves a radius.
            If _disposed Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()
            _inputField.DrawInputFieldMaterial_Flat(canvas, ctx, r, dpi, isDisabled, contract)
        End Sub

        ' Input Surface -------------------------------------
        ''' <summary>
        ''' Draws a textbox surface (Fluent-inspired + premium bevel):
        ''' Input-box chrome – SSOT-conform, no shadow, no border, contract-only.
        ''' </summary>
        Public Sub DrawInputSurface(ByVal canvas As SKCanvas,
                                 ByVal ctx As ThemeContext,
                                 ByVal r As SKRect,
                                 ByVal dpi As Single,
                                 ByVal isHover As Boolean,
                                 ByVal isPressed As Boolean,
                                 ByVal hasFocus As Boolean,
                                 ByVal isDisabled As Boolean,
                                 ByVal contract As DRAVOLIOResolvedComponentContract,
                                 Optional isReadOnly As Boolean = False)

            ' Same guard pattern as DrawInputBaseFlat. The hover, pressed, focus and disabled
            ' flags and the optional read-only flag go to the input field painter as given;
            ' read-only is False when omitted.
            If _disposed Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()
            _inputField.DrawInputFieldMaterial(canvas, ctx, r, dpi, isHover, isPressed, hasFocus, isDisabled, contract, isReadOnly)
        End Sub

        ' Chevron down nice ------------------------------------
        ''' <summary>
        ''' Computes the chevron rect anchored inside the right SEGMENT of an input base rect.
        ''' This is SSOT: input painter and combobox painter must share this anchor.
        ''' </summary>
        Public Shared Function ComputeChevronDownGlyphRect(ByVal rBase As SKRect, ByVal dpi As Single) As SKRect
            ' dpi acts as a scale factor on dip values: a 28 dip segment flush with the right edge
            ' and full height, with an 18 dip square centered in it. When the sanitized dpi is 1.5
            ' and rBase is (0, 0, 200, 36), the segment is (158, 0, 200, 36) and the glyph rect is
            ' (165.5, 4.5, 192.5, 31.5).
            dpi = PixelSnap.SafeDpi(dpi)

            Dim w As Single = 28.0F * dpi
            Dim seg As New SKRect(rBase.Right - w, rBase.Top, rBase.Right, rBase.Bottom)

            Dim s As Single = 18.0F * dpi
            Return New SKRect(seg.MidX - s / 2.0F, seg.MidY - s / 2.0F, seg.MidX + s / 2.0F, seg.MidY + s / 2.0F)
        End Function

        ''' <summary>
        ''' Draws a polished chevron-down caret (line art, Fluent-ish).
        ''' Must be used for BOTH Input-TextBox and ComboBox to stay visually consistent.
        ''' </summary>
        Public Sub DrawChevronDown(ByVal canvas As SKCanvas,
                                    ByVal ctx As ThemeContext,
                                    ByVal glyphRect As SKRect,
                                    ByVal dpi As Single,
                                    ByVal isDisabled As Boolean)

            ' Returns silently after disposal, on a missing canvas or context, on a glyph rect of
            ' 1 px or less, or on a missing input theme. Nothing is thrown here.
            If _disposed Then Return
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If glyphRect.Width <= 1.0F OrElse glyphRect.Height <= 1.0F Then Return
            dpi = PixelSnap.SafeDpi(dpi)
            Dim it As IInputTheme = ctx.InputTheme : If it Is Nothing Then Return

            ' The disabled state uses the disabled text color as is. Otherwise the normal color's
            ' alpha is capped at 220, so an opaque color is drawn at alpha 220.
            Dim cGlyph As SKColor = If(isDisabled, it.Text.Disabled, it.Text.Normal)
            If Not isDisabled AndAlso cGlyph.Alpha > 220 Then cGlyph = cGlyph.WithAlpha(220)

            ' The horizontal inset is 6 dip and the top offset 7 dip; the bottom offset is 85
            ' percent of the top offset. With dpi 1.5 and the 27 px glyph above, the inset is 9,
            ' the top offset 10.5 and the bottom offset 8.925, so the V is 9 px wide and about 7.6
            ' px tall.
            Dim inset As Single = (10.0F * dpi) * 0.60F
            Dim yTop As Single = (10.0F * dpi) * 0.70F

            Dim x0 As Single = glyphRect.Left + inset
            Dim x1 As Single = glyphRect.Right - inset
            Dim xm As Single = glyphRect.MidX
            Dim y0 As Single = glyphRect.Top + yTop
            Dim y1 As Single = glyphRect.Bottom - (yTop * 0.85F)

            ' A 1.6 dip stroke, floored at 1 px for small scales. At dpi 0.5 the 0.8 px result
            ' becomes 1 px.
            Dim strokeW As Single = Math.Max(1.6F * dpi, 1.0F)

            ' Round caps and joins give the open V a rounded tip and rounded ends. The paint lives
            ' only for this draw.
            Using ps As New SKPaint() With {
    .IsAntialias = True,
    .IsDither = True,
    .Style = SKPaintStyle.Stroke,
    .StrokeCap = SKStrokeCap.Round,
    .StrokeJoin = SKStrokeJoin.Round,
    .StrokeWidth = strokeW,
    .Color = cGlyph
}
                ' An open three-point path: left top, down to the center bottom, then back up to
                ' the right top. It is stroked, not filled.
                Using chev As New SKPath()
                    chev.MoveTo(x0, y0)
                    chev.LineTo(xm, y1)
                    chev.LineTo(x1, y0)
                    canvas.DrawPath(chev, ps)
                End Using
            End Using
        End Sub

        '' ------------------------------------------------------------
        ''' <summary>
        ''' SSOT: Cool Acrylic (Variant A) – MAIN acrylic path (no shadow).
        ''' - Full acrylic body + material wash + glass specular + premium rim
        ''' - No external shadow.
        ''' </summary>
        Public Sub DrawAcrylicSurface(ByVal canvas As SKCanvas,
                               ByVal ctx As ThemeContext,
                               ByVal r As SKRect,
                               ByVal dpi As Single,
                               ByVal contract As DRAVOLIOResolvedComponentContract)

            ' A missing canvas or context returns silently before the contract is checked, so only
            ' a drawable call throws on a Nothing contract. The rect size test also runs before
            ' AssertConsumable.
            If _disposed Then Return
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
            contract.AssertConsumable()

            Dim m As SurfaceRing.Metrics
            Dim baseRect As SKRect
            ' Snaps r and sanitizes dpi. The radius is then resolved against the snapped rect, not
            ' the raw one.
            If Not TryResolveBaseRect(r, dpi, m, baseRect) Then Return
            Dim radius As Single = ResolveSurfaceRadiusPx(contract, baseRect, dpi)
            radius = PixelSnap.SafeRadius(radius)

            Dim pal As AcrylicPalette
            ' When no palette can be resolved, nothing is drawn; there is no fallback color set.
            If TryResolveAcrylicThemePalette(ctx, contract, pal) Then
                _coolAcrylic.DrawCoolAcrylicMaterial_NoShadow(canvas, baseRect, radius, dpi, contract.SurfaceFamily, pal.Top, pal.Mid, pal.Bot, pal.Wash, pal.BorderOuter, pal.BorderInner)
            End If

        End Sub

        ' ----------------------------------------------------------------------
        ' Explicit acrylic path (used when a component clamps its own acrylic)
        ' ----------------------------------------------------------------------
        Public Sub DrawAcrylicSurfaceExplicit(ByVal canvas As SKCanvas,
                                     ByVal r As SKRect,
                                     ByVal dpi As Single,
                                     ByVal fam As SurfaceFamily,
                                     ByVal radius As Single,
                                     ByVal topCol As SKColor,
                                     ByVal midCol As SKColor,
                                     ByVal botCol As SKColor,
                                     ByVal wash As SKColor,
                                     ByVal borderOuter As SKColor,
                                     ByVal borderInner As SKColor)

            ' No contract and no theme are involved. The caller's radius only goes through
            ' SafeRadius, and the six colors are used as given. None of the zero-alpha border
            ' fallbacks or intensity profile adjustments of the contract path apply.
            If _disposed Then Return
            If canvas Is Nothing Then Return
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

            Dim m As SurfaceRing.Metrics
            Dim baseRect As SKRect
            ' The rect is still snapped, so explicit and contract-driven acrylic surfaces land on
            ' the same pixel grid.
            If Not TryResolveBaseRect(r, dpi, m, baseRect) Then Return

            radius = PixelSnap.SafeRadius(radius)

            _coolAcrylic.DrawCoolAcrylicMaterial_NoShadow(canvas, baseRect, radius, dpi, fam,
                                                      topCol, midCol, botCol, wash,
                                                      borderOuter, borderInner)
        End Sub

        ''' <summary>
        ''' Crystal Ice diagnostics (Glas-Diagnostik): full acrylic material (no shadow).
        ''' Intended for premium glass surfaces like titlebar and PremiumMessageBox.
        ''' </summary>
        Public Sub DrawCrystalIceMaterial_NoShadow(ByVal canvas As SKCanvas,
                                                ByVal baseRect As SKRect,
                                                ByVal radius As Single,
                                                ByVal dpi As Single,
                                                ByVal fam As SurfaceFamily,
                                                ByVal topCol As SKColor,
                                                ByVal midCol As SKColor,
                                                ByVal botCol As SKColor,
                                                ByVal wash As SKColor,
                                                ByVal borderOuter As SKColor,
                                                ByVal borderInner As SKColor)
            ' Neither snaps the rect nor adjusts the radius, so callers pass an already resolved
            ' base rect and radius.
            If _disposed Then Return
            If canvas Is Nothing Then Return
            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Return
            _crystalIce.DrawCrystalIceMaterial_NoShadow(canvas, baseRect, radius, dpi, fam, topCol, midCol, botCol, wash, borderOuter, borderInner)
        End Sub

        ''' <summary>
        ''' Crystal Ice diagnostics body-only variant (no rim, no shadow).
        ''' </summary>
        Public Sub DrawCrystalIceBody_NoShadow(ByVal canvas As SKCanvas,
                                            ByVal baseRect As SKRect,
                                            ByVal radius As Single,
                                            ByVal dpi As Single,
                                            ByVal fam As SurfaceFamily,
                                            ByVal topCol As SKColor,
                                            ByVal midCol As SKColor,
                                            ByVal botCol As SKColor,
                                            ByVal wash As SKColor)
            ' Same checks as the full Crystal Ice call, but without border colors, so only the
            ' body is handed to the painter.
            If _disposed Then Return
            If canvas Is Nothing Then Return
            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Return
            _crystalIce.DrawCrystalIceBody_NoShadow(canvas, baseRect, radius, dpi, fam, topCol, midCol, botCol, wash)
        End Sub

        ''' <summary>
        ''' Builds the button chrome surface spec from the theme once per call-site.
        ''' SSOT: callers pass either theme fields OR a spec, never pass a pile of SKColors.
        ''' </summary>
        Friend Structure ButtonSurfaceSpec
            ''' <summary>
            ''' The nine fields match SoftChromeMaterialSpec one to one. Both BuildButtonSurfaceSpec
            ''' overloads and DrawButtonSurface copy them across by name.
            ''' </summary>
            Public FillTop As SKColor
            Public FillBottom As SKColor
            Public BorderOuter As SKColor
            Public BorderInner As SKColor
            Public InnerHighlight As SKColor
            Public InnerShade As SKColor
            Public MaterialWash As SKColor
            Public BodyGlow As SKColor
            Public TopSheen As SKColor
        End Structure

        ''' <summary>
        ''' A plain copy of the nine theme colors with no state applied. DrawButtonSurface draws
        ''' these exactly as given.
        ''' </summary>
        Friend Shared Function BuildButtonSurfaceSpec(ByVal theme As ButtonSurfaceTheme) As ButtonSurfaceSpec
            Return New ButtonSurfaceSpec() With {
                .FillTop = theme.FillTop,
                .FillBottom = theme.FillBottom,
                .BorderOuter = theme.BorderOuter,
                .BorderInner = theme.BorderInner,
                .InnerHighlight = theme.InnerHighlight,
                .InnerShade = theme.InnerShade,
                .MaterialWash = theme.MaterialWash,
                .BodyGlow = theme.BodyGlow,
                .TopSheen = theme.TopSheen
            }
        End Function

        ''' <summary>
        ''' Builds a state-morphed ButtonSurfaceSpec from theme + InteractionState.
        ''' Builds the theme base spec and morphs its colors via SoftChromeMaterialPainter.MorphSoftChromeSpecByState
        ''' AND lifts the interaction progress scalar into Hover/Press slots.
        ''' Progress system OFF  → InteractionState=None → all scalars=0 → no morph.
        ''' Progress system ON   → Hover/Press can now express liveness via scalar lift.
        ''' 'Painting stays passiv; motion state is consumed, not interpreted.'
        ''' </summary>
        Friend Shared Function BuildButtonSurfaceSpec(ByVal theme As ButtonSurfaceTheme,
                                              ByVal state As InteractionState) As ButtonSurfaceSpec
            ' 1. Theme-complete base spec (static theme colors, no state correctness path)
            Dim baseSpec As ButtonSurfaceSpec = BuildButtonSurfaceSpec(theme)

            ' 2. Rebuild as SoftChromeMaterialSpec so we can call MorphSoftChromeSpecByState
            Dim sc As SoftChromeMaterialPainter.SoftChromeMaterialSpec
            ' Starting from Nothing gives the structure its default value, so any member not
            ' copied below stays at its default before the morph.
            sc = Nothing
            sc.FillTop = baseSpec.FillTop
            sc.FillBottom = baseSpec.FillBottom
            sc.BorderOuter = baseSpec.BorderOuter
            sc.BorderInner = baseSpec.BorderInner
            sc.InnerHighlight = baseSpec.InnerHighlight
            sc.InnerShade = baseSpec.InnerShade
            sc.MaterialWash = baseSpec.MaterialWash
            sc.BodyGlow = baseSpec.BodyGlow
            sc.TopSheen = baseSpec.TopSheen

            ' 3. Apply state-driven color morph (lifts progress scalar into Hover/Press automatically)
            sc = SoftChromeMaterialPainter.MorphSoftChromeSpecByState(sc, state)

            ' 4. Return as ButtonSurfaceSpec
            Return New ButtonSurfaceSpec() With {
                .FillTop = sc.FillTop,
                .FillBottom = sc.FillBottom,
                .BorderOuter = sc.BorderOuter,
                .BorderInner = sc.BorderInner,
                .InnerHighlight = sc.InnerHighlight,
                .InnerShade = sc.InnerShade,
                .MaterialWash = sc.MaterialWash,
                .BodyGlow = sc.BodyGlow,
                .TopSheen = sc.TopSheen
            }
        End Function

        ' Button ---------------------------------------------
        ''' <summary>
        ''' Public: zeichnet eine Button-Surface primär mit SoftChromeMaterialPainter (Chrome).
        ''' Buttons nutzen Chrome – kein Acrylic, kein Schatten.
        ''' </summary>
        Public Sub DrawButtonSurface(ByVal canvas As SKCanvas,
                              ByVal ctx As ThemeContext,
                              ByVal r As SKRect,
                              ByVal dpi As Single,
                              ByVal contract As DRAVOLIOResolvedComponentContract,
                              ByVal spec As ButtonSurfaceSpec)

            ' Guard order: disposal and a missing canvas or context return silently, a Nothing
            ' contract throws, a rect of 1 px or less returns, and only then is the contract
            ' asserted.
            If _disposed Then Return
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
            contract.AssertConsumable()

            Dim m As SurfaceRing.Metrics
            Dim baseRect As SKRect
            If Not TryResolveBaseRect(r, dpi, m, baseRect) Then Return
            Dim radius As Single = ResolveSurfaceRadiusPx(contract, baseRect, dpi)
            radius = PixelSnap.SafeRadius(radius)

            ' A new chrome spec is built from spec on every call. No state morph happens here, so
            ' hover or pressed looks come only from a spec built with the InteractionState
            ' overload.
            _chrome.DrawSoftChromeMaterial(canvas, baseRect, radius, dpi, New SoftChromeMaterialPainter.SoftChromeMaterialSpec() With {
                .FillTop = spec.FillTop,
                .FillBottom = spec.FillBottom,
                .BorderOuter = spec.BorderOuter,
                .BorderInner = spec.BorderInner,
                .InnerHighlight = spec.InnerHighlight,
                .InnerShade = spec.InnerShade,
                .MaterialWash = spec.MaterialWash,
                .BodyGlow = spec.BodyGlow,
                .TopSheen = spec.TopSheen
            })
        End Sub

        ' Card ------------------------------------------------
        ''' <summary>
        ''' Public: zeichnet eine Card-Surface (Elevated) für Card/PreviewCard-Familien.
        ''' </summary>
        Public Sub DrawCardSurface(ByVal canvas As SKCanvas,
                                   ByVal ctx As ThemeContext,
                                   ByVal r As SKRect,
                                   ByVal dpi As Single,
                                   ByVal contract As DRAVOLIOResolvedComponentContract,
                                   ByVal v As CardVisualStyle)

            If _disposed Then Return
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
            contract.AssertConsumable()

            ' Families other than Card and PreviewCard return without drawing. This check comes
            ' after AssertConsumable, so an unusable contract still fails here.
            If contract.SurfaceFamily <> SurfaceFamily.Card AndAlso contract.SurfaceFamily <> SurfaceFamily.PreviewCard Then Return

            Dim m As SurfaceRing.Metrics
            Dim baseRect As SKRect
            If Not TryResolveBaseRect(r, dpi, m, baseRect) Then Return
            Dim radius As Single = ResolveSurfaceRadiusPx(contract, baseRect, dpi)
            radius = PixelSnap.SafeRadius(radius)

            ' The elevated painter receives the context and the visual style directly, so its
            ' colors are chosen there, not resolved in this class.
            _elevated.DrawElevatedSurface(canvas, ctx, baseRect, radius, dpi, v)
        End Sub

        ''' <summary>
        ''' Public: Button-Basis-Surface aus dem Surface-Theme (Cool-Acrylic-Material, kein Schatten).
        ''' </summary>
        Public Sub DrawButtonBaseSurface_NoAcrylic(ByVal canvas As SKCanvas,
                                                   ByVal ctx As ThemeContext,
                                                   ByVal r As SKRect,
                                                   ByVal dpi As Single,
                                                   ByVal contract As DRAVOLIOResolvedComponentContract)

            ' Draws through the cool acrylic painter, with colors resolved inline rather than
            ' through TryResolveAcrylicThemePalette. The mix factors differ, there is no sheen
            ' step, the wash is unchanged and there is no border strength scaling. The outer
            ' border fallback comes from Values.Color.Core.Ink instead of the theme's text color.
            If _disposed Then Return
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
            contract.AssertConsumable()

            Dim th As IAppTheme = ctx.Theme
            ' A Nothing theme makes t Nothing through the null-conditional access. A missing theme
            ' and a missing surface theme therefore both return before the rect is snapped.
            Dim t As IAcrylicSurfaceTheme = th?.Surface
            If t Is Nothing Then Return

            Dim m As SurfaceRing.Metrics
            Dim baseRect As SKRect
            If Not TryResolveBaseRect(r, dpi, m, baseRect) Then Return
            Dim radius As Single = ResolveSurfaceRadiusPx(contract, baseRect, dpi)
            radius = PixelSnap.SafeRadius(radius)

            Dim topCol As SKColor = t.SurfaceTop
            Dim midCol As SKColor = t.SurfaceMid
            Dim botCol As SKColor = t.SurfaceBot
            Dim washCol As SKColor = t.MaterialWash

            Dim sp As SurfaceIntensityProfiles.AcrylicSurfaceIntensityProfile = SurfaceIntensityProfiles.ResolveAcrylic(contract.SurfaceFamily)

            ' With BottomAnchorStrength 1, the bottom color moves by a factor of 0.24 toward its
            ' TowardBlack result at 0.24. That is slightly more than the 0.2 factor in the palette
            ' resolver.
            If sp.BottomAnchorStrength > 0.0F Then
                botCol = ColorMath.Mix(botCol, ColorMath.TowardBlack(botCol, 0.24F), sp.BottomAnchorStrength * 0.24F)
            End If

            ' The top factor matches the palette resolver at 0.1 per unit of emphasis, but the
            ' middle factor is 0.028 instead of 0.04, and the wash is left untouched.
            If sp.TopBandEmphasis > 0.0F Then
                topCol = ColorMath.Mix(topCol, SKColors.White, sp.TopBandEmphasis * 0.1F)
                midCol = ColorMath.Mix(midCol, SKColors.White, sp.TopBandEmphasis * 0.028F)
            End If

            Dim bOuter As SKColor = t.BorderOuter
            Dim bInner As SKColor = t.BorderInner

            ' Zero alpha again counts as unset. These fallback alphas go to the painter unscaled.
            If bOuter.Alpha = 0 Then
                bOuter = ColorMath.WithAlpha(Values.Color.Core.Ink, 52)
            End If

            If bInner.Alpha = 0 Then
                bInner = ColorMath.WithAlpha(SKColors.White, 34)
            End If

            _coolAcrylic.DrawCoolAcrylicMaterial_NoShadow(canvas, baseRect, radius, dpi, contract.SurfaceFamily, topCol, midCol, botCol, washCol, bOuter, bInner)
        End Sub

        'Panel/Card -----------------------------------------
        ''' <summary>
        ''' Public: zeichnet eine Panel-Rolle mit Acrylic Content und separater Shadow-Rolle.
        ''' </summary>
        Public Sub DrawPanelShellAcrylic_NoShadow(ByVal canvas As SKCanvas,
                                           ByVal ctx As ThemeContext,
                                           ByVal r As SKRect,
                                           ByVal dpi As Single,
                                           ByVal contract As DRAVOLIOResolvedComponentContract)

            ' A pure forward: all checks and palette resolution happen in DrawAcrylicSurface.
            DrawAcrylicSurface(canvas, ctx, r, dpi, contract)
        End Sub

        ''' <summary>
        ''' Public: Acrylic-Body ohne Border.
        ''' Die Mitte darf also NOT zur Chrome-Rolle werden.
        ''' </summary>
        Public Sub DrawPanelShellAcrylicBody_NoShadow(ByVal canvas As SKCanvas,
                                               ByVal ctx As ThemeContext,
                                               ByVal r As SKRect,
                                               ByVal dpi As Single,
                                               ByVal contract As DRAVOLIOResolvedComponentContract)

            If _disposed Then Return
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
            contract.AssertConsumable()

            Dim m As SurfaceRing.Metrics
            Dim baseRect As SKRect
            If Not TryResolveBaseRect(r, dpi, m, baseRect) Then Return
            Dim radius As Single = ResolveSurfaceRadiusPx(contract, baseRect, dpi)
            radius = PixelSnap.SafeRadius(radius)

            Dim pal As AcrylicPalette
            If TryResolveAcrylicThemePalette(ctx, contract, pal) Then
                ' Same palette as the full acrylic surface, but both border colors are replaced
                ' with Transparent, so the rim gets no visible color.
                _coolAcrylic.DrawCoolAcrylicMaterial_NoShadow(canvas, baseRect, radius, dpi, contract.SurfaceFamily, pal.Top, pal.Mid, pal.Bot, pal.Wash, SKColors.Transparent, SKColors.Transparent)
            End If
        End Sub

        ''' <summary>
        ''' Public: Acrylic-Surface Premium (kein Schatten).
        ''' </summary>
        Public Sub DrawFensterSurfacePremium_NoShadow(ByVal canvas As SKCanvas,
                                           ByVal ctx As ThemeContext,
                                           ByVal r As SKRect,
                                           ByVal dpi As Single,
                                           ByVal contract As DRAVOLIOResolvedComponentContract)
            ' Identical to DrawAcrylicSurface; all checks happen there.
            DrawAcrylicSurface(canvas, ctx, r, dpi, contract)
        End Sub

        ''' <summary>
        ''' Public: Premium-Hülle eines Panels – nur Acrylic-Body, kein Border, kein Schatten.
        ''' </summary>
        Public Sub DrawFensterSurfacePremiumBody_NoShadow(ByVal canvas As SKCanvas,
                                               ByVal ctx As ThemeContext,
                                               ByVal r As SKRect,
                                               ByVal dpi As Single,
                                               ByVal contract As DRAVOLIOResolvedComponentContract)
            ' Forwards to the panel body path, so it too draws with transparent borders.
            DrawPanelShellAcrylicBody_NoShadow(canvas, ctx, r, dpi, contract)
        End Sub

        'Segmented chip ----------------------------------------
        ''' <summary>
        ''' Public: draws a segmented-control chip base (no shadow); radius is resolved from the contract.
        ''' </summary>
        Public Sub DrawSegmentedControlChipBaseNoShadow(ByVal canvas As SKCanvas,
                             ByVal r As SKRect,
                             ByVal dpi As Single,
                             ByVal contract As DRAVOLIOResolvedComponentContract,
                             ByVal spec As ChipBaseSpec)
            ' Only disposal and the contract are checked. r is neither size-checked nor snapped,
            ' and the radius is resolved against the raw rect without SafeRadius.
            If _disposed Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()

            Dim rad As Single = ResolveSurfaceRadiusPx(contract, r, dpi)
            _chip.DrawSoftChipMaterial_NoShadow(canvas, r, rad, dpi, New SoftChipMaterialPainter.SoftChipMaterialSpec() With {
                 .Top = spec.Top,
                 .Bot = spec.Bot,
                 .MidT = spec.MidT,
                 .TopAlpha = spec.TopAlpha,
                 .MidAlpha = spec.MidAlpha,
                 .BotAlpha = spec.BotAlpha
             })
        End Sub

        ''' <summary>
        ''' Internal: draws chip body base.
        ''' </summary>
        Friend Sub DrawChipBaseNoShadow(ByVal canvas As SKCanvas,
                                    ByVal r As SKRect,
                                    ByVal radius As Single,
                                    ByVal dpi As Single,
                                    ByVal spec As ChipBaseSpec)
            ' The caller supplies the radius. Only disposal is checked, and the base spec is
            ' converted into the painter's spec on every call.
            If _disposed Then Return

            _chip.DrawSoftChipBody_NoShadow(canvas, r, radius, dpi, New SoftChipMaterialPainter.SoftChipMaterialSpec() With {
                .Top = spec.Top,
                .Bot = spec.Bot,
                .MidT = spec.MidT,
                .TopAlpha = spec.TopAlpha,
                .MidAlpha = spec.MidAlpha,
                .BotAlpha = spec.BotAlpha
            })
        End Sub

        ''' <summary>
        ''' Internal: draws chip FX (wash + inner gloss).
        ''' </summary>
        Friend Sub DrawChipFx(ByVal canvas As SKCanvas,
                              ByVal r As SKRect,
                              ByVal radius As Single,
                              ByVal dpi As Single,
                              ByVal spec As ChipBaseSpec)
            ' Hands over only the base spec. The overload below also passes locked wash and gloss
            ' values through ChipFxSpec.
            If _disposed Then Return

            _chip.DrawSoftChipMaterialFx(canvas, r, radius, dpi, New SoftChipMaterialPainter.SoftChipMaterialSpec() With {
                .Top = spec.Top,
                .Bot = spec.Bot,
                .MidT = spec.MidT,
                .TopAlpha = spec.TopAlpha,
                .MidAlpha = spec.MidAlpha,
                .BotAlpha = spec.BotAlpha
            })
        End Sub

        ''' <summary>
        ''' Internal: draws chip FX with caller-provided locked wash/gloss.
        ''' </summary>
        Friend Sub DrawChipFx(ByVal canvas As SKCanvas,
                              ByVal r As SKRect,
                              ByVal radius As Single,
                              ByVal dpi As Single,
                              ByVal spec As ChipBaseSpec,
                              ByVal fxSpec As ChipFxSpec)
            ' Both specs are copied verbatim, so the locked values reach the painter exactly as
            ' the caller set them.
            If _disposed Then Return

            _chip.DrawSoftChipMaterialFx(canvas, r, radius, dpi,
                                     New SoftChipMaterialPainter.SoftChipMaterialSpec() With {
                                         .Top = spec.Top,
                                         .Bot = spec.Bot,
                                         .MidT = spec.MidT,
                                         .TopAlpha = spec.TopAlpha,
                                         .MidAlpha = spec.MidAlpha,
                                         .BotAlpha = spec.BotAlpha
                                     },
                                     New SoftChipMaterialPainter.SoftChipMaterialFxSpec() With {
                                         .WashColor = fxSpec.WashColor,
                                         .WashAlpha = fxSpec.WashAlpha,
                                         .InnerGlossColor = fxSpec.InnerGlossColor,
                                         .InnerGlossAlpha = fxSpec.InnerGlossAlpha,
                                         .InnerGlossFadeT = fxSpec.InnerGlossFadeT,
                                         .InnerInsetMul = fxSpec.InnerInsetMul,
                                         .InnerRadMul = fxSpec.InnerRadMul
                                     })
        End Sub

        ''' <summary>
        ''' The default of -1 means no override. Any value of 0 or more counts as set, since the
        ''' test is &gt;= 0, and goes through SafeRadius. Only negative values fall back to the
        ''' contract's surface radius for the snapped rect.
        ''' </summary>
        Friend Sub DrawSurfaceBarFx(ByVal canvas As SKCanvas,
                              ByVal r As SKRect,
                              ByVal dpi As Single,
                              ByVal contract As DRAVOLIOResolvedComponentContract,
                              ByVal spec As SurfaceBarFxSpec,
                              Optional ByVal radiusOverridePx As Single = -1.0F)

            If _disposed Then Return
            If canvas Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
            contract.AssertConsumable()

            Dim m As SurfaceRing.Metrics
            Dim baseRect As SKRect
            If Not TryResolveBaseRect(r, dpi, m, baseRect) Then Return

            Dim radius As Single
            If radiusOverridePx >= 0.0F Then
                radius = PixelSnap.SafeRadius(radiusOverridePx)
            Else
                radius = ResolveSurfaceRadiusPx(contract, baseRect, dpi)
            End If

            ' Every SurfaceBarFxSpec field is copied by name. The Dip distances travel with dpi,
            ' and the painter receives them unscaled.
            _chrome.DrawSoftChromeBarFx(canvas, baseRect, radius, dpi, New SoftChromeMaterialPainter.SoftChromeBarFxSpec() With {
                .TopLift = spec.TopLift,
                .Sheen = spec.Sheen,
                .Base = spec.Base,
                .BottomShade = spec.BottomShade,
                .InnerHighlightBase = spec.InnerHighlightBase,
                .InnerShadowBase = spec.InnerShadowBase,
                .ShadowBase = spec.ShadowBase,
                .BulgeAlpha = spec.BulgeAlpha,
                .SpecularAlpha = spec.SpecularAlpha,
                .ShadowAlpha = spec.ShadowAlpha,
                .SpecularBandHDip = spec.SpecularBandHDip,
                .SpecularTopPadDip = spec.SpecularTopPadDip,
                .ShadowDyDip = spec.ShadowDyDip,
                .ShadowSigmaDip = spec.ShadowSigmaDip,
                .ShadowCasterHDip = spec.ShadowCasterHDip
            })
        End Sub

        ''' <summary>
        ''' The theme overload defaults to a mid stop of 0.55 and alphas of 165, 145 and 165. The
        ''' chip painter's builder does the work and its result is mapped back, so ChipBaseSpec
        ''' holds whatever that builder makes of these inputs.
        ''' </summary>
        Friend Shared Function BuildChipBaseSpec(ByVal appTheme As IAppTheme,
                                             ByVal surfaceTheme As IAcrylicSurfaceTheme,
                                             Optional ByVal midT As Single = 0.55F,
                                             Optional ByVal topA As Byte = 165,
                                             Optional ByVal midA As Byte = 145,
                                             Optional ByVal botA As Byte = 165) As ChipBaseSpec

            Dim spec As SoftChipMaterialPainter.SoftChipMaterialSpec = SoftChipMaterialPainter.BuildSoftChipMaterialSpec(appTheme, surfaceTheme, midT, topA, midA, botA)

            Return New ChipBaseSpec() With {
            .Top = spec.Top,
            .Bot = spec.Bot,
            .MidT = spec.MidT,
            .TopAlpha = spec.TopAlpha,
            .MidAlpha = spec.MidAlpha,
            .BotAlpha = spec.BotAlpha
        }
        End Function

        ''' <summary>
        ''' An explicit color overload with no defaults. It makes the same round trip through the
        ''' painter's builder and uses the same six-field mapping back.
        ''' </summary>
        Friend Shared Function BuildChipBaseSpec(ByVal top As SKColor,
                                             ByVal bot As SKColor,
                                             ByVal midT As Single,
                                             ByVal topA As Byte,
                                             ByVal midA As Byte,
                                             ByVal botA As Byte) As ChipBaseSpec
            Dim spec As SoftChipMaterialPainter.SoftChipMaterialSpec = SoftChipMaterialPainter.BuildSoftChipMaterialSpec(top, bot, midT, topA, midA, botA)

            Return New ChipBaseSpec() With {
                .Top = spec.Top,
                .Bot = spec.Bot,
                .MidT = spec.MidT,
                .TopAlpha = spec.TopAlpha,
                .MidAlpha = spec.MidAlpha,
                .BotAlpha = spec.BotAlpha
            }
        End Function

    End Class

End Namespace

#End Region
