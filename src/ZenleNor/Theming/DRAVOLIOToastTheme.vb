' Holds the parts of a toast theme. These are a surface wrapper around a panel recipe, the title
' and message colors, and a theme that takes the text colors and tone palettes from a
' ToastThemeRecipe and exposes them through IMASToastTheme.
Imports System.ComponentModel
Imports SkiaSharp

Namespace ZenleNor.Theming
Friend NotInheritable Class ToastSurfaceTheme
    ''' <summary>
    ''' Unlike the recipes, this constructor has no Nothing check, so a Nothing panel recipe is
    ''' stored as given.
    ''' </summary>
    Friend Sub New(panelRecipe As ToastPanelRecipe)
        Me.PanelRecipe = panelRecipe
    End Sub

    Friend ReadOnly Property PanelRecipe As ToastPanelRecipe
End Class

<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOToastTextTheme
    Friend Sub New(title As SkiaSharp.SKColor,
                   message As SkiaSharp.SKColor)
        Me.Title = title
        Me.Message = message
    End Sub

    Friend ReadOnly Property Title As SkiaSharp.SKColor
    Friend ReadOnly Property Message As SkiaSharp.SKColor
End Class

<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class ToastTheme
    Implements IMASToastTheme

    Private ReadOnly _text As DRAVOLIOToastTextTheme
    Private ReadOnly _tones As DRAVOLIOToastTonesTheme

    ''' <summary>
    ''' Copies both references from a recipe that has already rejected Nothing parts.
    ''' </summary>
    Friend Sub New(recipe As ToastThemeRecipe)
        If recipe Is Nothing Then
            Throw New ArgumentNullException(NameOf(recipe))
        End If

        _text = recipe.Text
        _tones = recipe.Tones
    End Sub

    Public ReadOnly Property Text As DRAVOLIOToastTextTheme Implements IMASToastTheme.Text
        Get
            Return _text
        End Get
    End Property

    Public ReadOnly Property Tones As DRAVOLIOToastTonesTheme Implements IMASToastTheme.Tones
        Get
            Return _tones
        End Get
    End Property
End Class
End Namespace
