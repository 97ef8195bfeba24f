' Holds the localization contract version as one shared integer constant.
Namespace ZenleNor.Localization
Friend NotInheritable Class DRAVOLIOLocalizationContractVersion
    Friend Const Current As Integer = 1

    Private Sub New()
    End Sub
End Class
End Namespace
