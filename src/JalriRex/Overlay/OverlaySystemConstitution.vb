' Holds the overlay system's name constants and the shared checks that sort OverlayKind values
' into groups and reject illegal requests by throwing. The Is functions split kinds into
' interactive (Popup, Blocking), child popup and collection (Passive, Adorner) groups. The Assert
' subs throw InvalidOperationException, ArgumentException or ArgumentOutOfRangeException with a
' message that names the caller. Every message passes the caller name through SafeCaller, so a
' blank name still yields readable text. The private constructor keeps the class from being
' created; all members are shared.
Imports SkiaSharp

Namespace JalriRex.Overlay

''' <summary>
''' Central vocabulary and invariant validators for the DRAVOLIO Overlay System.
''' </summary>
Friend NotInheritable Class OverlaySystemConstitution

    ''' <summary>
    ''' SystemName is the fallback label in SafeCaller, and LayerName and ContentContractName are
    ''' spliced into the mount error messages.
    ''' </summary>
    Friend Const SystemName As String = "DRAVOLIO Overlay System"
    Friend Const ContentContractName As String = "OverlayContent"
    Friend Const PolicyContractName As String = "IOverlayInputPolicy"
    Friend Const OrchestratorName As String = "OverlayManager"
    Friend Const InteractiveHostName As String = "OverlayHost"
    Friend Const LayerName As String = "OverlayLayer"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Popup and Blocking share the single interactive slot, so both pass this test while
    ''' ChildPopup, Passive and Adorner fail it.
    ''' </summary>
    Friend Shared Function IsInteractiveKind(kind As OverlayKind) As Boolean
        Return kind = OverlayKind.Popup OrElse kind = OverlayKind.Blocking
    End Function

    ''' <summary>
    ''' Passive and Adorner are the kinds kept in keyed collections rather than in a single slot.
    ''' </summary>
    Friend Shared Function IsCollectionKind(kind As OverlayKind) As Boolean
        Return kind = OverlayKind.Passive OrElse kind = OverlayKind.Adorner
    End Function

    Friend Shared Function IsChildPopupKind(kind As OverlayKind) As Boolean
        Return kind = OverlayKind.ChildPopup
    End Function

    Friend Shared Sub AssertInteractiveKind(kind As OverlayKind, callerName As String)
        If Not IsInteractiveKind(kind) Then
            Throw New InvalidOperationException($"{SafeCaller(callerName)} accepts only PopupOverlay or BlockingOverlay.")
        End If
    End Sub

    ''' <summary>
    ''' Performs exactly the same test as AssertInteractiveKind; a stricter rule for primary
    ''' overlays would go here.
    ''' </summary>
    Friend Shared Sub AssertPrimaryInteractiveKind(kind As OverlayKind, callerName As String)
        AssertInteractiveKind(kind, callerName)
    End Sub

    Friend Shared Sub AssertChildPopupKind(kind As OverlayKind, callerName As String)
        If Not IsChildPopupKind(kind) Then
            Throw New InvalidOperationException($"{SafeCaller(callerName)} accepts only ChildPopupOverlay.")
        End If
    End Sub

    Friend Shared Sub AssertPassiveKind(kind As OverlayKind, callerName As String)
        If kind <> OverlayKind.Passive Then
            Throw New InvalidOperationException($"{SafeCaller(callerName)} accepts only PassiveOverlay.")
        End If
    End Sub

    Friend Shared Sub AssertAdornerKind(kind As OverlayKind, callerName As String)
        If kind <> OverlayKind.Adorner Then
            Throw New InvalidOperationException($"{SafeCaller(callerName)} accepts only AdornerOverlay.")
        End If
    End Sub

    ''' <summary>
    ''' Nothing, an empty string and whitespace such as "  " are all rejected, since a blank key
    ''' could not address an entry later.
    ''' </summary>
    Friend Shared Sub AssertLegalOverlayKey(key As String, callerName As String)
        If String.IsNullOrWhiteSpace(key) Then
            Throw New ArgumentException($"{SafeCaller(callerName)} requires a stable, non-empty overlay key.", NameOf(key))
        End If
    End Sub

    ''' <summary>
    ''' Layers are one-shot: once either flag is set the layer cannot be mounted again, and a new
    ''' layer is needed for each entry.
    ''' </summary>
    Friend Shared Sub AssertLayerCanBeMounted(isOpened As Boolean, isClosed As Boolean, callerName As String)
        If isOpened OrElse isClosed Then
            Throw New InvalidOperationException($"{SafeCaller(callerName)} cannot mount an {LayerName} that has already been opened or closed. Create a fresh {LayerName} for each overlay entry.")
        End If
    End Sub

    ''' <summary>
    ''' Blocks opening while input is being routed or a frame is drawn, so the overlay set does not
    ''' change under an active pass; closing is not checked here.
    ''' </summary>
    Friend Shared Sub AssertCanOpenOverlay(isDispatching As Boolean, isRendering As Boolean, callerName As String)
        If isDispatching OrElse isRendering Then
            Throw New InvalidOperationException($"{SafeCaller(callerName)} cannot open or replace overlays while OverlaySystem is routing input or rendering. Close requests are allowed; new openings must be issued after the current dispatch/render pass.")
        End If
    End Sub

    Friend Shared Sub AssertContentNotMounted(isAlreadyMounted As Boolean, callerName As String)
        If isAlreadyMounted Then
            Throw New InvalidOperationException($"{SafeCaller(callerName)} cannot mount the same {ContentContractName} instance more than once. Create a new content instance for each overlay layer.")
        End If
    End Sub

    Friend Shared Sub AssertLegalBounds(bounds As SKRect, callerName As String)
        If Not IsLegalBounds(bounds) Then
            Throw New ArgumentOutOfRangeException(NameOf(bounds), $"{SafeCaller(callerName)} requires finite, non-empty overlay bounds.")
        End If
    End Sub

    ''' <summary>
    ''' Bounds (0,0,100,50) pass. A right edge of +Infinity would make Width infinite and still
    ''' above zero, which is why each edge is tested for finiteness. A rectangle with Right equal to
    ''' Left has zero width, and one with Right below Left has negative width; both fail.
    ''' </summary>
    Friend Shared Function IsLegalBounds(bounds As SKRect) As Boolean
        Return IsFinite(bounds.Left) AndAlso
               IsFinite(bounds.Top) AndAlso
               IsFinite(bounds.Right) AndAlso
               IsFinite(bounds.Bottom) AndAlso
               bounds.Width > 0.0F AndAlso
               bounds.Height > 0.0F
    End Function

    Private Shared Function IsFinite(value As Single) As Boolean
        Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value)
    End Function

    ''' <summary>
    ''' "  Open  " becomes "Open", while Nothing or "   " becomes SystemName.
    ''' </summary>
    Private Shared Function SafeCaller(callerName As String) As String
        Dim value As String
        If String.IsNullOrWhiteSpace(callerName) Then
            value = SystemName
        Else
            value = callerName.Trim()
        End If
        Return value
    End Function

End Class

End Namespace
