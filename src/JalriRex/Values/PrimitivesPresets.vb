' Turns a control kind or surface family into fixed render tuning numbers for the acrylic surface
' look and for the Fenster effects layer. Each resolver taking a ControlKind maps it to a
' SurfaceFamily through CommonEnums.MapKindToFamily and then runs the family overload. That
' overload's Select Case picks one preset and falls back to a shared default for families it does
' not list. Every preset goes through a private factory that clamps or sanitizes each number
' before filling a value-type struct, so callers get a fresh copy on each call and cannot alter
' the stored defaults.
Option Strict On
Option Explicit On

' ============================================================================
' Primitives/Presets
'
' Deterministic default render tuning for high-level surfaces and effects.
' Keep numeric defaults centralized here instead of repeating them across API,
' renderers and pages.
'
' Boundary:
'   - contains values and tiny value-normalization helpers only
'   - does not draw
'   - does not know controls
'   - does not store references
' ============================================================================

Namespace JalriRex.Values

    ''' <summary>
    ''' Holds no state: every call rebuilds its result from literals, so results don't depend on
    ''' call order.
    ''' </summary>
    Friend NotInheritable Class PrimitivesPresets

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Default Acrylic render tuning for the public high-level surface kind.
        ''' </summary>
        Friend Shared Function ResolveAcrylic(kind As CommonEnums.ControlKind) As AcrylicTuning
            ' Delegating lets both overloads share one table. A kind that maps to an unlisted
            ' family gets DefaultAcrylic.
            Return ResolveAcrylic(CommonEnums.MapKindToFamily(kind))
        End Function

        ''' <summary>
        ''' Default Acrylic render tuning for a surface family.
        ''' </summary>
        Friend Shared Function ResolveAcrylic(family As CommonEnums.SurfaceFamily) As AcrylicTuning
            ' VB takes the first Case that matches, so a family listed in two clauses would only
            ' ever get the earlier preset. Families that share values are grouped in one clause.
            Select Case family

                Case CommonEnums.SurfaceFamily.PanelShell
                    Return CreateAcrylicTuning(baseMixT:=0.12F, coolBotT:=0.055F, borderA:=54, rimA:=58,
                                               glossA:=14, shadeBotA:=10, grainA:=3)

                ' Fenster's numbers equal DefaultAcrylic's exactly (0.11, 0.09, 46, 46, 14, 10,
                ' 8), but they are separate literals, so editing one does not move the other.
                Case CommonEnums.SurfaceFamily.Fenster
                    Return CreateAcrylicTuning(baseMixT:=0.11F, coolBotT:=0.09F, borderA:=46, rimA:=46,
                                               glossA:=14, shadeBotA:=10, grainA:=8)

                Case CommonEnums.SurfaceFamily.DropDown
                    Return CreateAcrylicTuning(baseMixT:=0.16F, coolBotT:=0.04F, borderA:=68, rimA:=86,
                                               glossA:=28, shadeBotA:=8, grainA:=2)

                ' The menu families get the highest BaseMixT in the table (0.24) and the highest
                ' rim alpha (96), but a low border alpha (34).
                Case CommonEnums.SurfaceFamily.Menu,
                     CommonEnums.SurfaceFamily.ContextMenu,
                     CommonEnums.SurfaceFamily.DropDownMenu
                    Return CreateAcrylicTuning(baseMixT:=0.24F, coolBotT:=0.03F, borderA:=34, rimA:=96,
                                               glossA:=18, shadeBotA:=8, grainA:=2)

                Case CommonEnums.SurfaceFamily.ListBox
                    Return CreateAcrylicTuning(baseMixT:=0.09F, coolBotT:=0.04F, borderA:=46, rimA:=52,
                                               glossA:=12, shadeBotA:=6, grainA:=3)

                ' From here on many families pass grainA 0, so their tuning carries zero grain
                ' alpha.
                Case CommonEnums.SurfaceFamily.TopBar
                    Return CreateAcrylicTuning(baseMixT:=0.05F, coolBotT:=0.025F, borderA:=24, rimA:=24,
                                               glossA:=8, shadeBotA:=8, grainA:=0)

                Case CommonEnums.SurfaceFamily.ButtonDravolio
                    Return CreateAcrylicTuning(baseMixT:=0.07F, coolBotT:=0.06F, borderA:=52, rimA:=34,
                                               glossA:=10, shadeBotA:=14, grainA:=0)

                Case CommonEnums.SurfaceFamily.ButtonTal
                    Return CreateAcrylicTuning(baseMixT:=0.045F, coolBotT:=0.03F, borderA:=36, rimA:=22,
                                               glossA:=7, shadeBotA:=10, grainA:=0)

                ' Input and ComboBox are the only families with both coolBotT and shadeBotA at
                ' zero.
                Case CommonEnums.SurfaceFamily.Input
                    Return CreateAcrylicTuning(baseMixT:=0.025F, coolBotT:=0F, borderA:=56, rimA:=24,
                                               glossA:=8, shadeBotA:=0, grainA:=0)

                Case CommonEnums.SurfaceFamily.ComboBox
                    Return CreateAcrylicTuning(baseMixT:=0.035F, coolBotT:=0F, borderA:=50, rimA:=24,
                                               glossA:=7, shadeBotA:=0, grainA:=0)

                Case CommonEnums.SurfaceFamily.ToggleSwitch
                    Return CreateAcrylicTuning(baseMixT:=0.055F, coolBotT:=0.025F, borderA:=44, rimA:=30,
                                               glossA:=8, shadeBotA:=6, grainA:=0)

                Case CommonEnums.SurfaceFamily.Card,
                     CommonEnums.SurfaceFamily.PreviewCard
                    Return CreateAcrylicTuning(baseMixT:=0.1F, coolBotT:=0.05F, borderA:=36, rimA:=42,
                                               glossA:=14, shadeBotA:=14, grainA:=0)

                Case CommonEnums.SurfaceFamily.CheckBox
                    ' Quiet secondary face for option chips: low gloss/rim, no grain.
                    Return CreateAcrylicTuning(baseMixT:=0.045F, coolBotT:=0.02F, borderA:=58, rimA:=38,
                                               glossA:=8, shadeBotA:=4, grainA:=0)

                Case CommonEnums.SurfaceFamily.Toast
                    Return CreateAcrylicTuning(baseMixT:=0.13F, coolBotT:=0.05F, borderA:=56, rimA:=64,
                                               glossA:=16, shadeBotA:=10, grainA:=3)

                Case CommonEnums.SurfaceFamily.Tooltip
                    Return CreateAcrylicTuning(baseMixT:=0.08F, coolBotT:=0.03F, borderA:=42, rimA:=40,
                                               glossA:=10, shadeBotA:=8, grainA:=0)

                Case CommonEnums.SurfaceFamily.TabStrip
                    Return CreateAcrylicTuning(baseMixT:=0.075F, coolBotT:=0.045F, borderA:=36, rimA:=34,
                                               glossA:=9, shadeBotA:=8, grainA:=0)

                Case CommonEnums.SurfaceFamily.TabItem
                    Return CreateAcrylicTuning(baseMixT:=0.085F, coolBotT:=0.05F, borderA:=40, rimA:=40,
                                               glossA:=12, shadeBotA:=10, grainA:=0)

                Case CommonEnums.SurfaceFamily.GroupBox
                    Return CreateAcrylicTuning(baseMixT:=0.085F, coolBotT:=0.045F, borderA:=42, rimA:=46,
                                               glossA:=12, shadeBotA:=10, grainA:=2)

                Case CommonEnums.SurfaceFamily.ColorPicker
                    Return CreateAcrylicTuning(baseMixT:=0.095F, coolBotT:=0.045F, borderA:=42, rimA:=46,
                                               glossA:=12, shadeBotA:=10, grainA:=2)

                ' Item surfaces and sub-parts share one preset. Adding a family to this clause
                ' gives it this look instead of the default.
                Case CommonEnums.SurfaceFamily.SelectorItem,
                     CommonEnums.SurfaceFamily.ListSurface,
                     CommonEnums.SurfaceFamily.Row,
                     CommonEnums.SurfaceFamily.Chip,
                     CommonEnums.SurfaceFamily.SegmentedControl,
                     CommonEnums.SurfaceFamily.ScrollBar,
                     CommonEnums.SurfaceFamily.Tile,
                     CommonEnums.SurfaceFamily.TileBox,
                     CommonEnums.SurfaceFamily.ColorPickerPreview,
                     CommonEnums.SurfaceFamily.ColorPickerSVBox,
                     CommonEnums.SurfaceFamily.ColorPickerHueBar,
                     CommonEnums.SurfaceFamily.ColorPickerSlot,
                     CommonEnums.SurfaceFamily.ColorPickerSwatch,
                     CommonEnums.SurfaceFamily.ColorPickerMarker,
                     CommonEnums.SurfaceFamily.PreviewCardViewport,
                     CommonEnums.SurfaceFamily.PreviewCardToolbar,
                     CommonEnums.SurfaceFamily.PreviewCardToolbarButton,
                     CommonEnums.SurfaceFamily.GroupBoxTitlePlate
                    Return CreateAcrylicTuning(baseMixT:=0.09F, coolBotT:=0.065F, borderA:=40, rimA:=38,
                                               glossA:=10, shadeBotA:=10, grainA:=4)

                Case Else
                    ' Any family not named above gets the shared fallback.
                    Return DefaultAcrylic()
            End Select
        End Function

        ''' <summary>
        ''' Default Fenster FX tuning for the public high-level surface kind.
        ''' </summary>
        Friend Shared Function ResolveFensterFx(kind As CommonEnums.ControlKind) As FensterFxTuning
            Return ResolveFensterFx(CommonEnums.MapKindToFamily(kind))
        End Function

        ''' <summary>
        ''' Default Fenster FX tuning for a surface family.
        ''' </summary>
        Friend Shared Function ResolveFensterFx(family As CommonEnums.SurfaceFamily) As FensterFxTuning
            ' Only six family groups have explicit FX presets; all others share DefaultFensterFx.
            ' Every preset passes strokeDip 1.05. Edge fade alpha, size and top boost range from
            ' ListBox (22, 10.5, 14) up to the menu families (38, 14.5, 32).
            Select Case family

                Case CommonEnums.SurfaceFamily.PanelShell
                    Return CreateFensterFxTuning(edgeFadeAlpha:=26, edgeFadeSizeDip:=11.5F, edgeFadeTopBoost:=18,
                                                 grainTileDip:=22.0F, strokeDip:=1.05F)

                Case CommonEnums.SurfaceFamily.DropDown
                    Return CreateFensterFxTuning(edgeFadeAlpha:=34, edgeFadeSizeDip:=13.5F, edgeFadeTopBoost:=28,
                                                 grainTileDip:=24.0F, strokeDip:=1.05F)

                Case CommonEnums.SurfaceFamily.Menu,
                     CommonEnums.SurfaceFamily.ContextMenu,
                     CommonEnums.SurfaceFamily.DropDownMenu
                    Return CreateFensterFxTuning(edgeFadeAlpha:=38, edgeFadeSizeDip:=14.5F, edgeFadeTopBoost:=32,
                                                 grainTileDip:=26.0F, strokeDip:=1.05F)

                Case CommonEnums.SurfaceFamily.ListBox
                    Return CreateFensterFxTuning(edgeFadeAlpha:=22, edgeFadeSizeDip:=10.5F, edgeFadeTopBoost:=14,
                                                 grainTileDip:=23.0F, strokeDip:=1.05F)

                Case CommonEnums.SurfaceFamily.Fenster
                    ' These values equal DefaultFensterFx's, as with the acrylic table.
                    Return CreateFensterFxTuning(edgeFadeAlpha:=30, edgeFadeSizeDip:=12.5F, edgeFadeTopBoost:=24,
                                                 grainTileDip:=22.0F, strokeDip:=1.05F)

                Case CommonEnums.SurfaceFamily.Toast
                    Return CreateFensterFxTuning(edgeFadeAlpha:=26, edgeFadeSizeDip:=11.0F, edgeFadeTopBoost:=18,
                                                 grainTileDip:=22.0F, strokeDip:=1.05F)

                Case Else
                    Return DefaultFensterFx()
            End Select
        End Function

        ''' <summary>
        ''' Clamps each input on the way in: the two mix factors to [0, 1] and the five alphas to a
        ''' byte. For example, baseMixT 1.4 becomes 1 and borderA 300 becomes 255.
        ''' </summary>
        Private Shared Function CreateAcrylicTuning(baseMixT As Single,
                                                    coolBotT As Single,
                                                    borderA As Integer,
                                                    rimA As Integer,
                                                    glossA As Integer,
                                                    shadeBotA As Integer,
                                                    grainA As Integer) As AcrylicTuning
            Return New AcrylicTuning() With {
                    .BaseMixT = Clamp01(baseMixT),
                    .CoolBotT = Clamp01(coolBotT),
                    .BorderA = ClampByte(borderA),
                    .RimA = ClampByte(rimA),
                    .GlossA = ClampByte(glossA),
                    .ShadeBotA = ClampByte(shadeBotA),
                    .GrainA = ClampByte(grainA)
                }
        End Function

        ''' <summary>
        ''' Alphas are clamped to a byte. The two sizes must be finite and non-negative, otherwise
        ''' they become 0. The stroke must be finite and positive, otherwise it falls back to 1.05.
        ''' For example, strokeDip 0 yields 1.05 and edgeFadeSizeDip -2 yields 0.
        ''' </summary>
        Private Shared Function CreateFensterFxTuning(edgeFadeAlpha As Integer,
                                                      edgeFadeSizeDip As Single,
                                                      edgeFadeTopBoost As Integer,
                                                      grainTileDip As Single,
                                                      strokeDip As Single) As FensterFxTuning
            Return New FensterFxTuning() With {
                    .EdgeFadeAlpha = ClampByte(edgeFadeAlpha),
                    .EdgeFadeSizeDip = SafeNonNegative(edgeFadeSizeDip),
                    .EdgeFadeTopBoost = ClampByte(edgeFadeTopBoost),
                    .GrainTileDip = SafeNonNegative(grainTileDip),
                    .StrokeDip = SafePositive(strokeDip, 1.05F)
                }
        End Function

        ''' <summary>
        ''' Goes through the same factory as the listed presets, so it obeys the same clamps.
        ''' </summary>
        Private Shared Function DefaultAcrylic() As AcrylicTuning
            Return CreateAcrylicTuning(baseMixT:=0.11F, coolBotT:=0.09F, borderA:=46, rimA:=46,
                                       glossA:=14, shadeBotA:=10, grainA:=8)
        End Function

        Private Shared Function DefaultFensterFx() As FensterFxTuning
            Return CreateFensterFxTuning(edgeFadeAlpha:=30,
                                         edgeFadeSizeDip:=12.5F,
                                         edgeFadeTopBoost:=24,
                                         grainTileDip:=22.0F,
                                         strokeDip:=1.05F)
        End Function

        Private Shared Function Clamp01(v As Single) As Single
            ' The NaN test must come first, because every comparison with NaN is false and NaN
            ' would pass both range checks. Infinities also map to 0, so +Infinity gives 0, not 1.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0F
            If v < 0F Then Return 0F
            If v > 1F Then Return 1F
            Return v
        End Function

        Private Shared Function ClampByte(v As Integer) As Byte
            ' The range checks keep CByte from throwing OverflowException on values outside 0 to
            ' 255.
            If v < 0 Then Return CByte(0)
            If v > 255 Then Return CByte(255)
            Return CByte(v)
        End Function

        Private Shared Function SafeNonNegative(v As Single) As Single
            ' Zero is kept as valid; only negative and non-finite values become 0.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v < 0F Then Return 0F
            Return v
        End Function

        Private Shared Function SafePositive(v As Single, fallback As Single) As Single
            ' Unlike SafeNonNegative, this rejects zero and returns the fallback, so the result is
            ' above zero whenever the fallback is.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v <= 0F Then Return fallback
            Return v
        End Function

        ''' <summary>
        ''' A value type with public fields: a caller gets a copy and may change it without
        ''' affecting later resolves. When built by CreateAcrylicTuning, BaseMixT and CoolBotT lie
        ''' in [0, 1] and the five bytes are alpha values from 0 to 255.
        ''' </summary>
        Friend Structure AcrylicTuning

            Public BaseMixT As Single
            Public CoolBotT As Single

            Public BorderA As Byte
            Public RimA As Byte
            Public GlossA As Byte
            Public ShadeBotA As Byte
            Public GrainA As Byte

        End Structure

        ''' <summary>
        ''' When built by CreateFensterFxTuning, both size fields are finite and at least 0,
        ''' StrokeDip is finite and above 0, and the two Byte fields are clamped to 0 to 255.
        ''' </summary>
        Friend Structure FensterFxTuning

            Public EdgeFadeAlpha As Byte
            Public EdgeFadeSizeDip As Single
            Public EdgeFadeTopBoost As Byte

            Public GrainTileDip As Single
            Public StrokeDip As Single

        End Structure

    End Class

End Namespace
