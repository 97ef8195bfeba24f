' Picks a default surface slot for a consumer kind and turns it into a role through
' DRAVOLIOSurfaceSlotCatalog. A requested slot takes precedence whenever it normalizes to a named
' value other than Unknown. Otherwise the consumer kind decides, and Root covers the kinds with no
' special placement. IsKnownBroadSurfaceConsumer accepts exactly the kinds that have their own
' case in ResolveDefaultSlot.
Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialConsumerSlotCatalog
        ''' <summary>
        ''' The private constructor leaves only the shared members for use.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function ResolveDefaultSlot(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                  Optional requestedSlot As DRAVOLIOSurfaceSlot = DRAVOLIOSurfaceSlot.Unknown) As DRAVOLIOSurfaceSlot
            ' An integer cast to the enum with no named member normalizes to Unknown, so it falls
            ' through to the mapping by kind instead of being returned.
            Dim normalizedRequestedSlot = DRAVOLIOSurfaceSlotCatalog.Normalize(requestedSlot)
            If normalizedRequestedSlot <> DRAVOLIOSurfaceSlot.Unknown Then
                Return normalizedRequestedSlot
            End If

            Select Case consumerKind
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface
                    Return DRAVOLIOSurfaceSlot.Chrome
                Case DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface
                    Return DRAVOLIOSurfaceSlot.Root
                Case DRAVOLIOSurfaceTreatmentConsumerKind.FloatingOverlaySurface
                    Return DRAVOLIOSurfaceSlot.Overlay
                Case DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface
                    Return DRAVOLIOSurfaceSlot.Root
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface
                    Return DRAVOLIOSurfaceSlot.Floating
                Case DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface
                    Return DRAVOLIOSurfaceSlot.Floating
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface
                    Return DRAVOLIOSurfaceSlot.Body
                Case DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface
                    Return DRAVOLIOSurfaceSlot.Background
                Case DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface
                    Return DRAVOLIOSurfaceSlot.Header
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface
                    Return DRAVOLIOSurfaceSlot.Toolbar
                Case DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface
                    Return DRAVOLIOSurfaceSlot.Root
                ' Kinds not listed get Root, the same slot given to PanelShell, Card and GroupBox,
                ' so a Root result alone does not show whether the kind was recognized.
                Case Else
                    Return DRAVOLIOSurfaceSlot.Root
            End Select
        End Function

        Friend Shared Function ResolveDefaultRole(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                                  Optional requestedSlot As DRAVOLIOSurfaceSlot = DRAVOLIOSurfaceSlot.Unknown,
                                                  Optional fallbackRole As DRAVOLIOSurfaceRole = DRAVOLIOSurfaceRole.Unknown) As DRAVOLIOSurfaceRole
            ' Role resolution runs on the slot chosen above. For example, ToastSurface with no
            ' slot gives Floating, which becomes Popup whatever the fallback. CardSurface gives
            ' Root, which returns the fallback, or PanelShell when the fallback is Unknown.
            Return DRAVOLIOSurfaceSlotCatalog.ResolveRole(ResolveDefaultSlot(consumerKind, requestedSlot), fallbackRole)
        End Function

        ''' <summary>
        ''' The listed kinds are the same eleven that ResolveDefaultSlot names; every other value,
        ''' including undefined integers, returns False.
        ''' </summary>
        Friend Shared Function IsKnownBroadSurfaceConsumer(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            Select Case consumerKind
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface,
                     DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface,
                     DRAVOLIOSurfaceTreatmentConsumerKind.FloatingOverlaySurface,
                     DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                     DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface,
                     DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface,
                     DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface,
                     DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface,
                     DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface,
                     DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface,
                     DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface
                    Return True
                Case Else
                    Return False
            End Select
        End Function
    End Class
End Namespace
