' Holds one read-only description of how a surface consumer kind takes part in material selection.
' The constructor trims each text field and swaps a blank or missing value for a fixed fallback,
' so the text properties never return Nothing. IsReady condenses the status and four of the flags
' into one answer. IsPublicSurfaceGateway is stored but plays no part in it.
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationEntry
        Friend ReadOnly Property ConsumerKind As DRAVOLIOSurfaceTreatmentConsumerKind
        Friend ReadOnly Property ConsumerName As String
        Friend ReadOnly Property Status As DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationStatus
        Friend ReadOnly Property DefaultMaterialKey As String
        Friend ReadOnly Property ExampleMaterialKey As String
        Friend ReadOnly Property ResolvedExampleMaterialKey As String
        Friend ReadOnly Property PreservesDefaultVisualWithAuto As Boolean
        Friend ReadOnly Property UsesOfficialResolver As Boolean
        Friend ReadOnly Property UsesOfficialMaterialRegistry As Boolean
        Friend ReadOnly Property IsPublicSurfaceGateway As Boolean
        Friend ReadOnly Property ExcludesInteractiveControls As Boolean
        Friend ReadOnly Property Notes As String

        Friend Sub New(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                       consumerName As String,
                       status As DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationStatus,
                       defaultMaterialKey As String,
                       exampleMaterialKey As String,
                       resolvedExampleMaterialKey As String,
                       preservesDefaultVisualWithAuto As Boolean,
                       usesOfficialResolver As Boolean,
                       usesOfficialMaterialRegistry As Boolean,
                       isPublicSurfaceGateway As Boolean,
                       excludesInteractiveControls As Boolean,
                       notes As String)
            Me.ConsumerKind = consumerKind
            ' A blank or missing name falls back to the consumer kind's enum name.
            Me.ConsumerName = Normalize(consumerName, consumerKind.ToString())
            Me.Status = status
            ' The three key fields each get a fixed fallback when blank. For example, "  " becomes
            ' "auto" for the default key, while " crystal " is stored trimmed as "crystal".
            Me.DefaultMaterialKey = Normalize(defaultMaterialKey, "auto")
            Me.ExampleMaterialKey = Normalize(exampleMaterialKey, "crystal")
            Me.ResolvedExampleMaterialKey = Normalize(resolvedExampleMaterialKey, "surface.material.crystal-ice")
            Me.PreservesDefaultVisualWithAuto = preservesDefaultVisualWithAuto
            Me.UsesOfficialResolver = usesOfficialResolver
            Me.UsesOfficialMaterialRegistry = usesOfficialMaterialRegistry
            Me.IsPublicSurfaceGateway = isPublicSurfaceGateway
            Me.ExcludesInteractiveControls = excludesInteractiveControls
            Me.Notes = Normalize(notes, String.Empty)
        End Sub

        Friend ReadOnly Property IsReady As Boolean
            Get
                ' True only when the status is ReadyForSurfaceVisualMaterialSelection and all four
                ' flags hold: auto preservation, the official resolver, the official registry and
                ' the interactive-control exclusion. One False flag makes the entry not ready,
                ' whatever the status.
                Return Me.Status = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationStatus.ReadyForSurfaceVisualMaterialSelection AndAlso Me.PreservesDefaultVisualWithAuto AndAlso Me.UsesOfficialResolver AndAlso Me.UsesOfficialMaterialRegistry AndAlso Me.ExcludesInteractiveControls
            End Get
        End Property

        ''' <summary>
        ''' Nothing is treated as empty. Surrounding whitespace is removed, and the fallback is
        ''' returned only when nothing remains.
        ''' </summary>
        Private Shared Function Normalize(value As String, fallback As String) As String
            Dim trimmed = If(value, String.Empty).Trim()
            If trimmed.Length = 0 Then Return fallback
            Return trimmed
        End Function
    End Class

End Namespace
