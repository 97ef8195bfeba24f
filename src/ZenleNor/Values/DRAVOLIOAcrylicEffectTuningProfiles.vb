' Maps a control kind or surface family to fixed sets of tuning numbers for acrylic surface
' drawing and for the edge-fade, grain and stroke values of the window effects. The kind overloads
' convert through CommonEnums.MapKindToFamily and hand off to the family overloads, which pick
' hard-coded constants with Select Case. Every constant goes through a Create helper that forces
' it into range, so callers get fractions in 0..1, alphas in 0..255, non-negative sizes and a
' positive stroke. Families with no case of their own fall back to defaults whose numbers equal
' the Fenster entries. The class holds no state and has only shared functions.
Imports SkiaSharp

Namespace ZenleNor.Values
    Friend NotInheritable Class DRAVOLIOAcrylicEffectTuningProfiles

        ''' <summary>
        ''' The private constructor stops instances from being made, so the class serves only as a
        ''' holder of shared functions.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Every value that ResolveAcrylic returns is built by CreateAcrylicTuning, so BaseMixT and
        ''' CoolBotT are already inside 0..1 and the Byte fields are inside 0..255.
        ''' </summary>
        Friend Structure AcrylicTuning
            Friend BaseMixT As Single
            Friend CoolBotT As Single
            Friend BorderA As Byte
            Friend RimA As Byte
            Friend GlossA As Byte
            Friend ShadeBotA As Byte
            Friend GrainA As Byte
        End Structure

        ''' <summary>
        ''' Values returned here pass through CreateFensterFxTuning, so EdgeFadeSizeDip and
        ''' GrainTileDip are never negative and StrokeDip is always above zero.
        ''' </summary>
        Friend Structure FensterFxTuning
            Friend EdgeFadeAlpha As Byte
            Friend EdgeFadeSizeDip As Single
            Friend EdgeFadeTopBoost As Byte
            Friend GrainTileDip As Single
            Friend StrokeDip As Single
        End Structure

        ''' <summary>
        ''' Resolves the family first, so two kinds that map to the same family always get identical
        ''' tuning.
        ''' </summary>
        Friend Shared Function ResolveAcrylic(kind As CommonEnums.ControlKind) As AcrylicTuning
            Return ResolveAcrylic(CommonEnums.MapKindToFamily(kind))
        End Function

        Friend Shared Function ResolveAcrylic(family As CommonEnums.SurfaceFamily) As AcrylicTuning
            ' Arguments are positional, in the order BaseMixT, CoolBotT, BorderA, RimA, GlossA,
            ' ShadeBotA, GrainA. For example, DropDown yields BorderA 68 and GrainA 2.
            Select Case family
                Case CommonEnums.SurfaceFamily.PanelShell : Return CreateAcrylicTuning(0.12F, 0.055F, 54, 58, 14, 10, 3)
                Case CommonEnums.SurfaceFamily.Fenster : Return CreateAcrylicTuning(0.11F, 0.09F, 46, 46, 14, 10, 8)
                Case CommonEnums.SurfaceFamily.DropDown : Return CreateAcrylicTuning(0.16F, 0.04F, 68, 86, 28, 8, 2)
                ' These three menu families share one profile, so a change here affects all of
                ' them.
                Case CommonEnums.SurfaceFamily.Menu, CommonEnums.SurfaceFamily.ContextMenu, CommonEnums.SurfaceFamily.DropDownMenu
                    Return CreateAcrylicTuning(0.24F, 0.03F, 34, 96, 18, 8, 2)
                Case CommonEnums.SurfaceFamily.ListBox : Return CreateAcrylicTuning(0.09F, 0.04F, 46, 52, 12, 6, 3)
                Case CommonEnums.SurfaceFamily.TopBar : Return CreateAcrylicTuning(0.05F, 0.025F, 24, 24, 8, 8, 0)
                Case CommonEnums.SurfaceFamily.ButtonDravolio : Return CreateAcrylicTuning(0.07F, 0.06F, 52, 34, 10, 14, 0)
                Case CommonEnums.SurfaceFamily.ButtonTal : Return CreateAcrylicTuning(0.045F, 0.03F, 36, 22, 7, 10, 0)
                ' Input and ComboBox set CoolBotT, ShadeBotA and GrainA to zero.
                Case CommonEnums.SurfaceFamily.Input : Return CreateAcrylicTuning(0.025F, 0.0F, 56, 24, 8, 0, 0)
                Case CommonEnums.SurfaceFamily.ComboBox : Return CreateAcrylicTuning(0.035F, 0.0F, 50, 24, 7, 0, 0)
                Case CommonEnums.SurfaceFamily.ToggleSwitch : Return CreateAcrylicTuning(0.055F, 0.025F, 44, 30, 8, 6, 0)
                Case CommonEnums.SurfaceFamily.Card : Return CreateAcrylicTuning(0.1F, 0.05F, 36, 42, 14, 14, 0)
                Case CommonEnums.SurfaceFamily.CheckBox : Return CreateAcrylicTuning(0.045F, 0.02F, 58, 38, 8, 4, 0)
                Case CommonEnums.SurfaceFamily.Toast : Return CreateAcrylicTuning(0.13F, 0.05F, 56, 64, 16, 10, 3)
                Case CommonEnums.SurfaceFamily.Tooltip : Return CreateAcrylicTuning(0.08F, 0.03F, 42, 40, 10, 8, 0)
                Case CommonEnums.SurfaceFamily.TabStrip : Return CreateAcrylicTuning(0.075F, 0.045F, 36, 34, 9, 8, 0)
                Case CommonEnums.SurfaceFamily.TabItem : Return CreateAcrylicTuning(0.085F, 0.05F, 40, 40, 12, 10, 0)
                Case CommonEnums.SurfaceFamily.GroupBox : Return CreateAcrylicTuning(0.085F, 0.045F, 42, 46, 12, 10, 2)
                Case CommonEnums.SurfaceFamily.ColorPicker : Return CreateAcrylicTuning(0.095F, 0.045F, 42, 46, 12, 10, 2)
                ' Every family in this list shares a single profile, so editing these numbers
                ' changes all of them at once.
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
                    CommonEnums.SurfaceFamily.GroupBoxTitlePlate,
                    CommonEnums.SurfaceFamily.DataGrid
                    Return CreateAcrylicTuning(0.09F, 0.065F, 40, 38, 10, 10, 4)

                ' Families without their own case, including any added to the enum later, get the
                ' same numbers as Fenster.
                Case Else : Return DefaultAcrylic()
            End Select
        End Function

        Friend Shared Function ResolveFensterFx(kind As CommonEnums.ControlKind) As FensterFxTuning
            Return ResolveFensterFx(CommonEnums.MapKindToFamily(kind))
        End Function

        ''' <summary>
        ''' Only PanelShell, DropDown, the three menu families, ListBox, Fenster and Toast have
        ''' their own effect profile, and each of them uses StrokeDip 1.05.
        ''' </summary>
        Friend Shared Function ResolveFensterFx(family As CommonEnums.SurfaceFamily) As FensterFxTuning
            Select Case family
                Case CommonEnums.SurfaceFamily.PanelShell : Return CreateFensterFxTuning(26, 11.5F, 18, 22.0F, 1.05F)
                Case CommonEnums.SurfaceFamily.DropDown : Return CreateFensterFxTuning(34, 13.5F, 28, 24.0F, 1.05F)
                Case CommonEnums.SurfaceFamily.Menu, CommonEnums.SurfaceFamily.ContextMenu, CommonEnums.SurfaceFamily.DropDownMenu
                    Return CreateFensterFxTuning(38, 14.5F, 32, 26.0F, 1.05F)
                Case CommonEnums.SurfaceFamily.ListBox : Return CreateFensterFxTuning(22, 10.5F, 14, 23.0F, 1.05F)
                Case CommonEnums.SurfaceFamily.Fenster : Return CreateFensterFxTuning(30, 12.5F, 24, 22.0F, 1.05F)
                Case CommonEnums.SurfaceFamily.Toast : Return CreateFensterFxTuning(26, 11.0F, 18, 22.0F, 1.05F)
                ' Unlisted families get the Fenster effect numbers.
                Case Else : Return DefaultFensterFx()
            End Select
        End Function

        ''' <summary>
        ''' Alphas are taken as Integer so that an out-of-range literal is clamped instead of
        ''' failing conversion. For example, 300 becomes 255 and -5 becomes 0.
        ''' </summary>
        Private Shared Function CreateAcrylicTuning(baseMixT As Single, coolBotT As Single, borderA As Integer, rimA As Integer,
                                                    glossA As Integer, shadeBotA As Integer, grainA As Integer) As AcrylicTuning
            Return New AcrylicTuning() With {.BaseMixT = Clamp01(baseMixT), .CoolBotT = Clamp01(coolBotT), .BorderA = ClampByte(borderA),
                                          .RimA = ClampByte(rimA), .GlossA = ClampByte(glossA), .ShadeBotA = ClampByte(shadeBotA),
                                          .GrainA = ClampByte(grainA)}
        End Function

        Private Shared Function CreateFensterFxTuning(edgeFadeAlpha As Integer, edgeFadeSizeDip As Single, edgeFadeTopBoost As Integer,
                                                      grainTileDip As Single, strokeDip As Single) As FensterFxTuning
            Return New FensterFxTuning() With {.EdgeFadeAlpha = ClampByte(edgeFadeAlpha), .EdgeFadeSizeDip = SafeNonNegative(edgeFadeSizeDip),
                                         .EdgeFadeTopBoost = ClampByte(edgeFadeTopBoost), .GrainTileDip = SafeNonNegative(grainTileDip),
                                         .StrokeDip = SafePositive(strokeDip, 1.05F)}
        End Function

        Private Shared Function DefaultAcrylic() As AcrylicTuning
            Return CreateAcrylicTuning(0.11F, 0.09F, 46, 46, 14, 10, 8)
        End Function

        Private Shared Function DefaultFensterFx() As FensterFxTuning
            Return CreateFensterFxTuning(30, 12.5F, 24, 22.0F, 1.05F)
        End Function

        ''' <summary>
        ''' NaN and both infinities map to 0, even positive infinity. Finite values are clamped, so
        ''' 1.3 becomes 1 and -0.2 becomes 0.
        ''' </summary>
        Private Shared Function Clamp01(v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

        ''' <summary>
        ''' CByte is reached only for values in 0..255, so the conversion cannot overflow.
        ''' </summary>
        Private Shared Function ClampByte(v As Integer) As Byte
            If v < 0 Then Return 0
            If v > 255 Then Return 255
            Return CByte(v)
        End Function

        ''' <summary>
        ''' Zero is kept as a valid size, while NaN, infinities and negative values collapse to 0.
        ''' </summary>
        Private Shared Function SafeNonNegative(v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v < 0.0F Then Return 0.0F
            Return v
        End Function

        ''' <summary>
        ''' Zero is rejected as well, and the fallback is returned as given without being checked
        ''' itself.
        ''' </summary>
        Private Shared Function SafePositive(v As Single, fallback As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v <= 0.0F Then Return fallback
            Return v
        End Function
    End Class
End Namespace
