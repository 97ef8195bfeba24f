' Collects the seven parts of a color picker theme into one object. Its read-only properties
' return exactly the instances given to the constructor. Every part is required, so a consumer can
' read any property without a Nothing check.
Namespace ZenleNor.Theming
Friend NotInheritable Class ColorPickerThemeRecipe
    Friend Sub New(
        surface As DRAVOLIOColorPickerSurfaceTheme,
        preview As DRAVOLIOColorPickerPreviewTheme,
        slot As DRAVOLIOColorPickerSlotTheme,
        text As DRAVOLIOColorPickerTextTheme,
        gradientSurface As DRAVOLIOColorPickerGradientSurfaceTheme,
        marker As DRAVOLIOColorPickerMarkerTheme,
        swatch As DRAVOLIOColorPickerSwatchTheme)

        ' All checks finish before any property is set, and they run in parameter order. If
        ' preview and marker are both Nothing, the exception names preview and nothing is stored.
        If surface Is Nothing Then Throw New ArgumentNullException(NameOf(surface))
        If preview Is Nothing Then Throw New ArgumentNullException(NameOf(preview))
        If slot Is Nothing Then Throw New ArgumentNullException(NameOf(slot))
        If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
        If gradientSurface Is Nothing Then Throw New ArgumentNullException(NameOf(gradientSurface))
        If marker Is Nothing Then Throw New ArgumentNullException(NameOf(marker))
        If swatch Is Nothing Then Throw New ArgumentNullException(NameOf(swatch))

        Me.Surface = surface
        Me.Preview = preview
        Me.Slot = slot
        Me.Text = text
        Me.GradientSurface = gradientSurface
        Me.Marker = marker
        Me.Swatch = swatch
    End Sub

    ''' <summary>
    ''' Read-only auto-properties can only be assigned in the constructor, so a recipe never changes
    ''' after it is built.
    ''' </summary>
    Friend ReadOnly Property Surface As DRAVOLIOColorPickerSurfaceTheme
    Friend ReadOnly Property Preview As DRAVOLIOColorPickerPreviewTheme
    Friend ReadOnly Property Slot As DRAVOLIOColorPickerSlotTheme
    Friend ReadOnly Property Text As DRAVOLIOColorPickerTextTheme
    Friend ReadOnly Property GradientSurface As DRAVOLIOColorPickerGradientSurfaceTheme
    Friend ReadOnly Property Marker As DRAVOLIOColorPickerMarkerTheme
    Friend ReadOnly Property Swatch As DRAVOLIOColorPickerSwatchTheme
End Class
End Namespace
