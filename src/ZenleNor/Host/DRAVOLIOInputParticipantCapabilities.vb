' Immutable set of flags a routing participant reports about itself: whether it takes wheel input,
' holds pointer capture, blocks lower-priority participants, wants hover kept in sync, and takes
' the wheel only as a fallback. Each flag is fixed once the instance is built.
Option Strict On
Option Explicit On

Namespace ZenleNor.Host

    Friend NotInheritable Class DRAVOLIOInputParticipantCapabilities

        ''' <summary>
        ''' Every argument defaults to False, so callers name only the flags they set; the
        ''' participants in this document derive all but acceptsWheel from their live capture state.
        ''' </summary>
        Friend Sub New(Optional acceptsWheel As Boolean = False,
                       Optional hasCapture As Boolean = False,
                       Optional blocksLowerPriority As Boolean = False,
                       Optional wantsHoverSync As Boolean = False,
                       Optional wheelFallbackOnly As Boolean = False)
            _AcceptsWheel = acceptsWheel
            _HasCapture = hasCapture
            _BlocksLowerPriority = blocksLowerPriority
            _WantsHoverSync = wantsHoverSync
            _WheelFallbackOnly = wheelFallbackOnly
        End Sub

        Friend ReadOnly Property AcceptsWheel As Boolean
        Friend ReadOnly Property HasCapture As Boolean
        Friend ReadOnly Property BlocksLowerPriority As Boolean
        Friend ReadOnly Property WantsHoverSync As Boolean
        Friend ReadOnly Property WheelFallbackOnly As Boolean

        ''' <summary>
        ''' Builds a new all-False instance on each call, the same as calling the constructor with
        ''' no arguments.
        ''' </summary>
        Friend Shared Function None() As DRAVOLIOInputParticipantCapabilities
            Return New DRAVOLIOInputParticipantCapabilities(
                acceptsWheel:=False,
                hasCapture:=False,
                blocksLowerPriority:=False,
                wantsHoverSync:=False,
                wheelFallbackOnly:=False)
        End Function

    End Class

End Namespace
