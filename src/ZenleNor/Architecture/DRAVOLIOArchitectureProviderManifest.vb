' Builds the two fixed provider lists used to set up the architecture: one of component
' registration providers and one of component relation providers. Each call allocates a new array
' of new provider instances, in the order written, and returns it as a read-only list.
Option Strict On
Option Explicit On

Imports ZenleNor.Components

Namespace ZenleNor.Architecture
Friend NotInheritable Class DRAVOLIOArchitectureProviderManifest

    ''' <summary>
    ''' The private constructor blocks instantiation, so the class is used only through its shared
    ''' functions.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function GetComponentRegistrationProviders() As IReadOnlyList(Of IMASComponentRegistrationProvider)
        Return New IMASComponentRegistrationProvider() {
            New DRAVOLIOComponentMediaArchitectureProvider(),
            New DRAVOLIOComponentControlsArchitectureProvider(),
            New DRAVOLIOComponentTextInputArchitectureProvider(),
            New DRAVOLIOComponentFloatRuntimeArchitectureProvider(),
            New DRAVOLIOComponentCompositionArchitectureProvider(),
            New DRAVOLIOComponentThemeSystemArchitectureProvider(),
            New DRAVOLIOComponentRenderingArchitectureProvider()
        }
    End Function

    Friend Shared Function GetComponentRelationProviders() As IReadOnlyList(Of IMASComponentRelationProvider)
        Return New IMASComponentRelationProvider() {
            New DRAVOLIOMenuComponentRelationProvider(),
            New DRAVOLIONavigationComponentRelationProvider(),
            New DRAVOLIOMediaComponentRelationProvider(),
            New DRAVOLIOFloatComponentRelationProvider()
        }
    End Function

End Class
End Namespace
