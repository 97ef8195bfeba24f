' Read-only static queries over DRAVOLIOComponentRegistry.Components. Every list-returning query
' and FindByType goes through GetAll. GetAll first calls
' DRAVOLIOArchitectureRuntime.EnsureValidated and then drops null entries, so each call validates
' again and builds a new list. The named helpers such as GetDialogs or GetControls only pick a
' fixed value for one of the generic GetByX filters. Resolve and TryResolve pass straight through
' to the runtime.
Namespace ZenleNor.Architecture
Friend NotInheritable Class DRAVOLIOArchitectureQuery
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Validation runs before the registry is read on every call. Null entries are removed here, so
    ''' the predicates in the other queries can read descriptor members without their own null
    ''' checks.
    ''' </summary>
    Friend Shared Function GetAll() As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        DRAVOLIOArchitectureRuntime.EnsureValidated()
        Return DRAVOLIOComponentRegistry.Components.
               Where(Function(x) x IsNot Nothing).
               ToList()
    End Function

    Friend Shared Function GetControls() As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetByCategory(DRAVOLIOComponentCategory.Control)
    End Function
    Friend Shared Function GetFloatContents() As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetByCategory(DRAVOLIOComponentCategory.FloatContent)
    End Function
    ''' <summary>
    ''' Filters on FloatRole alone, with no category check, so a descriptor whose category is not
    ''' FloatContent still matches if its FloatRole does.
    ''' </summary>
    Friend Shared Function GetByFloatRole(floatRole As DRAVOLIOFloatRole) As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetAll().
               Where(Function(x) x.FloatRole = floatRole).
               ToList()
    End Function

    Friend Shared Function GetOverlayContents() As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetByCategory(DRAVOLIOComponentCategory.OverlayContent)
    End Function

    ''' <summary>
    ''' Matches only OverlayRole.Dialog, which is narrower than the capability resolver's Dialog
    ''' bit. That bit also comes from Blocking overlays, DialogContent category and several float
    ''' roles.
    ''' </summary>
    Friend Shared Function GetDialogs() As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetByOverlayRole(DRAVOLIOOverlayRole.Dialog)
    End Function

    Friend Shared Function GetPopups() As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetByOverlayRole(DRAVOLIOOverlayRole.Popup)
    End Function

    Friend Shared Function GetTextInputs() As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetByInputRole(DRAVOLIOInputRole.TextInput)
    End Function

    Friend Shared Function GetSelectableControls() As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetByInteractionRole(MelneZaRole.Selectable)
    End Function

    ''' <summary>
    ''' Matches only FocusRole.Focusable, not FocusScope or ModalFocusScope, and applies no Control
    ''' category filter despite the method name.
    ''' </summary>
    Friend Shared Function GetFocusableControls() As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetAll().
               Where(Function(x) x.FocusRole = DRAVOLIOFocusRole.Focusable).
               ToList()
    End Function

    Friend Shared Function GetByCategory(category As DRAVOLIOComponentCategory) As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetAll().
               Where(Function(x) x.Category = category).
               ToList()
    End Function

    Friend Shared Function GetByOverlayRole(overlayRole As DRAVOLIOOverlayRole) As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetAll().
               Where(Function(x) x.OverlayRole = overlayRole).
               ToList()
    End Function

    Friend Shared Function GetByInputRole(inputRole As DRAVOLIOInputRole) As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetAll().
               Where(Function(x) x.InputRole = inputRole).
               ToList()
    End Function

    Friend Shared Function GetByInteractionRole(interactionRole As MelneZaRole) As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetAll().
               Where(Function(x) x.InteractionRole = interactionRole).
               ToList()
    End Function

    Friend Shared Function GetByMaterialRole(materialRole As DRAVOLIOMaterialRole) As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetAll().
               Where(Function(x) x.MaterialRole = materialRole).
               ToList()
    End Function

    Friend Shared Function GetBySurfaceFamily(surfaceFamily As Values.CommonEnums.SurfaceFamily) As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetAll().
               Where(Function(x) x.SurfaceFamily = surfaceFamily).
               ToList()
    End Function

    ''' <summary>
    ''' A null type returns Nothing before any validation runs. Otherwise types are compared by
    ''' reference, and the first registry entry wins if two descriptors share a type. Nothing is
    ''' returned when no entry matches.
    ''' </summary>
    Friend Shared Function FindByType(componentType As Type) As DRAVOLIOComponentDescriptor
        If componentType Is Nothing Then Return Nothing
        Return GetAll().FirstOrDefault(Function(x) x.ComponentType Is componentType)
    End Function

    Friend Shared Function Resolve(componentType As Type) As DRAVOLIOResolvedComponentContract
        Return DRAVOLIOArchitectureRuntime.Resolve(componentType)
    End Function

    Friend Shared Function TryResolve(componentType As Type, ByRef resolved As DRAVOLIOResolvedComponentContract) As Boolean
        Return DRAVOLIOArchitectureRuntime.TryResolve(componentType, resolved)
    End Function

End Class
End Namespace
