' Builds the progress recipe from fixed sizes and fixed fill colours. Only the foundation's text
' colours are read, so changing brand or surface colours leaves the progress track and fills
' unchanged.
Imports SkiaSharp

Namespace JalriRex.Theming
Friend NotInheritable Class RenleVelProgressThemeRecipeFactory

    Private Sub New()
    End Sub

    Public Shared Function Create(foundation As IThemeFoundation) As ProgressThemeRecipe
        If foundation Is Nothing Then
            Throw New ArgumentNullException(NameOf(foundation))
        End If

        ' TextColors is the only part of the foundation that Create uses, so it is the only part
        ' checked.
        Dim textColors As ITextColorTheme = foundation.TextColors

        If textColors Is Nothing Then
            Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
        End If

        Dim metrics As New ProgressMetricsTheme(
            22.0F,
            10.0F,
            24.0F)

        ' The second track colour is darker in every channel than the first and more opaque, with
        ' alpha 88 against 58.
        Dim trackTheme As New ProgressTrackTheme(
            New SKColor(166, 178, 191, 58),
            New SKColor(118, 136, 156, 88))

        ' Each fill state lists three opaque colours whose red, green and blue values all fall
        ' from the first to the third; success, warning and danger follow the same pattern.
        Dim accentTheme As New ProgressFillStateTheme(
            New SKColor(124, 177, 255, 255),
            New SKColor(84, 144, 236, 255),
            New SKColor(66, 126, 219, 255))

        Dim successTheme As New ProgressFillStateTheme(
            New SKColor(122, 212, 160, 255),
            New SKColor(84, 184, 132, 255),
            New SKColor(60, 156, 108, 255))

        Dim warningTheme As New ProgressFillStateTheme(
            New SKColor(255, 206, 110, 255),
            New SKColor(243, 176, 72, 255),
            New SKColor(224, 146, 48, 255))

        Dim dangerTheme As New ProgressFillStateTheme(
            New SKColor(255, 148, 148, 255),
            New SKColor(236, 108, 108, 255),
            New SKColor(214, 78, 78, 255))

        Dim fillTheme As New ProgressFillTheme(
            accentTheme,
            successTheme,
            warningTheme,
            dangerTheme)

        Dim textTheme As New ProgressTextTheme(
            textColors.PrimaryText,
            textColors.SecondaryText)

        Return New ProgressThemeRecipe(metrics, trackTheme, fillTheme, textTheme)
    End Function

End Class
End Namespace
