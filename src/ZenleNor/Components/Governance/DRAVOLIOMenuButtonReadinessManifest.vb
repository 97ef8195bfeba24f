' Gathers five readiness flags for the menu button and reduces them to a single status. The flags
' are checked in a fixed order, so the first one that is false decides which block is reported.
' Status is worked out again on every read from the read-only flags, and IsReady only tests that
' result against Ready. CreateCurrent sets every flag, so its instance reports Ready.
Namespace ZenleNor.Components.Governance

    Friend NotInheritable Class DRAVOLIOMenuButtonReadinessManifest

        ''' <summary>
        ''' Only stores the flags. Any combination is accepted, and since all properties are
        ''' read-only, the instance never changes after construction.
        ''' </summary>
        Friend Sub New(hasChromePolicy As Boolean, hasShellRootOwnership As Boolean, hasKeyboardMenuActivation As Boolean, hasMenuMutationClosePolicy As Boolean, hasOfficialDropDownPopupRoute As Boolean)
            Me.HasChromePolicy = hasChromePolicy
            Me.HasShellRootOwnership = hasShellRootOwnership
            Me.HasKeyboardMenuActivation = hasKeyboardMenuActivation
            Me.HasMenuMutationClosePolicy = hasMenuMutationClosePolicy
            Me.HasOfficialDropDownPopupRoute = hasOfficialDropDownPopupRoute
        End Sub

        Friend ReadOnly Property HasChromePolicy As Boolean
        Friend ReadOnly Property HasShellRootOwnership As Boolean
        Friend ReadOnly Property HasKeyboardMenuActivation As Boolean
        Friend ReadOnly Property HasMenuMutationClosePolicy As Boolean
        Friend ReadOnly Property HasOfficialDropDownPopupRoute As Boolean

        ''' <summary>
        ''' Checks run in this order: chrome policy, shell root ownership, keyboard activation,
        ''' close-on-mutation policy, then popup route. If both HasShellRootOwnership and
        ''' HasOfficialDropDownPopupRoute are false, the result is
        ''' BlockedByMissingShellRootOwnership. Reordering these checks changes which block callers
        ''' see.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOMenuButtonReadinessStatus
            Get
                If Not HasChromePolicy Then
                    Return DRAVOLIOMenuButtonReadinessStatus.BlockedByMissingChromePolicy
                End If

                If Not HasShellRootOwnership Then
                    Return DRAVOLIOMenuButtonReadinessStatus.BlockedByMissingShellRootOwnership
                End If

                If Not HasKeyboardMenuActivation Then
                    Return DRAVOLIOMenuButtonReadinessStatus.BlockedByMissingKeyboardMenuActivation
                End If

                If Not HasMenuMutationClosePolicy Then
                    Return DRAVOLIOMenuButtonReadinessStatus.BlockedByMissingMenuMutationClose
                End If

                If Not HasOfficialDropDownPopupRoute Then
                    ' A false popup-route flag is reported as BlockedByParallelPopupPath rather
                    ' than under a "missing" name.
                    Return DRAVOLIOMenuButtonReadinessStatus.BlockedByParallelPopupPath
                End If

                Return DRAVOLIOMenuButtonReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' True only when all five flags are true, because Status reaches Ready only after every
        ''' check passes.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOMenuButtonReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' Sets every flag to True, so IsReady on the returned instance is True. Setting any
        ''' argument to False makes Status report that flag's block instead.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOMenuButtonReadinessManifest
            Return New DRAVOLIOMenuButtonReadinessManifest(
                hasChromePolicy:=True,
                hasShellRootOwnership:=True,
                hasKeyboardMenuActivation:=True,
                hasMenuMutationClosePolicy:=True,
                hasOfficialDropDownPopupRoute:=True)
        End Function

    End Class

End Namespace
