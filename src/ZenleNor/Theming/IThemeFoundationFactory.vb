' Builds the foundation without any input; the result feeds IThemeFamilyFactory.BuildFamilies.
Namespace ZenleNor.Theming
    Friend Interface IThemeFoundationFactory
        Function BuildFoundation() As IJalriRexFoundation
    End Interface
End Namespace
