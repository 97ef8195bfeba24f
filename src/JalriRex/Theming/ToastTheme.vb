Imports SkiaSharp

Namespace JalriRex.Theming
''' <summary>
''' Internal toast panel material recipe.
''' </summary>
Friend NotInheritable Class ToastSurfaceTheme

    ''' <summary>
    ''' Creates a toast surface recipe.
    ''' </summary>
    ''' <param name="panelRecipe">Shared panel recipe for toast cards.</param>
    Public Sub New(panelRecipe As ToastPanelRecipe)

        ' Stored without a null check; the panel recipe is fixed once set, as the property has no
        ' setter.
        Me.PanelRecipe = panelRecipe

    End Sub

    ''' <summary>
    ''' Shared panel recipe consumed by the toast renderer.
    ''' </summary>
    Public ReadOnly Property PanelRecipe As ToastPanelRecipe

End Class

''' <summary>
''' Public toast text color token group.
''' </summary>
Public NotInheritable Class ToastTextTheme

    ''' <summary>
    ''' Creates toast text colors.
    ''' </summary>
    ''' <param name="title">Headline text color.</param>
    ''' <param name="message">Body text color.</param>
    Public Sub New(title As SKColor, message As SKColor)

        ' Title and Message are both SKColor and map by position; neither can change after
        ' construction.
        Me.Title = title
        Me.Message = message

    End Sub

    ''' <summary>
    ''' Headline text color.
    ''' </summary>
    Public ReadOnly Property Title As SKColor

    ''' <summary>
    ''' Body text color.
    ''' </summary>
    Public ReadOnly Property Message As SKColor

End Class

''' <summary>
''' Internal recipe bundle for toast styling.
''' </summary>
Friend NotInheritable Class ToastThemeRecipe

    Private ReadOnly _text As ToastTextTheme
    Private ReadOnly _tones As ToastTonesTheme

    ''' <summary>
    ''' Creates the toast recipe.
    ''' </summary>
    ''' <param name="text">Toast text colors.</param>
    ''' <param name="tones">Semantic toast tones.</param>
    Public Sub New(text As ToastTextTheme, tones As ToastTonesTheme)

        ' Both parts are checked here, so ToastTheme can copy them without checks of its own.
        If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
        If tones Is Nothing Then Throw New ArgumentNullException(NameOf(tones))

        _text = text
        _tones = tones

    End Sub

    ''' <summary>
    ''' Toast text colors.
    ''' </summary>
    Public ReadOnly Property Text As ToastTextTheme
        Get
            Return _text
        End Get
    End Property

    ''' <summary>
    ''' Semantic toast tones.
    ''' </summary>
    Public ReadOnly Property Tones As ToastTonesTheme
        Get
            Return _tones
        End Get
    End Property

End Class

''' <summary>
''' Public toast theme facade.
''' </summary>
Public NotInheritable Class ToastTheme
    Implements IToastTheme

    Private ReadOnly _text As ToastTextTheme
    Private ReadOnly _tones As ToastTonesTheme

    ''' <summary>
    ''' Creates the public toast facade.
    ''' </summary>
    ''' <param name="recipe">Toast recipe.</param>
    Friend Sub New(recipe As ToastThemeRecipe)

        ' Fail with the parameter name rather than a NullReferenceException on reading
        ' recipe.Text.
        If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))

        _text = recipe.Text
        _tones = recipe.Tones

    End Sub

    ''' <summary>
    ''' Neutral theme-owned toast text colors.
    ''' </summary>
    Public ReadOnly Property Text As ToastTextTheme Implements IToastTheme.Text
        Get
            Return _text
        End Get
    End Property

    ''' <summary>
    ''' Borrowed semantic toast tones.
    ''' </summary>
    Public ReadOnly Property Tones As ToastTonesTheme Implements IToastTheme.Tones
        Get
            ' ToastTonesTheme is public but its tone properties are Friend, so code outside the
            ' assembly receives this object without being able to read individual tones.
            Return _tones
        End Get
    End Property

End Class
End Namespace
