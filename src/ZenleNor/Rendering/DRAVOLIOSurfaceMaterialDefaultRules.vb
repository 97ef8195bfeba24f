Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Rule appliers used when a material registers none of its own.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialDefaultRules

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Adds no native rule and no pass, so the material is painted by its managed passes alone.
        ''' </summary>
        Friend Shared Sub IgnoreNativePass(contributor As DRAVOLIOSurfaceMaterialRuleContributor)
        End Sub
    End Class
End Namespace
