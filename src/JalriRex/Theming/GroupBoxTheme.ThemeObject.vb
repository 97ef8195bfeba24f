' Defines the color data a group box is painted from: value-type groups for the surface, the title
' plate, the title text and the separator, plus the theme object that exposes them. Code inside
' the assembly first builds a GroupBoxThemeRecipe from the four groups, then passes it to the
' GroupBoxTheme constructor. That constructor copies each group into its own field and serves it
' through IGroupBoxTheme. Every group is a structure with read-only fields, so each copy is
' independent and nothing can alter a theme once it is made.
Option Explicit On
Option Strict On

Imports SkiaSharp

Namespace JalriRex.Theming

    ''' <summary>
    ''' Each normal color is paired with a disabled one in the same group, so one value carries both
    ''' states.
    ''' </summary>
    Public Structure GroupBoxSeparatorTheme

        Public ReadOnly Color As SKColor
        Public ReadOnly DisabledColor As SKColor

        Public Sub New(color As SKColor, disabledColor As SKColor)
            Me.Color = color
            Me.DisabledColor = disabledColor
        End Sub

    End Structure

    Public Structure GroupBoxSurfaceTheme

        Public ReadOnly PlainTop As SKColor
        Public ReadOnly PlainMid As SKColor
        Public ReadOnly PlainBottom As SKColor
        ''' <summary>
        ''' Stored as given with no range check, so a value outside 0 to 1 is kept unchanged.
        ''' </summary>
        Public ReadOnly PlainDisabledAlphaScale As Single

        Public Sub New(plainTop As SKColor, plainMid As SKColor, plainBottom As SKColor, plainDisabledAlphaScale As Single)
            Me.PlainTop = plainTop
            Me.PlainMid = plainMid
            Me.PlainBottom = plainBottom
            Me.PlainDisabledAlphaScale = plainDisabledAlphaScale
        End Sub

    End Structure

    Public Structure GroupBoxTextTheme

        Public ReadOnly Title As SKColor
        Public ReadOnly TitleDisabled As SKColor

        Public Sub New(title As SKColor, titleDisabled As SKColor)
            Me.Title = title
            Me.TitleDisabled = titleDisabled
        End Sub

    End Structure

    ''' <summary>
    ''' The structure is Public but its fields and constructor are Friend. Code outside the assembly
    ''' can hold and pass a value, but it can neither read the three variants nor build any value
    ''' other than the default, whose colors are all zero.
    ''' </summary>
    Public Structure GroupBoxTitlePlateTheme

        Friend ReadOnly Soft As GroupBoxTitlePlateVisualTheme
        Friend ReadOnly Premium As GroupBoxTitlePlateVisualTheme
        Friend ReadOnly Strong As GroupBoxTitlePlateVisualTheme

        Friend Sub New(
            soft As GroupBoxTitlePlateVisualTheme,
            premium As GroupBoxTitlePlateVisualTheme,
            strong As GroupBoxTitlePlateVisualTheme)

            Me.Soft = soft
            Me.Premium = premium
            Me.Strong = strong
        End Sub

    End Structure

    ''' <summary>
    ''' Carries one full title-plate look: five normal colors and five matching disabled colors,
    ''' declared in the same order.
    ''' </summary>
    Friend Structure GroupBoxTitlePlateVisualTheme

        Public ReadOnly Shadow As SKColor
        Public ReadOnly Top As SKColor
        Public ReadOnly Bottom As SKColor
        Public ReadOnly OuterStroke As SKColor
        Public ReadOnly InnerStroke As SKColor
        Public ReadOnly DisabledShadow As SKColor
        Public ReadOnly DisabledTop As SKColor
        Public ReadOnly DisabledBottom As SKColor
        Public ReadOnly DisabledOuterStroke As SKColor
        Public ReadOnly DisabledInnerStroke As SKColor

        Public Sub New(
            shadow As SKColor,
            top As SKColor,
            bottom As SKColor,
            outerStroke As SKColor,
            innerStroke As SKColor,
            disabledShadow As SKColor,
            disabledTop As SKColor,
            disabledBottom As SKColor,
            disabledOuterStroke As SKColor,
            disabledInnerStroke As SKColor)

            Me.Shadow = shadow
            Me.Top = top
            Me.Bottom = bottom
            Me.OuterStroke = outerStroke
            Me.InnerStroke = innerStroke
            Me.DisabledShadow = disabledShadow
            Me.DisabledTop = disabledTop
            Me.DisabledBottom = disabledBottom
            Me.DisabledOuterStroke = disabledOuterStroke
            Me.DisabledInnerStroke = disabledInnerStroke
        End Sub

    End Structure

    ''' <summary>
    ''' Public type with a Friend constructor, so outside code can use a GroupBoxTheme through
    ''' IGroupBoxTheme but only this assembly can create one.
    ''' </summary>
    Public NotInheritable Class GroupBoxTheme
        Implements IGroupBoxTheme

        Private ReadOnly _surface As GroupBoxSurfaceTheme
        Private ReadOnly _titlePlate As GroupBoxTitlePlateTheme
        Private ReadOnly _text As GroupBoxTextTheme
        Private ReadOnly _separator As GroupBoxSeparatorTheme

        Friend Sub New(recipe As GroupBoxThemeRecipe)
            ' The recipe is the one reference-type argument and so the only one that can be
            ' Nothing. The check fails fast instead of raising a NullReferenceException on the
            ' next line.
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))

            ' Each assignment copies a structure, so the theme holds its own values and keeps no
            ' reference to the recipe after construction.
            _surface = recipe.Surface
            _titlePlate = recipe.TitlePlate
            _text = recipe.Text
            _separator = recipe.Separator
        End Sub

        Public ReadOnly Property Surface As GroupBoxSurfaceTheme Implements IGroupBoxTheme.Surface
            Get
                Return _surface
            End Get
        End Property

        Public ReadOnly Property TitlePlate As GroupBoxTitlePlateTheme Implements IGroupBoxTheme.TitlePlate
            Get
                Return _titlePlate
            End Get
        End Property

        Public ReadOnly Property Text As GroupBoxTextTheme Implements IGroupBoxTheme.Text
            Get
                Return _text
            End Get
        End Property

        Public ReadOnly Property Separator As GroupBoxSeparatorTheme Implements IGroupBoxTheme.Separator
            Get
                Return _separator
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Friend carrier that bundles the four groups so the theme constructor takes a single
    ''' argument. It has no behavior of its own.
    ''' </summary>
    Friend NotInheritable Class GroupBoxThemeRecipe

        Private ReadOnly _surface As GroupBoxSurfaceTheme
        Private ReadOnly _titlePlate As GroupBoxTitlePlateTheme
        Private ReadOnly _text As GroupBoxTextTheme
        Private ReadOnly _separator As GroupBoxSeparatorTheme

        ''' <summary>
        ''' No null checks are possible here: every parameter is a structure, and passing Nothing
        ''' for one gives its default value with all colors zero.
        ''' </summary>
        Public Sub New(
            surface As GroupBoxSurfaceTheme,
            titlePlate As GroupBoxTitlePlateTheme,
            text As GroupBoxTextTheme,
            separator As GroupBoxSeparatorTheme)

            _surface = surface
            _titlePlate = titlePlate
            _text = text
            _separator = separator
        End Sub

        Public ReadOnly Property Surface As GroupBoxSurfaceTheme
            Get
                Return _surface
            End Get
        End Property

        Public ReadOnly Property TitlePlate As GroupBoxTitlePlateTheme
            Get
                Return _titlePlate
            End Get
        End Property

        Public ReadOnly Property Text As GroupBoxTextTheme
            Get
                Return _text
            End Get
        End Property

        Public ReadOnly Property Separator As GroupBoxSeparatorTheme
            Get
                Return _separator
            End Get
        End Property

    End Class

End Namespace
