' Holds the colors, two alphas and three Single values for a tab item, all fixed at construction
' by one ten-argument constructor. There is no short form like the one SelectorItemChipTheme has,
' so callers must pass the wash, gloss and Single values explicitly.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace JalriRex.Theming

    Public NotInheritable Class TabItemTheme
        Public ReadOnly Property BaseTop As SKColor
        Public ReadOnly Property BaseBottom As SKColor
        Public ReadOnly Property BaseRim As SKColor
        Public ReadOnly Property WashColor As SKColor
        Public ReadOnly Property WashAlpha As Byte
        Public ReadOnly Property InnerGlossColor As SKColor
        Public ReadOnly Property InnerGlossAlpha As Byte
        Public ReadOnly Property InnerGlossFadeT As Single
        Public ReadOnly Property InnerInsetMul As Single
        Public ReadOnly Property InnerRadMul As Single

        ''' <summary>
        ''' As a class, an instance can be Nothing, and TabThemeRecipe rejects that case. The values
        ''' themselves are stored without range checks, so an alpha of 0 or a Single of 0 is
        ''' accepted as given.
        ''' </summary>
        Public Sub New(baseTop As SKColor, baseBottom As SKColor, baseRim As SKColor,
                       washColor As SKColor, washAlpha As Byte,
                       innerGlossColor As SKColor, innerGlossAlpha As Byte,
                       innerGlossFadeT As Single, innerInsetMul As Single,
                       innerRadMul As Single)
            Me.BaseTop = baseTop
            Me.BaseBottom = baseBottom
            Me.BaseRim = baseRim
            Me.WashColor = washColor
            Me.WashAlpha = washAlpha
            Me.InnerGlossColor = innerGlossColor
            Me.InnerGlossAlpha = innerGlossAlpha
            Me.InnerGlossFadeT = innerGlossFadeT
            Me.InnerInsetMul = innerInsetMul
            Me.InnerRadMul = innerRadMul
        End Sub
    End Class

End Namespace
