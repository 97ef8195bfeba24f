' Defines three tab theme parts that TabThemeRecipe takes: a navigation icon color, a normal and
' disabled text color pair, and the strip's fill, wash, gloss and rim values. All three are
' classes whose read-only properties are set once in their constructors. Any reference to them can
' therefore be shared without the values changing.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace JalriRex.Theming

    Public NotInheritable Class TabNavTheme
        Public ReadOnly Property IconColor As SKColor

        Public Sub New(iconColor As SKColor)
            Me.IconColor = iconColor
        End Sub
    End Class

    Public NotInheritable Class TabTextTheme
        Public ReadOnly Property Normal As SKColor
        Public ReadOnly Property Disabled As SKColor

        ''' <summary>
        ''' The first color becomes Normal and the second becomes Disabled. There are no checks,
        ''' since SKColor cannot be Nothing.
        ''' </summary>
        Public Sub New(normal As SKColor, disabled As SKColor)
            Me.Normal = normal
            Me.Disabled = disabled
        End Sub
    End Class

    Public NotInheritable Class TabStripTheme
        Public ReadOnly Property FillTop As SKColor
        Public ReadOnly Property FillBottom As SKColor
        Public ReadOnly Property WashColor As SKColor
        Public ReadOnly Property WashAlpha As Byte
        Public ReadOnly Property InnerGlossColor As SKColor
        Public ReadOnly Property InnerGlossAlpha As Byte
        Public ReadOnly Property InnerGlossFadeT As Single
        Public ReadOnly Property InnerInsetMul As Single
        Public ReadOnly Property InnerRadMul As Single
        Public ReadOnly Property RimColor As SKColor

        ''' <summary>
        ''' Unlike TabItemTheme and SegmentedControlTrackTheme, the rim color is the last argument
        ''' here rather than the third. Argument lists from those types therefore cannot be reused
        ''' here unchanged.
        ''' </summary>
        Public Sub New(fillTop As SKColor, fillBottom As SKColor,
                       washColor As SKColor, washAlpha As Byte,
                       innerGlossColor As SKColor, innerGlossAlpha As Byte,
                       innerGlossFadeT As Single, innerInsetMul As Single,
                       innerRadMul As Single, rimColor As SKColor)
            Me.FillTop = fillTop
            Me.FillBottom = fillBottom
            Me.WashColor = washColor
            Me.WashAlpha = washAlpha
            Me.InnerGlossColor = innerGlossColor
            Me.InnerGlossAlpha = innerGlossAlpha
            Me.InnerGlossFadeT = innerGlossFadeT
            Me.InnerInsetMul = innerInsetMul
            Me.InnerRadMul = innerRadMul
            Me.RimColor = rimColor
        End Sub
    End Class

End Namespace
