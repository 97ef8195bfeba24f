' Builds theme families from a foundation, so a foundation must exist before this is called.
Namespace ZenleNor.Theming
    Friend Interface IThemeFamilyFactory
        Function BuildFamilies(foundation As IJalriRexFoundation) As IJalriRexFamilies
    End Interface
End Namespace
