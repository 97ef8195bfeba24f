' Contracts for architecture validation: one interface supplies component descriptors, one
' supplies relation declarations between components, and one exposes a renderer's resolved
' contract, while two enums grade finding severity and name relation kinds.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic

Namespace ZenleNor.Architecture

Friend Interface IMASComponentRegistrationProvider
    Function GetComponents() As IEnumerable(Of DRAVOLIOComponentDescriptor)
End Interface

Friend Interface IMASComponentRelationProvider
    Function GetRelations() As IEnumerable(Of DRAVOLIOComponentRelationDeclaration)
End Interface

Friend Interface IMASContractAwareRenderer
    ReadOnly Property ArchitectureContract As DRAVOLIOResolvedComponentContract
End Interface

Friend Enum DRAVOLIOArchitectureValidationSeverity
    Info = 0
    Warning
    [Error]
End Enum

Friend Enum DRAVOLIOComponentRelationKind
    ''' <summary>
    ''' Unknown is 0, the value of an unassigned relation kind.
    ''' </summary>
    Unknown = 0
    Contains
    Hosts
    Opens
    Uses
    DependsOn
    ProvidesSurface
    InheritsContract
    CompositeChild
End Enum

End Namespace
