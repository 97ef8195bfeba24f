' Groups a theme context, a DPI value, interaction ring metrics and four theme interfaces (app,
' foundation, surface, tabs) into one structure; a default instance holds Nothing references and
' Dpi 0.
Option Strict On

Imports SkiaSharp
Imports ZenleNor.Theming

Namespace ZenleNor.Components

Friend Structure DRAVOLIOTabRenderEnv
    Friend ThemeContext As JalriRexContext
    Friend Dpi As Single
    Friend RingMetrics As Global.ZenleNor.General.DRAVOLIOSurfaceInteractionRing.Metrics
    Friend AppTheme As IMASAppTheme
    Friend Foundation As IJalriRexFoundation
    Friend Surface As IMASFoundationSurfaceTheme
    Friend Tabs As IMASTabTheme
End Structure

End Namespace
