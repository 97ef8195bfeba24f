Option Strict On
Option Explicit On

Namespace JalriRex.Components

#Region "DRAVOLIOTabControl"

#Region "Enums"


    ''' <summary>
    ''' Identifies a nav button half (left button / right button) within a tab nav button pair.
    ''' </summary>
    Friend Enum DRAVOLIOTabNavButtonKind
        ''' <summary>
        ''' None is 0. LeftButton and RightButton take 1 and 2 implicitly.
        ''' </summary>
        None = 0
        LeftButton
        RightButton
    End Enum
#End Region

#Region "Layout types"

#End Region

#Region "Tab Render State"


    ''' <summary>
    ''' The theme fields are references and are Nothing in a default instance.
    ''' </summary>
    Friend Structure DRAVOLIOTabRenderEnv
        Public Dpi As Single
        Public RingMetrics As General.SurfaceRing.Metrics
        Public AppTheme As Theming.IAppTheme
        Public Surface As Theming.IAcrylicSurfaceTheme
        Public Tabs As Theming.ITabTheme
    End Structure

#End Region

#Region "DRAVOLIOTabPage"


#End Region

#End Region

End Namespace
