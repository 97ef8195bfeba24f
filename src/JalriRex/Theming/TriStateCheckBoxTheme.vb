Namespace JalriRex.Theming
#Region "Theme.Definitions.TriStateCheckBox"





#End Region ' Theme.Definitions.TriStateCheckBox
End Namespace
