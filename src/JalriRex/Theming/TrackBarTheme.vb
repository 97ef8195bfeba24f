Namespace JalriRex.Theming
#Region "Theme.Definitions.Slider"





#End Region ' Theme.Definitions.Slider
End Namespace
