Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Namespace JalriRex.Theming
#Region "Theme.Definitions.Motion"





#End Region ' Theme.Definitions.Motion
End Namespace
