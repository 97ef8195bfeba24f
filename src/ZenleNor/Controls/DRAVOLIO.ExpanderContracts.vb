' Defines the expander's disclosure rules and a readiness manifest derived from them. The policy
' class holds only shared helpers: title normalization with a "Details" fallback, sanitizing of
' relative bounds, mapping of keys to an expanded state with right-to-left awareness, and header
' bounds capped at the token header height. The manifest copies a status and five flags, and
' IsReady requires all of them. CreateCurrent fills the flags from the policy's constant
' properties, each of which returns True, so the current manifest reports ready.
Imports SkiaSharp
Imports ZenleNor.General
Imports ZenleNor.Localization

Namespace ZenleNor.Controls
''' <summary>
''' State readiness manifest for <see cref="DRAVOLIO.Expander"/>.
''' </summary>
Friend NotInheritable Class DRAVOLIOExpanderReadinessManifest
    ''' <summary>
    ''' These values are set once by the private constructor, and CreateCurrent is its only caller.
    ''' </summary>
    Friend ReadOnly Property Status As DRAVOLIOExpanderReadinessStatus
    Friend ReadOnly Property HasDisclosurePolicy As Boolean
    Friend ReadOnly Property HasKeyboardDisclosurePolicy As Boolean
    Friend ReadOnly Property HasRtlHeaderPolicy As Boolean
    Friend ReadOnly Property AnimationClockOwnerAbsent As Boolean
    Friend ReadOnly Property NativePanelWrapperAbsent As Boolean

    Friend ReadOnly Property IsReady As Boolean
        Get
            ' A single False flag, or any status other than Ready, makes the manifest not ready.
            Return Status = DRAVOLIOExpanderReadinessStatus.Ready AndAlso
                   HasDisclosurePolicy AndAlso
                   HasKeyboardDisclosurePolicy AndAlso
                   HasRtlHeaderPolicy AndAlso
                   AnimationClockOwnerAbsent AndAlso
                   NativePanelWrapperAbsent
        End Get
    End Property

    Private Sub New(
            status As DRAVOLIOExpanderReadinessStatus,
            hasDisclosurePolicy As Boolean,
            hasKeyboardDisclosurePolicy As Boolean,
            hasRtlHeaderPolicy As Boolean,
            animationClockOwnerAbsent As Boolean,
            nativePanelWrapperAbsent As Boolean)
        Me.Status = status
        Me.HasDisclosurePolicy = hasDisclosurePolicy
        Me.HasKeyboardDisclosurePolicy = hasKeyboardDisclosurePolicy
        Me.HasRtlHeaderPolicy = hasRtlHeaderPolicy
        Me.AnimationClockOwnerAbsent = animationClockOwnerAbsent
        Me.NativePanelWrapperAbsent = nativePanelWrapperAbsent
    End Sub

    ''' <summary>
    ''' The disclosure flag is hard-coded True, while the other four are read from the policy class,
    ''' so changing a policy property changes the readiness result.
    ''' </summary>
    Friend Shared Function CreateCurrent() As DRAVOLIOExpanderReadinessManifest
        Return New DRAVOLIOExpanderReadinessManifest(
            DRAVOLIOExpanderReadinessStatus.Ready,
            hasDisclosurePolicy:=True,
            hasKeyboardDisclosurePolicy:=DRAVOLIOExpanderDisclosurePolicy.HasKeyboardDisclosurePolicy,
            hasRtlHeaderPolicy:=DRAVOLIOExpanderDisclosurePolicy.HasRtlHeaderPolicy,
            animationClockOwnerAbsent:=DRAVOLIOExpanderDisclosurePolicy.HasNoAnimationClockOwner,
            nativePanelWrapperAbsent:=DRAVOLIOExpanderDisclosurePolicy.HasNoNativePanelWrapper)
    End Function

End Class

''' <summary>
''' Header/content disclosure rules for <see cref="DRAVOLIO.Expander"/>.
''' </summary>
Friend NotInheritable Class DRAVOLIOExpanderDisclosurePolicy

    ''' <summary>
    ''' Has no instance state; the private constructor blocks creating it, and everything is used
    ''' through shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Normalizes a caller-supplied title before lifecycle comparisons or rendering.
    ''' </summary>
    Friend Shared Function NormalizeTitle(value As String) As String

        ' Null becomes empty and whitespace is trimmed before the length cap, so leading spaces do
        ' not use up the 96-character limit.
        Dim result As String = (If(value, String.Empty)).Trim()

        If result.Length = 0 Then
            Return String.Empty
        End If

        ' A 100-character trimmed title keeps only its first 96 characters.
        If result.Length > 96 Then
            result = result.Substring(0, 96)
        End If

        Return result

    End Function

    ''' <summary>
    ''' Resolves a non-empty visible header title after normalization.
    ''' </summary>
    Friend Shared Function ResolveRenderTitle(value As String) As String

        ' Blank, whitespace-only or null titles still render a header label.
        Dim result As String = NormalizeTitle(value)

        If result.Length = 0 Then
            Return "Details"
        End If

        Return result

    End Function

    ''' <summary>
    ''' Returns SKRect.Empty for any non-finite edge or for zero width or height. Swapped edges are
    ''' reordered, so (10, 5, 2, 8) becomes (2, 5, 10, 8).
    ''' </summary>
    Friend Shared Function NormalizeRelativeBounds(value As SKRect) As SKRect

        If Single.IsNaN(value.Left) OrElse Single.IsNaN(value.Top) OrElse
           Single.IsNaN(value.Right) OrElse Single.IsNaN(value.Bottom) OrElse
           Single.IsInfinity(value.Left) OrElse Single.IsInfinity(value.Top) OrElse
           Single.IsInfinity(value.Right) OrElse Single.IsInfinity(value.Bottom) Then

            Return SKRect.Empty

        End If

        Dim left As Single = Math.Min(value.Left, value.Right)
        Dim top As Single = Math.Min(value.Top, value.Bottom)
        Dim right As Single = Math.Max(value.Left, value.Right)
        Dim bottom As Single = Math.Max(value.Top, value.Bottom)

        If right <= left OrElse bottom <= top Then
            Return SKRect.Empty
        End If

        Return New SKRect(left, top, right, bottom)

    End Function

    ''' <summary>
    ''' Returns Nothing for keys it does not handle, so the caller can leave the state unchanged.
    ''' Enter and Space toggle, Up always collapses and Down always expands. Left expands only in
    ''' right-to-left layouts, and Right expands only in left-to-right layouts.
    ''' </summary>
    Friend Shared Function ResolveKeyboardExpandedState(
            keyCode As Keys,
            currentExpanded As Boolean,
            isRtl As Boolean) As Boolean?

        Select Case keyCode
            Case Keys.Enter, Keys.Space
                Return Not currentExpanded
            Case Keys.Up
                Return False
            Case Keys.Down
                Return True
            Case Keys.Left
                Return isRtl
            Case Keys.Right
                Return Not isRtl
            Case Else
                Return Nothing
        End Select

    End Function

    Friend Shared Function ResolveRightToLeft() As Boolean
        Return DRAVOLIOLocalization.IsCurrentRightToLeft()
    End Function

    ''' <summary>
    ''' Keeps the left, top and right edges and caps the bottom at the top plus the unscaled token
    ''' height times the DPI. It never moves the bottom past the original one, so a short rectangle
    ''' keeps its own height. This differs from the plan's HeaderHeightPx, which also applies the
    ''' chrome scale and the 22 DIP floor.
    ''' </summary>
    Friend Shared Function ResolveHeaderBoundsPx(bounds As SKRect, dpi As Single) As SKRect

        Dim scale As Single = PixelSnap.SafeDpi(dpi)

        Return New SKRect(
            bounds.Left,
            bounds.Top,
            bounds.Right,
            Math.Min(bounds.Bottom, bounds.Top + (Values.ExpanderTokens.HeaderHeightDip * scale)))

    End Function

    ''' <summary>
    ''' This and the next three flags are constants that CreateCurrent reads to build the manifest.
    ''' </summary>
    Friend Shared ReadOnly Property HasKeyboardDisclosurePolicy As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Shared ReadOnly Property HasRtlHeaderPolicy As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Shared ReadOnly Property HasNoAnimationClockOwner As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Shared ReadOnly Property HasNoNativePanelWrapper As Boolean
        Get
            Return True
        End Get
    End Property

End Class
End Namespace
