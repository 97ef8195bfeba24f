' Holds the integrity audit's summary counts, check flags, status and notes as values fixed at
' construction. The constructor clamps counts at zero and normalises the text. IsCommerciallyReady
' combines Status with fixed minimums and every flag. Some of those minimums exist only here, so a
' report whose Status is CommerciallyReady can still fail IsCommerciallyReady.
Option Strict On
Option Explicit On

Namespace ZenleNor.Rendering
    ' ============================================================================
    ' DRAVOLIOSurfaceMaterialIntegrityReport
    ' ----------------------------------------------------------------------------
    ' Immutabler Bericht über die Integrität des gesamten Surface-Materiallagers.
    '
    ' Enthält nur Summary-Zahlen und Statusfakten aus den zentralen Prüfungen:
    '   - DRAVOLIOSurfaceMaterialRegistry
    '   - DRAVOLIOSurfaceMaterialSlotProfileRegistry
    '   - DRAVOLIOSurfaceMaterialSlotRoutingAudit
    '   - DRAVOLIOSurfaceMaterialDesignerIntegrationAudit
    '   - DRAVOLIOSurfaceTreatmentScopeBoundaryAudit
    ' ============================================================================
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialIntegrityReport
        ''' <summary>
        ''' The six Boolean parameters are positional and share one type, so swapping two of them
        ''' would still compile and would mislabel which check failed.
        ''' </summary>
        Friend Sub New(name As String, status As DRAVOLIOSurfaceMaterialIntegrityStatus, materialDefinitionCount As Integer, publicSelectableMaterialCount As Integer, identityPreservingNativeVariantCount As Integer, slotProfileCount As Integer, slotAssignmentCount As Integer, hasCanonicalMaterialDefinitions As Boolean, hasCanonicalFramePairing As Boolean, hasGenericSlotProfiles As Boolean, hasDesignerProjection As Boolean, hasSurfaceOnlyScopeBoundary As Boolean, hasRuntimeMaterialKeyRoute As Boolean, notes As String)
            Me.Name = Normalize(name, "Surface Material Integrity")
            Me.Status = status
            Me.MaterialDefinitionCount = ClampCount(materialDefinitionCount)
            Me.PublicSelectableMaterialCount = ClampCount(publicSelectableMaterialCount)
            Me.IdentityPreservingNativeVariantCount = ClampCount(identityPreservingNativeVariantCount)
            Me.SlotProfileCount = ClampCount(slotProfileCount)
            Me.SlotAssignmentCount = ClampCount(slotAssignmentCount)
            Me.HasCanonicalMaterialDefinitions = hasCanonicalMaterialDefinitions
            Me.HasCanonicalFramePairing = hasCanonicalFramePairing
            ' The audit passes its slotRoutingReady value here, which combines the slot-routing
            ' and adoption audits.
            Me.HasGenericSlotProfiles = hasGenericSlotProfiles
            Me.HasDesignerProjection = hasDesignerProjection
            Me.HasSurfaceOnlyScopeBoundary = hasSurfaceOnlyScopeBoundary
            Me.HasRuntimeMaterialKeyRoute = hasRuntimeMaterialKeyRoute
            ' Notes fall back to an empty string, whereas a blank name falls back to "Surface
            ' Material Integrity".
            Me.Notes = Normalize(notes, String.Empty)
        End Sub

        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Status As DRAVOLIOSurfaceMaterialIntegrityStatus
        Friend ReadOnly Property MaterialDefinitionCount As Integer
        Friend ReadOnly Property PublicSelectableMaterialCount As Integer
        Friend ReadOnly Property IdentityPreservingNativeVariantCount As Integer
        Friend ReadOnly Property SlotProfileCount As Integer
        Friend ReadOnly Property SlotAssignmentCount As Integer
        Friend ReadOnly Property HasCanonicalMaterialDefinitions As Boolean
        Friend ReadOnly Property HasCanonicalFramePairing As Boolean
        Friend ReadOnly Property HasGenericSlotProfiles As Boolean
        Friend ReadOnly Property HasDesignerProjection As Boolean
        Friend ReadOnly Property HasSurfaceOnlyScopeBoundary As Boolean
        Friend ReadOnly Property HasRuntimeMaterialKeyRoute As Boolean
        Friend ReadOnly Property Notes As String

        Friend ReadOnly Property IsCommerciallyReady As Boolean
            Get
                ' The audit never tests PublicSelectableMaterialCount or
                ' IdentityPreservingNativeVariantCount when it sets the status. For example, 10
                ' definitions with only 7 public ones still read as not ready here, even with a
                ' CommerciallyReady status.
                Return Status = DRAVOLIOSurfaceMaterialIntegrityStatus.CommerciallyReady _
                       AndAlso MaterialDefinitionCount >= 8 _
                       AndAlso PublicSelectableMaterialCount >= 8 _
                       AndAlso IdentityPreservingNativeVariantCount >= 2 _
                       AndAlso SlotProfileCount >= 5 _
                       AndAlso SlotAssignmentCount >= 10 _
                       AndAlso HasCanonicalMaterialDefinitions _
                       AndAlso HasCanonicalFramePairing _
                       AndAlso HasGenericSlotProfiles _
                       AndAlso HasDesignerProjection _
                       AndAlso HasSurfaceOnlyScopeBoundary _
                       AndAlso HasRuntimeMaterialKeyRoute
            End Get
        End Property

        ''' <summary>
        ''' A negative input becomes 0; for example, -1 is stored as 0, which then fails every
        ''' minimum in IsCommerciallyReady.
        ''' </summary>
        Private Shared Function ClampCount(value As Integer) As Integer
            Return If(value < 0, 0, value)
        End Function

        ''' <summary>
        ''' Null is treated as empty, so a null, empty or whitespace-only value returns the
        ''' fallback; anything else is stored trimmed.
        ''' </summary>
        Private Shared Function Normalize(value As String, fallback As String) As String
            Dim text = If(value, String.Empty).Trim()
            If text.Length = 0 Then
                Return fallback
            End If

            Return text
        End Function
    End Class
End Namespace
