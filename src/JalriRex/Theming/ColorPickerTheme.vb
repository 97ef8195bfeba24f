' Presents the color picker's seven color groups through IColorPickerTheme. Only code in the same
' assembly can build an instance, through the Friend constructor that takes a
' ColorPickerThemeRecipe. The constructor copies each group reference once, and every property
' then returns its stored reference unchanged. Because the recipe's constructor rejects any
' Nothing group and its properties are read-only, a theme built from a recipe holds seven non-null
' groups.
Imports System
Imports SkiaSharp
Namespace JalriRex.Theming

    ' ==================================================
    ' Control theme registry
    ' ==================================================

    Public NotInheritable Class ColorPickerTheme
        Implements IColorPickerTheme

        ''' <summary>
        ''' Read-only fields, set once in the constructor, so the theme cannot be pointed at
        ''' different groups later.
        ''' </summary>
        Private ReadOnly _surface As ColorPickerSurfaceTheme
        Private ReadOnly _preview As ColorPickerPreviewTheme
        Private ReadOnly _slot As ColorPickerSlotTheme
        Private ReadOnly _text As ColorPickerTextTheme
        Private ReadOnly _gradientSurface As ColorPickerGradientSurfaceTheme
        Private ReadOnly _marker As ColorPickerMarkerTheme
        Private ReadOnly _swatch As ColorPickerSwatchTheme

        Friend Sub New(recipe As ColorPickerThemeRecipe)

            ' Only the recipe itself is checked here; the individual groups are not rechecked
            ' because the recipe already refused Nothing for each of them.
            If recipe Is Nothing Then
                Throw New ArgumentNullException(NameOf(recipe))
            End If

            ' Only references are copied, so the theme and the recipe share the same group
            ' objects; since every group's properties are read-only, this sharing cannot let one
            ' side alter the other.
            Me._surface = recipe.Surface
            Me._preview = recipe.Preview
            Me._slot = recipe.Slot
            Me._text = recipe.Text
            Me._gradientSurface = recipe.GradientSurface
            Me._marker = recipe.Marker
            Me._swatch = recipe.Swatch
        End Sub

        Public ReadOnly Property Surface As ColorPickerSurfaceTheme Implements IColorPickerTheme.Surface
            Get
                Return Me._surface
            End Get
        End Property

        Public ReadOnly Property Preview As ColorPickerPreviewTheme Implements IColorPickerTheme.Preview
            Get
                Return Me._preview
            End Get
        End Property

        Public ReadOnly Property Slot As ColorPickerSlotTheme Implements IColorPickerTheme.Slot
            Get
                Return Me._slot
            End Get
        End Property

        Public ReadOnly Property Text As ColorPickerTextTheme Implements IColorPickerTheme.Text
            Get
                Return Me._text
            End Get
        End Property

        Public ReadOnly Property GradientSurface As ColorPickerGradientSurfaceTheme Implements IColorPickerTheme.GradientSurface
            Get
                Return Me._gradientSurface
            End Get
        End Property

        Public ReadOnly Property Marker As ColorPickerMarkerTheme Implements IColorPickerTheme.Marker
            Get
                Return Me._marker
            End Get
        End Property

        Public ReadOnly Property Swatch As ColorPickerSwatchTheme Implements IColorPickerTheme.Swatch
            Get
                Return Me._swatch
            End Get
        End Property

    End Class

End Namespace
