' Holds the six theme parts a media view is painted with: four region themes (shell, toolbar,
' stage, footer), one control theme and one text theme. DRAVOLIOMediaVisualStyleResolver builds
' instances, and painters such as DRAVOLIOMediaControlPainter read them through the read-only
' properties.
Option Strict On
Option Explicit On

Imports ZenleNor.Theming

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOMediaVisualStyle

        ''' <summary>
        ''' Fields are assigned only in the constructor, so a style never changes after it is built
        ''' and can be reused across paint calls.
        ''' </summary>
        Private ReadOnly _Shell As ZenleNor.Theming.DRAVOLIOMediaRegionTheme
        Private ReadOnly _Toolbar As ZenleNor.Theming.DRAVOLIOMediaRegionTheme
        Private ReadOnly _Stage As ZenleNor.Theming.DRAVOLIOMediaRegionTheme
        Private ReadOnly _Footer As ZenleNor.Theming.DRAVOLIOMediaRegionTheme
        Private ReadOnly _Control As ZenleNor.Theming.DRAVOLIOMediaControlTheme
        Private ReadOnly _Text As ZenleNor.Theming.DRAVOLIOMediaTextTheme

        ''' <summary>
        ''' Arguments are stored without null checks; a part passed as Nothing stays Nothing, and
        ''' code reading that property must handle it.
        ''' </summary>
        Friend Sub New(ByVal shell As ZenleNor.Theming.DRAVOLIOMediaRegionTheme,
                       ByVal toolbar As ZenleNor.Theming.DRAVOLIOMediaRegionTheme,
                       ByVal stage As ZenleNor.Theming.DRAVOLIOMediaRegionTheme,
                       ByVal footer As ZenleNor.Theming.DRAVOLIOMediaRegionTheme,
                       ByVal control As ZenleNor.Theming.DRAVOLIOMediaControlTheme,
                       ByVal text As ZenleNor.Theming.DRAVOLIOMediaTextTheme)

            _Shell = shell
            _Toolbar = toolbar
            _Stage = stage
            _Footer = footer
            _Control = control
            _Text = text

        End Sub

        Friend ReadOnly Property Shell As ZenleNor.Theming.DRAVOLIOMediaRegionTheme
            Get
                Return _Shell
            End Get
        End Property

        Friend ReadOnly Property Toolbar As ZenleNor.Theming.DRAVOLIOMediaRegionTheme
            Get
                Return _Toolbar
            End Get
        End Property

        Friend ReadOnly Property Stage As ZenleNor.Theming.DRAVOLIOMediaRegionTheme
            Get
                Return _Stage
            End Get
        End Property

        Friend ReadOnly Property Footer As ZenleNor.Theming.DRAVOLIOMediaRegionTheme
            Get
                Return _Footer
            End Get
        End Property

        Friend ReadOnly Property Control As ZenleNor.Theming.DRAVOLIOMediaControlTheme
            Get
                Return _Control
            End Get
        End Property

        Friend ReadOnly Property Text As ZenleNor.Theming.DRAVOLIOMediaTextTheme
            Get
                Return _Text
            End Get
        End Property

    End Class

End Namespace
