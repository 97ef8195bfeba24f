' Builds the progress theme recipe mostly from fixed values. Metrics and track colors are
' literals, and four fill states are hard-coded RGBA triples. Only the text colors come from the
' foundation. Only the foundation and its TextColors are checked, so other foundation sub-themes
' may be Nothing without error.
Option Strict On

Imports SkiaSharp

Namespace ZenleNor.Theming
Friend NotInheritable Class RenleVelProgressThemeRecipeFactory
    Private Sub New()
    End Sub

    Friend Shared Function Create(
        ByVal foundation As IJalriRexFoundation) As ProgressThemeRecipe

        If foundation Is Nothing Then
            Throw New ArgumentNullException(NameOf(foundation))
        End If

        ' TextColors is the only sub-theme read here, and so the only one checked.
        Dim texts As IMASTextColorTheme = foundation.TextColors

        If texts Is Nothing Then
            Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
        End If

        Dim progressMetricsTheme As DRAVOLIOProgressMetricsTheme = New DRAVOLIOProgressMetricsTheme(
            22.0F,
            10.0F,
            24.0F)

        ' Both track colors are translucent, with alpha 58 and 88 out of 255.
        Dim progressTrackTheme As DRAVOLIOProgressTrackTheme = New DRAVOLIOProgressTrackTheme(
            New SKColor(166, 178, 191, 58),
            New SKColor(118, 136, 156, 88))

        ' Each fill state lists three opaque stops that darken in order. For blue, red falls 124,
        ' 84, 66 and green falls 177, 144, 126.
        Dim blueFillTheme As ProgressFillStateTheme = New ProgressFillStateTheme(
            New SKColor(124, 177, 255, 255),
            New SKColor(84, 144, 239, 255),
            New SKColor(66, 126, 219, 255))

        Dim greenFillTheme As ProgressFillStateTheme = New ProgressFillStateTheme(
            New SKColor(122, 212, 160, 255),
            New SKColor(84, 184, 132, 255),
            New SKColor(60, 156, 108, 255))

        Dim orangeFillTheme As ProgressFillStateTheme = New ProgressFillStateTheme(
            New SKColor(255, 206, 110, 255),
            New SKColor(243, 176, 72, 255),
            New SKColor(224, 146, 48, 255))

        Dim redFillTheme As ProgressFillStateTheme = New ProgressFillStateTheme(
            New SKColor(255, 148, 148, 255),
            New SKColor(239, 108, 108, 255),
            New SKColor(214, 78, 78, 255))

        ' Fill states are passed in blue, green, orange, red order.
        Dim progressFillTheme As DRAVOLIOProgressFillTheme = New DRAVOLIOProgressFillTheme(
            blueFillTheme,
            greenFillTheme,
            orangeFillTheme,
            redFillTheme)

        ' Text colors pass through from the foundation without any blending.
        Dim progressTextTheme As DRAVOLIOProgressTextTheme = New DRAVOLIOProgressTextTheme(
            texts.PrimaryText,
            texts.SecondaryText)

        Return New ProgressThemeRecipe(
            progressMetricsTheme,
            progressTrackTheme,
            progressFillTheme,
            progressTextTheme)
    End Function
End Class
End Namespace
