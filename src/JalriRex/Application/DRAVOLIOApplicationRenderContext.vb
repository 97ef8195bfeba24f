' Bundles the SkiaSharp canvas, the surface's image info and an optional theme context, and
' exposes them read-only for one rendering pass. Size members read straight from the image info.
' Theme-derived members fall back to defaults when no theme context was given, so callers need no
' null checks of their own.
Option Strict On
Option Explicit On

Imports JalriRex.Theming
Imports SkiaSharp

Namespace JalriRex.Application
    Public NotInheritable Class DRAVOLIOApplicationRenderContext
        Private ReadOnly _canvas As SKCanvas
        Private ReadOnly _info As SKImageInfo
        Private ReadOnly _ctx As ThemeContext

        ''' <summary>
        ''' None of the arguments is checked, so the canvas or the theme context may be Nothing;
        ''' HasCanvas and the fallbacks below cover that.
        ''' </summary>
        Friend Sub New(canvas As SKCanvas, info As SKImageInfo, ctx As ThemeContext)
            _canvas = canvas
            _info = info
            _ctx = ctx
        End Sub

        Public ReadOnly Property Canvas As SKCanvas
            Get
                Return _canvas
            End Get
        End Property

        Public ReadOnly Property ImageInfo As SKImageInfo
            Get
                Return _info
            End Get
        End Property

        Public ReadOnly Property WidthPx As Integer
            Get
                Return _info.Width
            End Get
        End Property

        Public ReadOnly Property HeightPx As Integer
            Get
                Return _info.Height
            End Get
        End Property

        Public ReadOnly Property BoundsPx As SKRect
            Get
                ' Negative dimensions are clamped to zero, so an image info of -5 by 20 gives the
                ' rectangle 0,0 to 0,20, while WidthPx would still report -5.
                Return New SKRect(0, 0, Math.Max(0, _info.Width), Math.Max(0, _info.Height))
            End Get
        End Property

        Public ReadOnly Property Dpi As Single
            Get
                ' Without a theme context the scale factor is 1.
                Return If(_ctx Is Nothing, 1.0F, _ctx.Dpi)
            End Get
        End Property

        Public ReadOnly Property Theme As IAppTheme
            Get
                Return If(_ctx Is Nothing, Nothing, _ctx.Theme)
            End Get
        End Property

        Public ReadOnly Property ThemeId As String
            Get
                Dim t = Me.Theme
                Return If(t Is Nothing, String.Empty, t.Id)
            End Get
        End Property

        Public Function HasCanvas() As Boolean
            Return _canvas IsNot Nothing
        End Function

        Friend ReadOnly Property ThemeContext As ThemeContext
            Get
                Return _ctx
            End Get
        End Property
    End Class
End Namespace
