' Gathers every color and state layer an input control draws with into seven immutable structures.
' These cover the surface, borders, text and interaction states, plus the search, password and
' numeric affordances. InputThemeRecipe receives the seven groups in its constructor. The public
' InputTheme copies them out of a recipe once, when it is built, and exposes them through
' IInputTheme. Because every group is a structure, each assignment and each property read works on
' a copy. No caller can change the values held by a recipe or a theme through what it gets back.
Imports SkiaSharp
Imports JalriRex.Theming

Namespace JalriRex.Theming
' *==============================================================================================================================================*
' * 
' * *─────────────────────────────────────────────────────────────────────────*
' * │ Recipe for control-local input styling.                               │
' * │ Design: Internal feature recipe with control-owned token aliases.     │
' * *─────────────────────────────────────────────────────────────────────────*
' *
' *==============================================================================================================================================*
Friend NotInheritable Class InputThemeRecipe

#Region " Region: Data Fields "

    Private ReadOnly _surface As InputSurfaceTheme
    Private ReadOnly _border As InputBorderTheme
    Private ReadOnly _text As InputTextTheme
    Private ReadOnly _states As InputStateTheme
    Private ReadOnly _search As InputSearchTheme
    Private ReadOnly _password As InputPasswordTheme
    Private ReadOnly _numeric As InputNumericTheme

#End Region

#Region " Region: Constructors "

    ''' <summary>
    ''' Creates an immutable input recipe.
    ''' </summary>
    Public Sub New(
        surface As InputSurfaceTheme,
        border As InputBorderTheme,
        text As InputTextTheme,
        states As InputStateTheme,
        search As InputSearchTheme,
        password As InputPasswordTheme,
        numeric As InputNumericTheme
    )

        ' All seven parameters are structures, so none of them can be Nothing and they are stored
        ' without checks. Each field receives its own copy of the argument, and being ReadOnly it
        ' is assigned only here.
        _surface = surface
        _border = border
        _text = text
        _states = states
        _search = search
        _password = password
        _numeric = numeric
    End Sub

#End Region

#Region " Region: Properties "

    Public ReadOnly Property Surface As InputSurfaceTheme
        Get
            Return _surface
        End Get
    End Property

    Public ReadOnly Property Border As InputBorderTheme
        Get
            Return _border
        End Get
    End Property

    Public ReadOnly Property Text As InputTextTheme
        Get
            Return _text
        End Get
    End Property

    Public ReadOnly Property States As InputStateTheme
        Get
            Return _states
        End Get
    End Property

    Public ReadOnly Property Search As InputSearchTheme
        Get
            Return _search
        End Get
    End Property

    Public ReadOnly Property Password As InputPasswordTheme
        Get
            Return _password
        End Get
    End Property

    Public ReadOnly Property Numeric As InputNumericTheme
        Get
            Return _numeric
        End Get
    End Property

#End Region

End Class

''' <summary>
''' Control-local surface colors for input rendering.
''' </summary>
Public Structure InputSurfaceTheme

#Region " Region: Data Fields "

    ''' <summary>
    ''' Public ReadOnly fields of a structure can be set only in its constructor, so a surface value
    ''' is fixed once built. A default InputSurfaceTheme, made without calling the constructor,
    ''' leaves every color at the default SKColor value.
    ''' </summary>
    Public ReadOnly Top As SKColor
    Public ReadOnly Mid As SKColor
    Public ReadOnly Bot As SKColor
    Public ReadOnly MaterialWash As SKColor
    Public ReadOnly ReadOnlyTop As SKColor
    Public ReadOnly ReadOnlyMid As SKColor
    Public ReadOnly ReadOnlyBot As SKColor

#End Region

#Region " Region: Constructors "

    ''' <summary>
    ''' Creates input surface tokens.
    ''' </summary>
    Public Sub New(
        top As SKColor,
        mid As SKColor,
        bot As SKColor,
        materialWash As SKColor,
        readOnlyTop As SKColor,
        readOnlyMid As SKColor,
        readOnlyBot As SKColor
    )

        ' Me is required because VB names are case-insensitive: the parameter top hides the field
        ' Top. Without Me, each line would assign a parameter to itself and leave the field at its
        ' default.
        Me.Top = top
        Me.Mid = mid
        Me.Bot = bot
        Me.MaterialWash = materialWash
        Me.ReadOnlyTop = readOnlyTop
        Me.ReadOnlyMid = readOnlyMid
        Me.ReadOnlyBot = readOnlyBot
    End Sub

#End Region

End Structure

''' <summary>
''' Control-local border colors for input rendering.
''' </summary>
Public Structure InputBorderTheme

#Region " Region: Data Fields "

    ''' <summary>
    ''' Six colors of the same type are taken by position in the constructor. Swapping two arguments
    ''' at a call site still compiles, and the mistake shows only as wrong colors on screen.
    ''' </summary>
    Public ReadOnly Hairline As SKColor
    Public ReadOnly Outer As SKColor
    Public ReadOnly InnerHighlight As SKColor
    Public ReadOnly ReadOnlyBorder As SKColor
    Public ReadOnly DisabledBorder As SKColor
    ''' <summary>Strong semantic focus base used for material input actions.</summary>
    Public ReadOnly FocusBase As SKColor

#End Region

#Region " Region: Constructors "

    ''' <summary>
    ''' Creates input border tokens.
    ''' </summary>
    Public Sub New(
        hairline As SKColor,
        outer As SKColor,
        innerHighlight As SKColor,
        readOnlyBorder As SKColor,
        disabledBorder As SKColor,
        focusBase As SKColor
    )

        ' As in the surface structure, Me selects the field over the same-named parameter;
        ' dropping it would leave every border color at its default.
        Me.Hairline = hairline
        Me.Outer = outer
        Me.InnerHighlight = innerHighlight
        Me.ReadOnlyBorder = readOnlyBorder
        Me.DisabledBorder = disabledBorder
        Me.FocusBase = focusBase
    End Sub

#End Region

End Structure

''' <summary>
''' Control-local interaction layers for input rendering.
''' </summary>
Public Structure InputStateTheme

#Region " Region: Data Fields "

    ''' <summary>
    ''' Unlike the other input groups, this one holds state values rather than plain SKColor values:
    ''' three MelneZaThemeState values and one InteractionThemeLayer.
    ''' </summary>
    Public ReadOnly Hover As MelneZaThemeState
    Public ReadOnly Pressed As MelneZaThemeState
    Public ReadOnly Focused As MelneZaThemeState
    Public ReadOnly DisabledFill As InteractionThemeLayer

#End Region

#Region " Region: Constructors "

    ''' <summary>
    ''' Creates input state layer tokens.
    ''' </summary>
    Public Sub New(
        hover As MelneZaThemeState,
        pressed As MelneZaThemeState,
        focused As MelneZaThemeState,
        disabledFill As InteractionThemeLayer
    )

        ' The fields are ReadOnly, so these four assignments are the only time they are set for a
        ' given value of the structure.
        Me.Hover = hover
        Me.Pressed = pressed
        Me.Focused = focused
        Me.DisabledFill = disabledFill
    End Sub

#End Region

End Structure

''' <summary>
''' Control-local text and glyph colors for input rendering.
''' </summary>
Public Structure InputTextTheme

#Region " Region: Data Fields "

    ''' <summary>
    ''' The field is named ReadOnlyText rather than ReadOnly because ReadOnly is a VB keyword and
    ''' could not name a field without brackets.
    ''' </summary>
    Public ReadOnly Normal As SKColor
    Public ReadOnly Disabled As SKColor
    Public ReadOnly Placeholder As SKColor
    Public ReadOnly ReadOnlyText As SKColor

#End Region

#Region " Region: Constructors "

    ''' <summary>
    ''' Creates input text tokens.
    ''' </summary>
    Public Sub New(
        normalCol As SKColor,
        disabledCol As SKColor,
        placeholderCol As SKColor,
        readOnlyCol As SKColor
    )

        ' Here the parameter names end in Col and differ from the field names, so the mapping is
        ' set only by this order: normal, disabled, placeholder, read-only.
        Me.Normal = normalCol
        Me.Disabled = disabledCol
        Me.Placeholder = placeholderCol
        Me.ReadOnlyText = readOnlyCol
    End Sub

#End Region

End Structure

''' <summary>
''' Control-local search affordance colors for input rendering.
''' </summary>
Public Structure InputSearchTheme

#Region " Region: Data Fields "

    ''' <summary>
    ''' Two colors only, fixed at construction like every other input group.
    ''' </summary>
    Public ReadOnly Icon As SKColor
    Public ReadOnly DisabledIcon As SKColor

#End Region

#Region " Region: Constructors "

    ''' <summary>
    ''' Creates input search-affordance tokens.
    ''' </summary>
    Public Sub New(
        icon As SKColor,
        disabledIcon As SKColor
    )

        Me.Icon = icon
        Me.DisabledIcon = disabledIcon
    End Sub

#End Region

End Structure

''' <summary>
''' Control-local password affordance colors for input rendering.
''' </summary>
Public Structure InputPasswordTheme

#Region " Region: Data Fields "

    ''' <summary>
    ''' The password group has an ActiveGlyph that the numeric group lacks. Although both pair a
    ''' separator with glyph colors, the two structures cannot stand in for one another.
    ''' </summary>
    Public ReadOnly Separator As SKColor
    Public ReadOnly Glyph As SKColor
    Public ReadOnly ActiveGlyph As SKColor
    Public ReadOnly DisabledGlyph As SKColor

#End Region

#Region " Region: Constructors "

    ''' <summary>
    ''' Creates password affordance tokens.
    ''' </summary>
    Public Sub New(
        separator As SKColor,
        glyph As SKColor,
        activeGlyph As SKColor,
        disabledGlyph As SKColor
    )

        Me.Separator = separator
        Me.Glyph = glyph
        Me.ActiveGlyph = activeGlyph
        Me.DisabledGlyph = disabledGlyph
    End Sub

#End Region

End Structure

''' <summary>
''' Control-local numeric stepper colors for input rendering.
''' </summary>
Public Structure InputNumericTheme

#Region " Region: Data Fields "

    ''' <summary>
    ''' Three colors, all assigned in the constructor below and never changed afterwards.
    ''' </summary>
    Public ReadOnly Separator As SKColor
    Public ReadOnly Glyph As SKColor
    Public ReadOnly DisabledGlyph As SKColor

#End Region

#Region " Region: Constructors "

    ''' <summary>
    ''' Creates numeric stepper tokens.
    ''' </summary>
    Public Sub New(
        separator As SKColor,
        glyph As SKColor,
        disabledGlyph As SKColor
    )

        Me.Separator = separator
        Me.Glyph = glyph
        Me.DisabledGlyph = disabledGlyph
    End Sub

#End Region

End Structure

''' <summary>
''' Public stateful theme facade for input styling.
''' </summary>
Public NotInheritable Class InputTheme
    Implements IInputTheme

#Region " Region: Data Fields "

    Private ReadOnly _surface As InputSurfaceTheme
    Private ReadOnly _border As InputBorderTheme
    Private ReadOnly _text As InputTextTheme
    Private ReadOnly _states As InputStateTheme
    Private ReadOnly _search As InputSearchTheme
    Private ReadOnly _password As InputPasswordTheme
    Private ReadOnly _numeric As InputNumericTheme

#End Region

#Region " Region: Constructors "

    ''' <summary>
    ''' Creates an immutable input theme facade.
    ''' </summary>
    Friend Sub New(recipe As InputThemeRecipe)
        ' Nothing is the only argument rejected. The recipe's groups are structures and cannot be
        ' Nothing, so the copies below cannot fail.
        If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))

        ' Each assignment copies a structure, so from this point the theme holds values
        ' independent of the recipe object.
        _surface = recipe.Surface
        _border = recipe.Border
        _text = recipe.Text
        _states = recipe.States
        _search = recipe.Search
        _password = recipe.Password
        _numeric = recipe.Numeric
    End Sub

#End Region

#Region " Region: Properties "

    ''' <summary>
    ''' Each getter returns a copy of the stored structure, so changing a returned value never
    ''' alters the theme.
    ''' </summary>
    Public ReadOnly Property Surface As InputSurfaceTheme Implements IInputTheme.Surface
        Get
            Return _surface
        End Get
    End Property

    Public ReadOnly Property Border As InputBorderTheme Implements IInputTheme.Border
        Get
            Return _border
        End Get
    End Property

    Public ReadOnly Property Text As InputTextTheme Implements IInputTheme.Text
        Get
            Return _text
        End Get
    End Property

    Public ReadOnly Property States As InputStateTheme Implements IInputTheme.States
        Get
            Return _states
        End Get
    End Property

    Public ReadOnly Property Search As InputSearchTheme Implements IInputTheme.Search
        Get
            Return _search
        End Get
    End Property

    Public ReadOnly Property Password As InputPasswordTheme Implements IInputTheme.Password
        Get
            Return _password
        End Get
    End Property

    Public ReadOnly Property Numeric As InputNumericTheme Implements IInputTheme.Numeric
        Get
            Return _numeric
        End Get
    End Property

#End Region

End Class
End Namespace
