Namespace ZenleNor.Modules
''' <summary>ModuleSystem-owned registration record that points to an existing owner such as Commands, UI, DataGrid, Import, Export, or Diagnostics. Contribution records preserve routes and keys instead of transferring ownership.</summary>
Friend NotInheritable Class DRAVOLIOModuleContribution
    Friend Sub New(ByVal moduleId As String, ByVal kind As DRAVOLIOModuleContributionKind, ByVal contributionId As String, ByVal displayName As String, ByVal ownerSystem As String, ByVal routeName As String)
        Me.ModuleId = NormalizeId(moduleId)
        Me.Kind = kind
        Me.ContributionId = NormalizeId(contributionId)
        Me.DisplayName = NormalizeText(displayName)
        Me.OwnerSystem = NormalizeText(ownerSystem)
        Me.RouteName = NormalizeText(routeName)
    End Sub

    Friend ReadOnly Property ModuleId As String
    Friend ReadOnly Property Kind As DRAVOLIOModuleContributionKind
    Friend ReadOnly Property ContributionId As String
    Friend ReadOnly Property DisplayName As String
    Friend ReadOnly Property OwnerSystem As String
    Friend ReadOnly Property RouteName As String

    Friend ReadOnly Property IsValid As Boolean
        Get
            ' Every text field must be non-empty after trimming. Kind is not checked.
            Return Me.ModuleId.Length > 0 AndAlso Me.ContributionId.Length > 0 AndAlso Me.DisplayName.Length > 0 AndAlso Me.OwnerSystem.Length > 0 AndAlso Me.RouteName.Length > 0
        End Get
    End Property

    Friend ReadOnly Property IsCommandRouteOwnedByCommandActionSystem As Boolean
        Get
            ' Only Command and Tool contributions are restricted. Every other kind passes.
            If Me.Kind <> DRAVOLIOModuleContributionKind.Command AndAlso Me.Kind <> DRAVOLIOModuleContributionKind.Tool Then Return True
            ' Both checks are substring matches that ignore case. For example, an owner of
            ' "ZenleNor.CommandActionSystem" with a route "DRAVOLIOCommandRegistry.Open" passes.
            Return Me.OwnerSystem.IndexOf("CommandActionSystem", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso Me.RouteName.IndexOf("DRAVOLIOCommandRegistry", StringComparison.OrdinalIgnoreCase) >= 0
        End Get
    End Property

    Friend ReadOnly Property Key As String
        Get
            ' For example, module "charts", kind Command and id "export" give
            ' "charts|Command|export". Case is kept, so ids that differ only in case produce
            ' different keys.
            Return Me.ModuleId & "|" & Me.Kind.ToString() & "|" & Me.ContributionId
        End Get
    End Property

    Friend Shared Function NormalizeId(ByVal value As String) As String
        ' Nothing becomes an empty string, and other values are trimmed.
        Return If(value Is Nothing, String.Empty, value.Trim())
    End Function

    Friend Shared Function NormalizeText(ByVal value As String) As String
        Return If(value Is Nothing, String.Empty, value.Trim())
    End Function
End Class
End Namespace
