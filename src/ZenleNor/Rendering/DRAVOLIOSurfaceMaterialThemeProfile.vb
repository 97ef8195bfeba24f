' Groups the colors of a surface material theme into one immutable value: three body gradient
' stops plus wash, cold tint, accent, line, glow, header inner rim and shadow base colors. Every
' field is read-only and assigned once by the constructor in parameter order.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace ZenleNor.Rendering
    Friend Structure DRAVOLIOSurfaceMaterialThemeProfile
        Friend ReadOnly Top As SKColor
        Friend ReadOnly Mid As SKColor
        Friend ReadOnly Bottom As SKColor
        Friend ReadOnly Wash As SKColor
        Friend ReadOnly ColdTint As SKColor
        Friend ReadOnly Accent As SKColor
        Friend ReadOnly Line As SKColor
        Friend ReadOnly Glow As SKColor
        Friend ReadOnly HeaderInnerRim As SKColor
        Friend ReadOnly ShadowBase As SKColor

        ''' <summary>
        ''' All ten colors must be supplied here; the structure's parameterless default leaves every
        ''' field at the default SKColor.
        ''' </summary>
        Friend Sub New(top As SKColor,
                       mid As SKColor,
                       bottom As SKColor,
                       wash As SKColor,
                       coldTint As SKColor,
                       accent As SKColor,
                       line As SKColor,
                       glow As SKColor,
                       headerInnerRim As SKColor,
                       shadowBase As SKColor)
            Me.Top = top
            Me.Mid = mid
            Me.Bottom = bottom
            Me.Wash = wash
            Me.ColdTint = coldTint
            Me.Accent = accent
            Me.Line = line
            Me.Glow = glow
            Me.HeaderInnerRim = headerInnerRim
            Me.ShadowBase = shadowBase
        End Sub

    End Structure
End Namespace
