Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel

Namespace ZenleNor.Theming

    ''' <summary>
    ''' Read-only view over a ColorPickerThemeRecipe, exposed through IMASColorPickerTheme.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class ColorPickerTheme
        Implements IMASColorPickerTheme

        ''' <summary>
        ''' Seven ReadOnly fields, each backing one property below; being ReadOnly, they can be set
        ''' only in the constructor, so the view has no way to change after it is built.
        ''' </summary>
        Private ReadOnly _surface As DRAVOLIOColorPickerSurfaceTheme
        Private ReadOnly _preview As DRAVOLIOColorPickerPreviewTheme
        Private ReadOnly _slot As DRAVOLIOColorPickerSlotTheme
        Private ReadOnly _text As DRAVOLIOColorPickerTextTheme
        Private ReadOnly _gradientSurface As DRAVOLIOColorPickerGradientSurfaceTheme
        Private ReadOnly _marker As DRAVOLIOColorPickerMarkerTheme
        Private ReadOnly _swatch As DRAVOLIOColorPickerSwatchTheme

        ''' <summary>
        ''' Only the recipe itself is checked. A part that is Nothing is stored and later returned
        ''' unchanged.
        ''' </summary>
        Friend Sub New(recipe As ColorPickerThemeRecipe)
            ' The recipe is checked before any part is read, so a missing recipe raises
            ' ArgumentNullException with the parameter name instead of failing on the first
            ' recipe.Surface access.
            If recipe Is Nothing Then
                Throw New ArgumentNullException(NameOf(recipe))
            End If

            ' Each part is read once here, so the properties keep returning these references even
            ' if the recipe later reports different ones.
            _surface = recipe.Surface
            ' Each remaining part is copied the same way; no part is validated or transformed, so
            ' whatever the recipe reports here is exactly what the matching property will hand
            ' out.
            _preview = recipe.Preview
            _slot = recipe.Slot
            _text = recipe.Text
            _gradientSurface = recipe.GradientSurface
            _marker = recipe.Marker
            _swatch = recipe.Swatch
        End Sub

        ''' <summary>
        ''' Getters only return the captured field; none calls back into the recipe, so reads are
        ''' cheap and give the same value on every call.
        ''' </summary>
        Public ReadOnly Property Surface As DRAVOLIOColorPickerSurfaceTheme Implements IMASColorPickerTheme.Surface
            Get
                Return _surface
            End Get
        End Property

        Public ReadOnly Property Preview As DRAVOLIOColorPickerPreviewTheme Implements IMASColorPickerTheme.Preview
            Get
                Return _preview
            End Get
        End Property

        Public ReadOnly Property Slot As DRAVOLIOColorPickerSlotTheme Implements IMASColorPickerTheme.Slot
            Get
                Return _slot
            End Get
        End Property

        Public ReadOnly Property Text As DRAVOLIOColorPickerTextTheme Implements IMASColorPickerTheme.Text
            Get
                Return _text
            End Get
        End Property

        Public ReadOnly Property GradientSurface As DRAVOLIOColorPickerGradientSurfaceTheme Implements IMASColorPickerTheme.GradientSurface
            Get
                Return _gradientSurface
            End Get
        End Property

        Public ReadOnly Property Marker As DRAVOLIOColorPickerMarkerTheme Implements IMASColorPickerTheme.Marker
            Get
                Return _marker
            End Get
        End Property

        ''' <summary>
        ''' Swatch is the last of the seven parts; adding a part means a new field, a new assignment
        ''' in the constructor and a new property implementing the interface member.
        ''' </summary>
        Public ReadOnly Property Swatch As DRAVOLIOColorPickerSwatchTheme Implements IMASColorPickerTheme.Swatch
            Get
                Return _swatch
            End Get
        End Property

    End Class

End Namespace
