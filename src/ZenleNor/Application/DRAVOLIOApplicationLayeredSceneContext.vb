' Carries the theme context and the pixel size of one layered-scene draw pass. The host's draw
' adapter builds it, and panel chrome drawing reads theme and DPI from it.
#Region "Usings"
Imports System
Imports System.ComponentModel
Imports ZenleNor.Theming

#End Region

Namespace ZenleNor.Application
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOApplicationLayeredSceneContext
        Private ReadOnly _themeContext As JalriRexContext
        Private ReadOnly _width As Integer
        Private ReadOnly _height As Integer

#Region "Constructor"
        ''' <summary>
        ''' Negative sizes become 0, so a width of -5 gives WidthPx 0. A null theme context throws
        ''' here instead of failing later in Dpi.
        ''' </summary>
        Friend Sub New(ByVal themeContext As JalriRexContext, ByVal width As Integer, ByVal height As Integer)
            If themeContext Is Nothing Then
                Throw New ArgumentNullException(NameOf(themeContext))
            End If

            _themeContext = themeContext
            _width = Math.Max(0, width)
            _height = Math.Max(0, height)
        End Sub
#End Region

#Region "Properties"
        ''' <summary>
        ''' Read from the theme context on each access and floored at 1, so a theme DPI of 0.5
        ''' reports 1.
        ''' </summary>
        Friend ReadOnly Property Dpi As Single
            Get
                Return Math.Max(1.0F, _themeContext.Dpi)
            End Get
        End Property

        Friend ReadOnly Property WidthPx As Integer
            Get
                Return _width
            End Get
        End Property

        Friend ReadOnly Property HeightPx As Integer
            Get
                Return _height
            End Get
        End Property

        Friend ReadOnly Property ThemeContextCore As JalriRexContext
            Get
                Return _themeContext
            End Get
        End Property

#End Region

    End Class
End Namespace
