' Holds the outcome of a float policy check as an Allowed flag, an action and a reason, built only
' through the shared factory methods. Every factory except Reject sets Allowed to True, so Allowed
' alone does not say whether a float is shown now, queued, replacing another, closing its owner's
' float first or reused; callers must read Action for that. Each factory passes its reason through
' NormalizeReason.
Option Strict On
Option Explicit On

Namespace JalriRex.FloatRuntime

    Friend NotInheritable Class DRAVOLIOFloatPolicyDecision

        Public Property Allowed As Boolean
        Public Property Action As DRAVOLIOFloatPolicyAction
        ''' <summary>
        ''' Starts empty and, through the factories, never holds Nothing.
        ''' </summary>
        Public Property Reason As String = String.Empty

        ''' <summary>
        ''' Allow is the only factory with a default reason; the others require one, though an empty
        ''' or Nothing value is still accepted and normalized.
        ''' </summary>
        Public Shared Function Allow(Optional reason As String = "Allowed.") As DRAVOLIOFloatPolicyDecision
            Return New DRAVOLIOFloatPolicyDecision With {
            .Allowed = True,
            .Action = DRAVOLIOFloatPolicyAction.Allow,
            .Reason = NormalizeReason(reason)
        }
        End Function

        Public Shared Function Reject(reason As String) As DRAVOLIOFloatPolicyDecision
            Return New DRAVOLIOFloatPolicyDecision With {
            .Allowed = False,
            .Action = DRAVOLIOFloatPolicyAction.Reject,
            .Reason = NormalizeReason(reason)
        }
        End Function

        ''' <summary>
        ''' Queue counts as allowed even though the float is not shown at once.
        ''' </summary>
        Public Shared Function Queue(reason As String) As DRAVOLIOFloatPolicyDecision
            Return New DRAVOLIOFloatPolicyDecision With {
            .Allowed = True,
            .Action = DRAVOLIOFloatPolicyAction.Queue,
            .Reason = NormalizeReason(reason)
        }
        End Function

        Public Shared Function Replace(reason As String) As DRAVOLIOFloatPolicyDecision
            Return New DRAVOLIOFloatPolicyDecision With {
            .Allowed = True,
            .Action = DRAVOLIOFloatPolicyAction.Replace,
            .Reason = NormalizeReason(reason)
        }
        End Function

        Public Shared Function CloseSameOwnerThenShow(reason As String) As DRAVOLIOFloatPolicyDecision
            Return New DRAVOLIOFloatPolicyDecision With {
            .Allowed = True,
            .Action = DRAVOLIOFloatPolicyAction.CloseSameOwnerThenShow,
            .Reason = NormalizeReason(reason)
        }
        End Function

        Public Shared Function Reuse(reason As String) As DRAVOLIOFloatPolicyDecision
            Return New DRAVOLIOFloatPolicyDecision With {
            .Allowed = True,
            .Action = DRAVOLIOFloatPolicyAction.Reuse,
            .Reason = NormalizeReason(reason)
        }
        End Function

        ''' <summary>
        ''' Nothing, empty or whitespace-only text becomes String.Empty; anything else is trimmed,
        ''' so "  Busy. " becomes "Busy.".
        ''' </summary>
        Private Shared Function NormalizeReason(reason As String) As String
            If String.IsNullOrWhiteSpace(reason) Then
                Return String.Empty
            End If

            Return reason.Trim()
        End Function

    End Class

End Namespace
