' Bundles the Skia canvas, its image info and a theme context for one render pass behind read-only
' properties. A Nothing context is tolerated: Dpi falls back to 1, Theme to Nothing and ThemeId to
' an empty string. The canvas may also be Nothing, which HasCanvas reports.
Imports SkiaSharp
Imports ZenleNor.Theming

Namespace ZenleNor.Application

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOApplicationRenderContext

        Private ReadOnly _canvas As SKCanvas
        Private ReadOnly _info As SKImageInfo
        Private ReadOnly _ctx As JalriRexContext

        Friend Sub New(ByVal canvas As SKCanvas, ByVal info As SKImageInfo, ByVal ctx As JalriRexContext)
            _canvas = canvas
            _info = info
            _ctx = ctx
        End Sub

        Friend ReadOnly Property Canvas As SKCanvas
            Get
                Return _canvas
            End Get
        End Property

        Friend ReadOnly Property ImageInfo As SKImageInfo
            Get
                Return _info
            End Get
        End Property

        Friend ReadOnly Property WidthPx As Integer
            Get
                Return _info.Width
            End Get
        End Property

        Friend ReadOnly Property HeightPx As Integer
            Get
                Return _info.Height
            End Get
        End Property

        Friend ReadOnly Property BoundsPx As SKRect
            Get
                ' A negative width or height is clamped to 0, so the rectangle never extends left
                ' of or above its origin.
                Return New SKRect(0F, 0F, Math.Max(0, _info.Width), Math.Max(0, _info.Height))
            End Get
        End Property

        Friend ReadOnly Property Dpi As Single
            Get
                Return If(_ctx Is Nothing, 1F, _ctx.Dpi)
            End Get
        End Property

        Friend ReadOnly Property Theme As IMASAppTheme
            Get
                Return If(_ctx Is Nothing, Nothing, _ctx.Theme)
            End Get
        End Property

        Friend ReadOnly Property ThemeId As String
            Get
                ' Reads Theme once, so either a Nothing context or a Nothing theme yields an empty
                ' string.
                Dim currentTheme = Me.Theme
                Return If(currentTheme Is Nothing, String.Empty, currentTheme.Id)
            End Get
        End Property

        Friend Function HasCanvas() As Boolean
            Return _canvas IsNot Nothing
        End Function

        Friend ReadOnly Property ThemeContext As JalriRexContext
            Get
                Return _ctx
            End Get
        End Property

    End Class

End Namespace
