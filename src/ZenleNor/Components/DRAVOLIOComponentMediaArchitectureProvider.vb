' Registers one image-viewer control with the component registry by returning a descriptor that
' pairs the DRAVOLIOImageViewer type with its category, media surface family, styling roles, and
' input and focus behavior.
Imports ZenleNor.Architecture
Imports ZenleNor.Values

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOComponentMediaArchitectureProvider
        Implements IMASComponentRegistrationProvider

        ''' <summary>
        ''' Each call builds a new one-element array. The fifteen role arguments go to Create by
        ''' position, so their order must match its parameter list.
        ''' </summary>
        Public Function GetComponents() As IEnumerable(Of DRAVOLIOComponentDescriptor) Implements IMASComponentRegistrationProvider.GetComponents
            Return {
                DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOImageViewer)(
                    DRAVOLIOComponentCategory.Control,
                    CommonEnums.SurfaceFamily.Media,
                    DRAVOLIOMaterialRole.Panel,
                    MelneZaRole.Composite,
                    DRAVOLIOShadowRole.Floating,
                    DRAVOLIORadiusRole.SurfaceFamily,
                    ZenleNorSurfaceRole.Panel,
                    ZenleNorColorRole.TextBody,
                    ZenleNorStateRole.Interactive,
                    CommonEnums.ControlKind.ImageViewer,
                    DRAVOLIOTypographyRole.Body,
                    DRAVOLIOOverlayRole.None,
                    DRAVOLIOFloatRole.None,
                    DRAVOLIOInputRole.PointerAndKeyboard,
                    DRAVOLIOFocusRole.Focusable
                )
            }
        End Function

    End Class
End Namespace
