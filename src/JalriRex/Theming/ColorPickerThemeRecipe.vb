' Collects the seven color picker groups and refuses to exist unless all of them are present, so
' ColorPickerTheme can copy them without checking. The class is Friend, so only code in this
' assembly can assemble a recipe.
Namespace JalriRex.Theming
    ' ==================================================
    ' Main recipe
    ' ==================================================

    Friend NotInheritable Class ColorPickerThemeRecipe

        ''' <summary>
        ''' Read-only auto-properties: they can only be assigned inside the constructor below, so a
        ''' recipe's groups are fixed once it exists.
        ''' </summary>
        Public ReadOnly Property Surface As ColorPickerSurfaceTheme
        Public ReadOnly Property Preview As ColorPickerPreviewTheme
        Public ReadOnly Property Slot As ColorPickerSlotTheme

        Public ReadOnly Property Text As ColorPickerTextTheme
        Public ReadOnly Property GradientSurface As ColorPickerGradientSurfaceTheme
        Public ReadOnly Property Marker As ColorPickerMarkerTheme
        Public ReadOnly Property Swatch As ColorPickerSwatchTheme

        Public Sub New(
        surface As ColorPickerSurfaceTheme,
        preview As ColorPickerPreviewTheme,
        slot As ColorPickerSlotTheme,
        text As ColorPickerTextTheme,
        gradientSurface As ColorPickerGradientSurfaceTheme,
        marker As ColorPickerMarkerTheme,
        swatch As ColorPickerSwatchTheme
    )

            ' Checks run in parameter order and stop at the first failure, so if both slot and
            ' marker are Nothing, the exception names slot.
            If surface Is Nothing Then
                Throw New ArgumentNullException(NameOf(surface))
            End If

            If preview Is Nothing Then
                Throw New ArgumentNullException(NameOf(preview))
            End If

            If slot Is Nothing Then
                Throw New ArgumentNullException(NameOf(slot))
            End If

            If text Is Nothing Then
                Throw New ArgumentNullException(NameOf(text))
            End If

            If gradientSurface Is Nothing Then
                Throw New ArgumentNullException(NameOf(gradientSurface))
            End If

            If marker Is Nothing Then
                Throw New ArgumentNullException(NameOf(marker))
            End If

            If swatch Is Nothing Then
                Throw New ArgumentNullException(NameOf(swatch))
            End If

            ' Assignment happens only after every check has passed.
            Me.Surface = surface
            Me.Preview = preview
            Me.Slot = slot

            Me.Text = text
            Me.GradientSurface = gradientSurface
            Me.Marker = marker
            Me.Swatch = swatch
        End Sub

    End Class

End Namespace
