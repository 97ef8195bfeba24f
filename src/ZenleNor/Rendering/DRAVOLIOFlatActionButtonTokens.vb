' Holds fixed styling constants for a flat action button: per-state alpha bytes (0–255), plus
' corner, stroke, icon and label sizing values.
Namespace ZenleNor.Rendering
Friend NotInheritable Class DRAVOLIOFlatActionButtonTokens

    ''' <summary>
    ''' Normal and disabled fill and stroke are fully transparent, so a fill or border appears only
    ''' in the hover, pressed and emphasized states.
    ''' </summary>
    Friend Const NormalFillAlpha As Byte = 0
    Friend Const HoverFillAlpha As Byte = 86
    Friend Const PressedFillAlpha As Byte = 116
    Friend Const DisabledFillAlpha As Byte = 0
    Friend Const EmphasizedFillAlpha As Byte = 52

    Friend Const NormalStrokeAlpha As Byte = 0
    Friend Const HoverStrokeAlpha As Byte = 92
    Friend Const PressedStrokeAlpha As Byte = 112
    Friend Const DisabledStrokeAlpha As Byte = 0
    Friend Const EmphasizedStrokeAlpha As Byte = 54

    ''' <summary>
    ''' All shadow alphas and the shadow offset are zero, so this style carries no visible shadow.
    ''' </summary>
    Friend Const NormalShadowAlpha As Byte = 0
    Friend Const HoverShadowAlpha As Byte = 0
    Friend Const PressedShadowAlpha As Byte = 0

    Friend Const NormalIconAlpha As Byte = 224
    Friend Const NormalTextAlpha As Byte = 214
    Friend Const DisabledIconAlpha As Byte = 92
    Friend Const DisabledTextAlpha As Byte = 104

    ''' <summary>
    ''' Dip constants are lengths in device-independent pixels. Ratio constants are fractions below
    ''' 1.
    ''' </summary>
    Friend Const RadiusMinDip As Single = 6.0F
    Friend Const RadiusRatio As Single = 0.18F
    Friend Const StrokeWidthDip As Single = 1.0F
    Friend Const ShadowOffsetDip As Single = 0.0F

    Friend Const CompactIconInsetMinDip As Single = 7.0F
    Friend Const CompactIconInsetRatio As Single = 0.24F
    Friend Const IconTopInsetDip As Single = 4.0F
    Friend Const IconAreaHeightRatio As Single = 0.54F
    Friend Const IconSizeRatio As Single = 0.66F
    ''' <summary>
    ''' The icon size range is bounded between 16.5 and 27 dip.
    ''' </summary>
    Friend Const IconSizeMinDip As Single = 16.5F
    Friend Const IconSizeMaxDip As Single = 27.0F

    Friend Const LabelTopRatio As Single = 0.58F
    Friend Const LabelSideInsetDip As Single = 4.0F
    Friend Const LabelBottomInsetDip As Single = 4.0F

    ''' <summary>
    ''' The private constructor prevents creating instances, so the class is used only through its
    ''' constants.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
End Namespace
