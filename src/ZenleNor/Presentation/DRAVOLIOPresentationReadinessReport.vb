' Holds six presentation readiness flags that are set once in the constructor and exposed
' read-only, and combines them into a single Ready value.
Imports ZenleNor.Application

Namespace ZenleNor.Presentation

Friend NotInheritable Class DRAVOLIOPresentationReadinessReport

    Friend Sub New(hasGateway As Boolean, hasTitleDividerHeaderPolicy As Boolean, hasSectionIntroPolicy As Boolean, hasBodySurfacePolicy As Boolean, hasFooterActionPolicy As Boolean, preservesDravolioApplicationLayout As Boolean)
        Me.HasGateway = hasGateway
        Me.HasTitleDividerHeaderPolicy = hasTitleDividerHeaderPolicy
        Me.HasSectionIntroPolicy = hasSectionIntroPolicy
        Me.HasBodySurfacePolicy = hasBodySurfacePolicy
        Me.HasFooterActionPolicy = hasFooterActionPolicy
        Me.PreservesDravolioApplicationLayout = preservesDravolioApplicationLayout
    End Sub

    Friend ReadOnly Property HasGateway As Boolean
    Friend ReadOnly Property HasTitleDividerHeaderPolicy As Boolean
    Friend ReadOnly Property HasSectionIntroPolicy As Boolean
    Friend ReadOnly Property HasBodySurfacePolicy As Boolean
    Friend ReadOnly Property HasFooterActionPolicy As Boolean
    Friend ReadOnly Property PreservesDravolioApplicationLayout As Boolean

    ''' <summary>
    ''' True only when all six flags are True; a single False, such as HasFooterActionPolicy, makes
    ''' it False. The flags are read-only, so the value cannot change after construction.
    ''' </summary>
    Friend ReadOnly Property Ready As Boolean
        Get
            Return Me.HasGateway AndAlso Me.HasTitleDividerHeaderPolicy AndAlso Me.HasSectionIntroPolicy AndAlso Me.HasBodySurfacePolicy AndAlso Me.HasFooterActionPolicy AndAlso Me.PreservesDravolioApplicationLayout
        End Get
    End Property

End Class

End Namespace
