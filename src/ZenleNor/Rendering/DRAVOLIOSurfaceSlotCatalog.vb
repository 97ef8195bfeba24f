' Every method except KnownSlots passes its input through Normalize first, so undefined numeric
' values behave exactly like Unknown. ResolveRole splits the slots into two groups. Structural
' slots defer to the caller's fallback and supply a default only when that fallback is Unknown.
' Chrome, floating and item-like slots force a fixed role. KnownSlots and DisplayName cover the
' same fifteen named members apart from Unknown, and ResolveRole gives each of them an explicit
' case.
Namespace ZenleNor.Rendering
    ''' <summary>
    ''' Validation, role mapping and display names for DRAVOLIOSurfaceSlot values.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceSlotCatalog
        ''' <summary>
        ''' The private constructor leaves only the shared members for use.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Integer values cast to DRAVOLIOSurfaceSlot without a named member become Unknown.
        ''' Enum.IsDefined checks by reflection on every call.
        ''' </summary>
        Friend Shared Function Normalize(slot As DRAVOLIOSurfaceSlot) As DRAVOLIOSurfaceSlot
            If [Enum].IsDefined(GetType(DRAVOLIOSurfaceSlot), slot) Then
                Return slot
            End If

            Return DRAVOLIOSurfaceSlot.Unknown
        End Function

        ''' <summary>
        ''' An Unknown or undefined slot returns the fallback unchanged, even when that fallback is
        ''' Unknown. For example, Root with fallback Card gives Card, Root with fallback Unknown
        ''' gives PanelShell, and Header with fallback Card gives ApplicationChrome, ignoring the
        ''' fallback.
        ''' </summary>
        Friend Shared Function ResolveRole(slot As DRAVOLIOSurfaceSlot, fallback As DRAVOLIOSurfaceRole) As DRAVOLIOSurfaceRole
            Dim normalizedSlot = Normalize(slot)
            If normalizedSlot = DRAVOLIOSurfaceSlot.Unknown Then
                Return fallback
            End If

            Select Case normalizedSlot
                Case DRAVOLIOSurfaceSlot.Root,
                     DRAVOLIOSurfaceSlot.Background,
                     DRAVOLIOSurfaceSlot.Body,
                     DRAVOLIOSurfaceSlot.Content,
                     DRAVOLIOSurfaceSlot.Viewport
                    Return If(fallback <> DRAVOLIOSurfaceRole.Unknown, fallback, DRAVOLIOSurfaceRole.PanelShell)
                Case DRAVOLIOSurfaceSlot.Header,
                     DRAVOLIOSurfaceSlot.Toolbar,
                     DRAVOLIOSurfaceSlot.Chrome
                    Return DRAVOLIOSurfaceRole.ApplicationChrome
                ' Footer defers to the fallback like the structural slots but defaults to Card
                ' instead of PanelShell.
                Case DRAVOLIOSurfaceSlot.Footer
                    Return If(fallback <> DRAVOLIOSurfaceRole.Unknown, fallback, DRAVOLIOSurfaceRole.Card)
                Case DRAVOLIOSurfaceSlot.Overlay,
                     DRAVOLIOSurfaceSlot.Floating
                    Return DRAVOLIOSurfaceRole.Popup
                Case DRAVOLIOSurfaceSlot.Item
                    Return DRAVOLIOSurfaceRole.Control
                Case DRAVOLIOSurfaceSlot.SelectedItem
                    Return DRAVOLIOSurfaceRole.Control
                Case DRAVOLIOSurfaceSlot.Badge,
                     DRAVOLIOSurfaceSlot.Separator
                    Return DRAVOLIOSurfaceRole.Control
                ' Reached only by a named member outside the fifteen listed above; it returns the
                ' fallback as given.
                Case Else
                    Return fallback
            End Select
        End Function

        ''' <summary>
        ''' Only SelectedItem gets a spaced label. Unknown and undefined integers both give
        ''' "Unknown".
        ''' </summary>
        Friend Shared Function DisplayName(slot As DRAVOLIOSurfaceSlot) As String
            Select Case Normalize(slot)
                Case DRAVOLIOSurfaceSlot.Root
                    Return "Root"
                Case DRAVOLIOSurfaceSlot.Background
                    Return "Background"
                Case DRAVOLIOSurfaceSlot.Header
                    Return "Header"
                Case DRAVOLIOSurfaceSlot.Body
                    Return "Body"
                Case DRAVOLIOSurfaceSlot.Content
                    Return "Content"
                Case DRAVOLIOSurfaceSlot.Footer
                    Return "Footer"
                Case DRAVOLIOSurfaceSlot.Toolbar
                    Return "Toolbar"
                Case DRAVOLIOSurfaceSlot.Chrome
                    Return "Chrome"
                Case DRAVOLIOSurfaceSlot.Overlay
                    Return "Overlay"
                Case DRAVOLIOSurfaceSlot.Floating
                    Return "Floating"
                Case DRAVOLIOSurfaceSlot.Item
                    Return "Item"
                Case DRAVOLIOSurfaceSlot.SelectedItem
                    Return "Selected Item"
                Case DRAVOLIOSurfaceSlot.Viewport
                    Return "Viewport"
                Case DRAVOLIOSurfaceSlot.Badge
                    Return "Badge"
                Case DRAVOLIOSurfaceSlot.Separator
                    Return "Separator"
                Case Else
                    Return "Unknown"
            End Select
        End Function

        ''' <summary>
        ''' Returns True for every defined member other than Unknown; it does not inspect the name
        ''' itself.
        ''' </summary>
        Friend Shared Function IsGenericSlotName(slot As DRAVOLIOSurfaceSlot) As Boolean
            Return Normalize(slot) <> DRAVOLIOSurfaceSlot.Unknown
        End Function

        ''' <summary>
        ''' Builds a new array on each call, so callers may change it without affecting later calls.
        ''' Unknown is excluded, and the order matches the cases in DisplayName.
        ''' </summary>
        Friend Shared Function KnownSlots() As DRAVOLIOSurfaceSlot()
            Return {
                DRAVOLIOSurfaceSlot.Root,
                DRAVOLIOSurfaceSlot.Background,
                DRAVOLIOSurfaceSlot.Header,
                DRAVOLIOSurfaceSlot.Body,
                DRAVOLIOSurfaceSlot.Content,
                DRAVOLIOSurfaceSlot.Footer,
                DRAVOLIOSurfaceSlot.Toolbar,
                DRAVOLIOSurfaceSlot.Chrome,
                DRAVOLIOSurfaceSlot.Overlay,
                DRAVOLIOSurfaceSlot.Floating,
                DRAVOLIOSurfaceSlot.Item,
                DRAVOLIOSurfaceSlot.SelectedItem,
                DRAVOLIOSurfaceSlot.Viewport,
                DRAVOLIOSurfaceSlot.Badge,
                DRAVOLIOSurfaceSlot.Separator
            }
        End Function
    End Class
End Namespace
