' Holds the outcome of the adoption audit as read-only values fixed at construction. The
' constructor clamps negative counts to zero and replaces a blank name with a default. IsReady
' recomputes readiness from every stored fact rather than relying on Status alone.
Option Strict On
Option Explicit On

Namespace ZenleNor.Rendering
    ' ============================================================================
    ' DRAVOLIOSurfaceMaterialAdoptionReport
    ' ----------------------------------------------------------------------------
    ' Immutabler Bericht über den aktuellen Slot-/Material-Adoption-Status.
    '
    ' Read-Model / Service-Ergebnis für Runtime-, Theme-Studio- und
    ' Build-Gate-Schichten.
    ' ============================================================================
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialAdoptionReport
        Friend Sub New(name As String, status As DRAVOLIOSurfaceMaterialAdoptionStatus, mappedConsumerCount As Integer, expectedMappedConsumerCount As Integer, hasConsumerSlotCatalog As Boolean, hasExplicitSlotRuntimeGateway As Boolean, componentBypassCount As Integer)
            Me.Name = Normalize(name, "Surface Material Adoption")
            Me.Status = status
            ' Negative counts clamp to 0 here and below; for example, a bypass count of -3 is
            ' stored as 0 and so no longer blocks IsReady.
            Me.MappedConsumerCount = If(mappedConsumerCount < 0, 0, mappedConsumerCount)
            Me.ExpectedMappedConsumerCount = If(expectedMappedConsumerCount < 0, 0, expectedMappedConsumerCount)
            Me.HasConsumerSlotCatalog = hasConsumerSlotCatalog
            Me.HasExplicitSlotRuntimeGateway = hasExplicitSlotRuntimeGateway
            Me.ComponentBypassCount = If(componentBypassCount < 0, 0, componentBypassCount)
        End Sub

        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Status As DRAVOLIOSurfaceMaterialAdoptionStatus
        Friend ReadOnly Property MappedConsumerCount As Integer
        Friend ReadOnly Property ExpectedMappedConsumerCount As Integer
        Friend ReadOnly Property HasConsumerSlotCatalog As Boolean
        Friend ReadOnly Property HasExplicitSlotRuntimeGateway As Boolean
        Friend ReadOnly Property ComponentBypassCount As Integer

        Friend ReadOnly Property IsReady As Boolean
            Get
                ' The constructor does not cross-check Status against the other values, so
                ' readiness needs SlotAdoptionReady and also every flag and count to agree with
                ' it.
                Return Status = DRAVOLIOSurfaceMaterialAdoptionStatus.SlotAdoptionReady _
                       AndAlso HasConsumerSlotCatalog _
                       AndAlso HasExplicitSlotRuntimeGateway _
                       AndAlso MappedConsumerCount >= ExpectedMappedConsumerCount _
                       AndAlso ComponentBypassCount = 0
            End Get
        End Property

        ''' <summary>
        ''' Null is treated as empty, so Nothing and "  " both return the fallback; any other value
        ''' is stored trimmed.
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
