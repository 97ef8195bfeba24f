' Shared helpers for the background painters: theme lookup, palette selection, and the clamp and
' tolerant float comparison used in their cache keys. Every member is Shared, and the private
' constructor prevents instances.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.Theming

Namespace ZenleNor.Components
    Friend NotInheritable Class BackgroundThemeSupport

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Plain copy of the four palette colours the painters draw with.
        ''' </summary>
        Friend Structure BgPalette
            Friend BaseBg As SKColor
            Friend ColdTint As SKColor
            Friend WashBase As SKColor
            Friend VignetteBase As SKColor
        End Structure


        Friend Shared Function ResolveBackgroundTheme(ctx As JalriRexContext) As IMASBackgroundTheme
            ' Each missing link, whether the context, its theme or the background theme, throws
            ' instead of returning Nothing, so callers can use the result without checking it.
            If ctx Is Nothing Then Throw New ArgumentNullException(NameOf(ctx))
            If ctx.Theme Is Nothing Then Throw New InvalidOperationException("ThemeContext.Theme is Nothing.")

            If DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Background Is Nothing Then
                Throw New InvalidOperationException(
                        "Current app theme does not provide Background theme.")
            End If

            Return DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Background
        End Function

        Friend Shared Function GetPalette(ctx As JalriRexContext,
                                                palette As DRAVOLIOBackgroundPalette) As BgPalette
            Dim bg = ResolveBackgroundTheme(ctx)
            ' Only Secondary selects the secondary palette; every other value falls back to the
            ' default palette.
            Dim pal = If(palette = DRAVOLIOBackgroundPalette.Secondary, bg.Secondary, bg.[Default])

            Return New BgPalette() With {
                    .BaseBg = pal.BaseBg,
                    .ColdTint = pal.ColdTint,
                    .WashBase = pal.WashBase,
                    .VignetteBase = pal.VignetteBase
                }
        End Function

        Friend Shared Function Clamp01(v As Single) As Single
            ' NaN and both infinities map to 0, so +Infinity gives 0 rather than 1.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

        Friend Shared Function NearlyEqual(a As Single, b As Single, Optional eps As Single = Values.BackgroundTokens.CacheEpsFloat) As Boolean
            ' NaN is never equal to anything, not even NaN, so the NaN cache sentinels always
            ' register as a change.
            If Single.IsNaN(a) OrElse Single.IsNaN(b) Then Return False
            Return Math.Abs(a - b) <= eps
        End Function

    End Class

End Namespace
