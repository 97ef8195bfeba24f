Namespace ZenleNor.Theming

#Region "Recipe"

    ''' <summary>
    ''' Internal recipe for constructing a themed media visual set.
    ''' </summary>
    Friend NotInheritable Class MediaThemeRecipe
#Region "Constructor"
        ''' <summary>
        ''' No argument is checked, so any part may be Nothing. MediaTheme then copies that Nothing
        ''' through to its readers.
        ''' </summary>
        Friend Sub New(ByVal shell As DRAVOLIOMediaRegionTheme,
                       ByVal toolbar As DRAVOLIOMediaRegionTheme,
                       ByVal stage As DRAVOLIOMediaRegionTheme,
                       ByVal footer As DRAVOLIOMediaRegionTheme,
                       ByVal control As DRAVOLIOMediaControlTheme,
                       ByVal text As DRAVOLIOMediaTextTheme)
            ' Assign shell region theme
            _Shell = shell
            ' Assign toolbar region theme
            _Toolbar = toolbar
            ' Assign stage region theme
            _Stage = stage
            ' Assign footer region theme
            _Footer = footer
            ' Assign control theme
            _Control = control
            ' Assign text theme
            _Text = text
        End Sub
#End Region

#Region "Backing Fields"
        ''' <summary>
        ''' The fields are written only in the constructor and have no setters, so a recipe is fixed
        ''' once built.
        ''' </summary>
        Private _Shell As DRAVOLIOMediaRegionTheme
        Private _Toolbar As DRAVOLIOMediaRegionTheme
        Private _Stage As DRAVOLIOMediaRegionTheme
        Private _Footer As DRAVOLIOMediaRegionTheme
        Private _Control As DRAVOLIOMediaControlTheme
        Private _Text As DRAVOLIOMediaTextTheme
#End Region

#Region "Properties - Public"

        ''' <summary>
        ''' This returns the stored reference itself, so MediaTheme and any other reader get the
        ''' same instance.
        ''' </summary>
        Friend ReadOnly Property Shell As DRAVOLIOMediaRegionTheme
            Get
                ' Return shell region theme
                Return _Shell
            End Get
        End Property

        Friend ReadOnly Property Toolbar As DRAVOLIOMediaRegionTheme
            Get
                ' Return toolbar region theme
                Return _Toolbar
            End Get
        End Property

        Friend ReadOnly Property Stage As DRAVOLIOMediaRegionTheme
            Get
                ' Return stage region theme
                Return _Stage
            End Get
        End Property

        Friend ReadOnly Property Footer As DRAVOLIOMediaRegionTheme
            Get
                ' Return footer region theme
                Return _Footer
            End Get
        End Property

        Friend ReadOnly Property Control As DRAVOLIOMediaControlTheme
            Get
                ' Return control theme
                Return _Control
            End Get
        End Property

        Friend ReadOnly Property Text As DRAVOLIOMediaTextTheme
            Get
                ' Return text theme
                Return _Text
            End Get
        End Property
#End Region

    End Class

#End Region

End Namespace
