' Read-only lookups over the component registry. GetAll asks DRAVOLIOArchitectureRuntime to
' validate first, then copies the registry's descriptors, skipping Nothing entries, into a new
' list. Every filter method goes through GetAll, so each call validates again and returns its own
' new list. Resolve and TryResolve only forward to the runtime.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Collections.Generic
Imports JalriRex

Namespace JalriRex.Architecture


''' <summary>
''' Static only; the private constructor stops instances.
''' </summary>
Friend NotInheritable Class DRAVOLIOArchitectureQuery
    Private Sub New()
    End Sub

    Friend Shared Function GetAll() As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        ' Validation runs before the registry is read, so no query returns descriptors from an
        ' unvalidated registry.
        DRAVOLIOArchitectureRuntime.EnsureValidated()
        ' Nothing entries are dropped here, which is why the filter lambdas elsewhere can read x's
        ' properties without a null check.
        Return DRAVOLIOComponentRegistry.Components.Where(Function(x As DRAVOLIOComponentDescriptor) x IsNot Nothing).ToList()
    End Function

    Friend Shared Function GetControls() As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetByCategory(DRAVOLIOComponentCategory.Control)
    End Function

    Friend Shared Function GetFloatContents() As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetByCategory(DRAVOLIOComponentCategory.FloatContent)
    End Function

    ''' <summary>
    ''' Filters every category, not only float contents; the FloatRole value alone decides.
    ''' </summary>
    Friend Shared Function GetByFloatRole(floatRole As DRAVOLIOFloatRole) As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetAll().Where(Function(x As DRAVOLIOComponentDescriptor) x.FloatRole = floatRole).ToList()
    End Function

    Friend Shared Function GetOverlayContents() As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetByCategory(DRAVOLIOComponentCategory.OverlayContent)
    End Function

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
    ''' Checks FocusRole across all categories, not only controls, despite the method's name.
    ''' </summary>
    Friend Shared Function GetFocusableControls() As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetAll().Where(Function(x As DRAVOLIOComponentDescriptor) x.FocusRole = DRAVOLIOFocusRole.Focusable).ToList()
    End Function

    Friend Shared Function GetByCategory(category As DRAVOLIOComponentCategory) As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetAll().Where(Function(x As DRAVOLIOComponentDescriptor) x.Category = category).ToList()
    End Function

    Friend Shared Function GetByOverlayRole(overlayRole As DRAVOLIOOverlayRole) As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetAll().Where(Function(x As DRAVOLIOComponentDescriptor) x.OverlayRole = overlayRole).ToList()
    End Function

    Friend Shared Function GetByInputRole(inputRole As DRAVOLIOInputRole) As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetAll().Where(Function(x As DRAVOLIOComponentDescriptor) x.InputRole = inputRole).ToList()
    End Function

    Friend Shared Function GetByInteractionRole(interactionRole As MelneZaRole) As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetAll().Where(Function(x As DRAVOLIOComponentDescriptor) x.InteractionRole = interactionRole).ToList()
    End Function

    Friend Shared Function GetByMaterialRole(materialRole As DRAVOLIOMaterialRole) As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetAll().Where(Function(x As DRAVOLIOComponentDescriptor) x.MaterialRole = materialRole).ToList()
    End Function

    Friend Shared Function GetBySurfaceFamily(surfaceFamily As JalriRex.Values.CommonEnums.SurfaceFamily) As IReadOnlyList(Of DRAVOLIOComponentDescriptor)
        Return GetAll().Where(Function(x As DRAVOLIOComponentDescriptor) x.SurfaceFamily = surfaceFamily).ToList()
    End Function

    ''' <summary>
    ''' Matches the exact Type by reference and returns the first match. A subclass of a registered
    ''' type, or Nothing, gives Nothing.
    ''' </summary>
    Friend Shared Function FindByType(componentType As Type) As DRAVOLIOComponentDescriptor
        If componentType Is Nothing Then Return Nothing
        Return GetAll().FirstOrDefault(Function(x As DRAVOLIOComponentDescriptor) x.ComponentType Is componentType)
    End Function

    ''' <summary>
    ''' Goes straight to the runtime without calling GetAll, so this class makes no EnsureValidated
    ''' call for this path.
    ''' </summary>
    Friend Shared Function Resolve(componentType As Type) As DRAVOLIOResolvedComponentContract
        Return DRAVOLIOArchitectureRuntime.Resolve(componentType)
    End Function

    Friend Shared Function TryResolve(componentType As Type, ByRef resolved As DRAVOLIOResolvedComponentContract) As Boolean
        Return DRAVOLIOArchitectureRuntime.TryResolve(componentType, resolved)
    End Function
End Class


End Namespace
