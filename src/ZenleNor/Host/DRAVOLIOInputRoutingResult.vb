' Immutable outcome a participant returns for one input event, telling the router whether the
' event was consumed, whether routing stops, whether a redraw is needed, and what to do with
' lower-priority participants' capture and hover. The constructor is private, so instances come
' only from the two shared factories.
Option Strict On
Option Explicit On

Namespace ZenleNor.Host

    Friend NotInheritable Class DRAVOLIOInputRoutingResult

        ''' <summary>
        ''' One shared all-False instance; ContinueRouting returns this same object every time,
        ''' which works because every property is read-only.
        ''' </summary>
        Private Shared ReadOnly _continueRouting As DRAVOLIOInputRoutingResult =
            New DRAVOLIOInputRoutingResult(False, False, False, False, False, False)

        Private Sub New(handled As Boolean,
                        stopRouting As Boolean,
                        requiresInvalidate As Boolean,
                        releaseLowerPointerCaptures As Boolean,
                        clearLowerPointerHover As Boolean,
                        refreshLowerPointerHover As Boolean)
            _Handled = handled
            _StopRouting = stopRouting
            _RequiresInvalidate = requiresInvalidate
            _ReleaseLowerPointerCaptures = releaseLowerPointerCaptures
            _ClearLowerPointerHover = clearLowerPointerHover
            _RefreshLowerPointerHover = refreshLowerPointerHover
        End Sub

        Friend ReadOnly Property Handled As Boolean
        Friend ReadOnly Property StopRouting As Boolean
        Friend ReadOnly Property RequiresInvalidate As Boolean
        Friend ReadOnly Property ReleaseLowerPointerCaptures As Boolean
        Friend ReadOnly Property ClearLowerPointerHover As Boolean
        Friend ReadOnly Property RefreshLowerPointerHover As Boolean

        Friend Shared Function ContinueRouting() As DRAVOLIOInputRoutingResult
            Return _continueRouting
        End Function

        ''' <summary>
        ''' Handled is always True here, and the defaults stop routing and request a redraw while
        ''' leaving lower participants alone. Example: HandledResult(True, True, False, True,
        ''' False), as returned for a captured move, stops routing, redraws, keeps lower captures
        ''' and asks for lower hover to be cleared.
        ''' </summary>
        Friend Shared Function HandledResult(Optional stopRouting As Boolean = True,
                                             Optional requiresInvalidate As Boolean = True,
                                             Optional releaseLowerPointerCaptures As Boolean = False,
                                             Optional clearLowerPointerHover As Boolean = False,
                                             Optional refreshLowerPointerHover As Boolean = False) As DRAVOLIOInputRoutingResult
            Return New DRAVOLIOInputRoutingResult(
                True,
                stopRouting,
                requiresInvalidate,
                releaseLowerPointerCaptures,
                clearLowerPointerHover,
                refreshLowerPointerHover)
        End Function

    End Class

End Namespace
