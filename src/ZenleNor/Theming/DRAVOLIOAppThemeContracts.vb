' Casts an app theme to the foundation or the family contract, and throws
' InvalidOperationException when the theme does not implement it. A caller therefore gets either a
' usable contract or an exception, never Nothing. A module adds Families as an extension so
' callers can write theme.Families().
Namespace ZenleNor.Theming


    Friend NotInheritable Class DRAVOLIOAppThemeContracts
        ''' <summary>
        ''' Private, so the class is used only through its shared functions.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function Foundation(theme As IMASAppTheme) As IJalriRexFoundation
            Dim result As IJalriRexFoundation = TryCast(theme, IJalriRexFoundation)

            ' TypeOf is False for Nothing, so a Nothing theme also throws here instead of
            ' returning Nothing.
            If Not TypeOf theme Is IJalriRexFoundation Then

                Throw New InvalidOperationException(
                "The selected DRAVOLIO app theme does not provide the internal foundation contract required by ZenleNor rendering. " &
                "Use a ZenleNor-provided theme or a theme derived inside ZenleNor from DRAVOLIOAppThemeBase.")
            End If

            Return result
        End Function

        Friend Shared Function Families(theme As IMASAppTheme) As IJalriRexFamilies
            Dim result As IJalriRexFamilies = TryCast(theme, IJalriRexFamilies)

            ' Same check as in Foundation, including the Nothing case.
            If Not TypeOf theme Is IJalriRexFamilies Then

                Throw New InvalidOperationException(
                "The selected DRAVOLIO app theme does not provide the internal family contract required by ZenleNor controls. " &
                "Use a ZenleNor-provided theme or a theme derived inside ZenleNor from DRAVOLIOAppThemeBase.")
            End If

            Return result
        End Function

    End Class

    ''' <summary>
    ''' Lets a caller read the family contract straight off a theme, as theme.Families().
    ''' </summary>
    Friend Module DRAVOLIOAppThemeContractExtensions
        <System.Runtime.CompilerServices.Extension()>
        Friend Function Families(theme As IMASAppTheme) As IJalriRexFamilies
            Return DRAVOLIOAppThemeContracts.Families(theme)
        End Function
    End Module

End Namespace
