' Bundles the four style groups a preview card uses (shell, viewport, toolbar and text) into one
' internal recipe. The constructor stores each argument as given, and each read-only property
' returns its stored group.
Imports SkiaSharp

Namespace JalriRex.Theming
''' <summary>
''' Internal recipe bundle for preview-card styling.
''' </summary>
Friend NotInheritable Class PreviewCardThemeRecipe

    Private ReadOnly _shell As PreviewCardShellTheme
    Private ReadOnly _viewport As PreviewCardViewportTheme
    Private ReadOnly _toolbar As PreviewCardToolbarTheme
    Private ReadOnly _text As PreviewCardTextTheme

    Public Sub New(shell As PreviewCardShellTheme,
                   viewport As PreviewCardViewportTheme,
                   toolbar As PreviewCardToolbarTheme,
                   text As PreviewCardTextTheme)
        ' Assignment follows the parameter order shell, viewport, toolbar, text. The fields are
        ' ReadOnly, so these are the only assignments they ever receive.
        _shell = shell
        _viewport = viewport
        _toolbar = toolbar
        _text = text
    End Sub

    Public ReadOnly Property Shell As PreviewCardShellTheme
        Get
            Return _shell
        End Get
    End Property

    Public ReadOnly Property Viewport As PreviewCardViewportTheme
        Get
            Return _viewport
        End Get
    End Property

    Public ReadOnly Property Toolbar As PreviewCardToolbarTheme
        Get
            Return _toolbar
        End Get
    End Property

    Public ReadOnly Property Text As PreviewCardTextTheme
        Get
            Return _text
        End Get
    End Property

End Class
End Namespace
