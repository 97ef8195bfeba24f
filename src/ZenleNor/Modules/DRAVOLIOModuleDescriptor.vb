' Describes one module with normalized identity text and an array of its contributions, and checks
' that the record and its contributions are complete and belong to it. Inputs are trimmed, Nothing
' becomes empty text, and null contributions are dropped once at construction. The array is never
' handed out directly, and WithContributions builds a new descriptor instead of changing this one.
Imports System.Linq.Enumerable
Namespace ZenleNor.Modules
''' <summary>ModuleSystem-owned descriptor for one ZenleNor feature/module. Descriptors register contributions for existing owners; they do not replace the command, UI, project, hosting, diagnostics, or benchmark owners.</summary>
Friend NotInheritable Class DRAVOLIOModuleDescriptor
    ''' <summary>
    ''' Never Nothing: an absent sequence becomes an empty array.
    ''' </summary>
    Private ReadOnly _contributions() As DRAVOLIOModuleContribution

    Friend Sub New(ByVal moduleId As String, ByVal displayName As String, ByVal ownerSystem As String, Optional ByVal version As String = "", Optional ByVal contributions As IEnumerable(Of DRAVOLIOModuleContribution) = Nothing)
        Me.ModuleId = DRAVOLIOModuleContribution.NormalizeId(moduleId)
        Me.DisplayName = DRAVOLIOModuleContribution.NormalizeText(displayName)
        Me.OwnerSystem = DRAVOLIOModuleContribution.NormalizeText(ownerSystem)
        Me.Version = DRAVOLIOModuleContribution.NormalizeText(version)
        Me._contributions = NormalizeContributions(contributions)
    End Sub

    Friend ReadOnly Property ModuleId As String
    Friend ReadOnly Property DisplayName As String
    Friend ReadOnly Property OwnerSystem As String
    Friend ReadOnly Property Version As String
    Friend ReadOnly Property Contributions As DRAVOLIOModuleContribution()
        Get
            ' Returns a shallow copy, so callers can't swap entries in this descriptor, though the
            ' contribution objects themselves are shared.
            Return DirectCast(Me._contributions.Clone(), DRAVOLIOModuleContribution())
        End Get
    End Property
    Friend ReadOnly Property ContributionCount As Integer
        Get
            Return Me._contributions.Length
        End Get
    End Property
    Friend ReadOnly Property IsValid As Boolean
        Get
            Return Me.ModuleId.Length > 0 AndAlso Me.DisplayName.Length > 0 AndAlso Me.OwnerSystem.Length > 0
        End Get
    End Property

    ''' <summary>
    ''' True for an empty list, since All over no items is True. Module ids compare ignoring case,
    ''' so "Grid" matches "grid", and each contribution must also pass its own IsValid.
    ''' </summary>
    Friend ReadOnly Property HasInternallyConsistentContributions As Boolean
        Get
            Return All(Me._contributions, Function(contribution) contribution IsNot Nothing AndAlso String.Equals(contribution.ModuleId, Me.ModuleId, StringComparison.OrdinalIgnoreCase) AndAlso contribution.IsValid)
        End Get
    End Property

    Friend Function HasContribution(ByVal kind As DRAVOLIOModuleContributionKind) As Boolean
        ' Needs no null check because NormalizeContributions already removed nulls; an empty list
        ' returns False.
        Return Any(Me._contributions, Function(contribution) contribution.Kind = kind)
    End Function

    Friend Function WithContributions(ByVal contributions As IEnumerable(Of DRAVOLIOModuleContribution)) As DRAVOLIOModuleDescriptor
        Return New DRAVOLIOModuleDescriptor(Me.ModuleId, Me.DisplayName, Me.OwnerSystem, Me.Version, contributions)
    End Function

    Private Shared Function NormalizeContributions(ByVal values As IEnumerable(Of DRAVOLIOModuleContribution)) As DRAVOLIOModuleContribution()
        If values Is Nothing Then
            Return New DRAVOLIOModuleContribution() {}
        End If
        ' ToArray reads the sequence once, here, so later changes to the source don't reach the
        ' descriptor.
        Return values.Where(Function(value) value IsNot Nothing).ToArray()
    End Function
End Class
End Namespace
