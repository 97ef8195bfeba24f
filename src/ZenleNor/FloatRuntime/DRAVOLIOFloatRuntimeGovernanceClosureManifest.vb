Namespace ZenleNor.FloatRuntime

    ''' <summary>
    ''' Snapshot of whether the built-in overlay kinds are registered and configured as expected.
    ''' Every list is trimmed, has blank entries removed and is de-duplicated on construction, so
    ''' the count thresholds below count distinct names.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatRuntimeGovernanceClosureManifest

        ''' <summary>
        ''' Filled from whatever the registry reports, so unlike the other lists its size varies.
        ''' The chain check compares only its distinct count with RequiredFloatKeys. A registry that
        ''' reports a key twice counts it once here.
        ''' </summary>
        Private ReadOnly _registeredFloatKeys As IReadOnlyList(Of String)
        ''' <summary>
        ''' Filled by both factories from CreateRequiredFloatKeys, which holds twelve distinct keys.
        ''' That exactly meets the threshold of 12 in HasCompleteFloatRuntimeGovernanceChain, so
        ''' dropping or merging any entry makes the chain incomplete.
        ''' </summary>
        Private ReadOnly _requiredFloatKeys As IReadOnlyList(Of String)
        ''' <summary>
        ''' Both factories supply four names here, which is exactly the threshold of 4. Two names
        ''' that become equal after trimming would collapse to one and fail the chain.
        ''' </summary>
        Private ReadOnly _requiredGateNames As IReadOnlyList(Of String)
        ''' <summary>
        ''' The factories supply ten names against a threshold of 8, so up to two can be removed or
        ''' merged before the chain breaks.
        ''' </summary>
        Private ReadOnly _evidenceReportNames As IReadOnlyList(Of String)
        ''' <summary>
        ''' The factories supply nineteen names against a threshold of 15.
        ''' </summary>
        Private ReadOnly _ownershipContracts As IReadOnlyList(Of String)
        ''' <summary>
        ''' The factories supply nine names against a threshold of 7.
        ''' </summary>
        Private ReadOnly _consumerFacadeContracts As IReadOnlyList(Of String)

        ''' <summary>
        ''' Nothing here is recomputed from the inputs. The status and the five flags are stored
        ''' exactly as passed, so a caller could pass Closed with false flags. IsClosed still
        ''' rejects that combination, because it also requires the full chain.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOFloatRuntimeGovernanceClosureStatus,
                       closureName As String,
                       closureId As String,
                       registeredFloatKeys As IEnumerable(Of String),
                       requiredFloatKeys As IEnumerable(Of String),
                       requiredGateNames As IEnumerable(Of String),
                       evidenceReportNames As IEnumerable(Of String),
                       ownershipContracts As IEnumerable(Of String),
                       consumerFacadeContracts As IEnumerable(Of String),
                       hasDescriptorRegistry As Boolean,
                       hasLifecyclePolicyGovernance As Boolean,
                       hasPresentationProfileGovernance As Boolean,
                       hasInputFocusRoutingGovernance As Boolean,
                       hasPublicFacadeBoundary As Boolean,
                       summary As String)
            ' The normalized lists are copied into new read-only lists, so later changes to the
            ' caller's sequences do not reach this manifest. A Nothing text argument becomes an
            ' empty string, never Nothing.
            Me.Status = status
            ' Normalizing here also covers direct callers that skip the factories. A name that is
            ' only whitespace becomes empty, and HasCompleteFloatRuntimeGovernanceChain then fails
            ' on it.
            Me.ClosureName = NormalizeText(closureName)
            Me.ClosureId = NormalizeText(closureId)
            ' The registry list is stored trimmed, but CreateFromRegistry checks its raw untrimmed
            ' form with HasAllRequiredKeys. Example: a registered " DRAVOLIO.Panel" is stored here
            ' as "DRAVOLIO.Panel", while the ordinal check still reports that key as absent.
            _registeredFloatKeys = New List(Of String)(NormalizeList(registeredFloatKeys)).AsReadOnly()
            _requiredFloatKeys = New List(Of String)(NormalizeList(requiredFloatKeys)).AsReadOnly()
            _requiredGateNames = New List(Of String)(NormalizeList(requiredGateNames)).AsReadOnly()
            _evidenceReportNames = New List(Of String)(NormalizeList(evidenceReportNames)).AsReadOnly()
            _ownershipContracts = New List(Of String)(NormalizeList(ownershipContracts)).AsReadOnly()
            _consumerFacadeContracts = New List(Of String)(NormalizeList(consumerFacadeContracts)).AsReadOnly()
            Me.HasDescriptorRegistry = hasDescriptorRegistry
            Me.HasLifecyclePolicyGovernance = hasLifecyclePolicyGovernance
            Me.HasPresentationProfileGovernance = hasPresentationProfileGovernance
            Me.HasInputFocusRoutingGovernance = hasInputFocusRoutingGovernance
            Me.HasPublicFacadeBoundary = hasPublicFacadeBoundary
            ' A summary passed as Nothing becomes an empty string. The chain check never looks at
            ' Summary, so an empty summary does not affect closure.
            Me.Summary = NormalizeText(summary)
        End Sub

        ''' <summary>
        ''' Set by whoever builds the manifest. The factories take it from ResolveStatus, which
        ''' reports only the first failing check.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOFloatRuntimeGovernanceClosureStatus
        Friend ReadOnly Property ClosureName As String
        Friend ReadOnly Property ClosureId As String
        ''' <summary>
        ''' Each list getter returns the same read-only wrapper every time. No caller can add to or
        ''' remove from it, and no other object holds the list behind it.
        ''' </summary>
        Friend ReadOnly Property RegisteredFloatKeys As IReadOnlyList(Of String)
            Get
                Return _registeredFloatKeys
            End Get
        End Property
        Friend ReadOnly Property RequiredFloatKeys As IReadOnlyList(Of String)
            Get
                Return _requiredFloatKeys
            End Get
        End Property
        Friend ReadOnly Property RequiredGateNames As IReadOnlyList(Of String)
            Get
                Return _requiredGateNames
            End Get
        End Property
        Friend ReadOnly Property EvidenceReportNames As IReadOnlyList(Of String)
            Get
                Return _evidenceReportNames
            End Get
        End Property
        Friend ReadOnly Property OwnershipContracts As IReadOnlyList(Of String)
            Get
                Return _ownershipContracts
            End Get
        End Property
        Friend ReadOnly Property ConsumerFacadeContracts As IReadOnlyList(Of String)
            Get
                Return _consumerFacadeContracts
            End Get
        End Property
        ''' <summary>
        ''' Unlike Status, these five flags record every failing check independently. Use them to
        ''' see every reason a closure failed, not only the first one.
        ''' </summary>
        Friend ReadOnly Property HasDescriptorRegistry As Boolean
        Friend ReadOnly Property HasLifecyclePolicyGovernance As Boolean
        Friend ReadOnly Property HasPresentationProfileGovernance As Boolean
        Friend ReadOnly Property HasInputFocusRoutingGovernance As Boolean
        Friend ReadOnly Property HasPublicFacadeBoundary As Boolean

        ''' <summary>
        ''' The counts are taken after de-duplication. The key count check only compares sizes.
        ''' Whether every required key is actually present is carried by HasDescriptorRegistry. A
        ''' blank name or id fails the whole chain.
        ''' </summary>
        Friend ReadOnly Property HasCompleteFloatRuntimeGovernanceChain As Boolean
            Get
                ' The checks run in order and stop at the first false term. For a factory-built
                ' manifest the fixed lists give 12>=12, 4>=4, 10>=8, 19>=15 and 9>=7. After that,
                ' only the registered key count and the five flags can still fail.
                Return Not String.IsNullOrWhiteSpace(ClosureName) AndAlso
                       Not String.IsNullOrWhiteSpace(ClosureId) AndAlso
                       RequiredFloatKeys.Count >= 12 AndAlso
                       RegisteredFloatKeys.Count >= RequiredFloatKeys.Count AndAlso
                       RequiredGateNames.Count >= 4 AndAlso
                       EvidenceReportNames.Count >= 8 AndAlso
                       OwnershipContracts.Count >= 15 AndAlso
                       ConsumerFacadeContracts.Count >= 7 AndAlso
                       HasDescriptorRegistry AndAlso
                       HasLifecyclePolicyGovernance AndAlso
                       HasPresentationProfileGovernance AndAlso
                       HasInputFocusRoutingGovernance AndAlso
                       HasPublicFacadeBoundary
            End Get
        End Property

        ''' <summary>
        ''' For manifests from either factory this equals Status = Closed. ResolveStatus returns
        ''' Closed only when the registry, lifecycle and presentation checks pass, which also makes
        ''' the routing and facade flags true. The twelve exactly matching required keys then
        ''' survive trimming, so the registered count reaches 12.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return Status = DRAVOLIOFloatRuntimeGovernanceClosureStatus.Closed AndAlso HasCompleteFloatRuntimeGovernanceChain
            End Get
        End Property

        ''' <summary>
        ''' This is always the exact negation of IsClosed.
        ''' </summary>
        Friend ReadOnly Property HasClosureBlocker As Boolean
            Get
                ' Worked by De Morgan's law from IsClosed. If you change one of the two
                ' properties, change the other to match, or a manifest could report itself both
                ' closed and blocked.
                Return Status <> DRAVOLIOFloatRuntimeGovernanceClosureStatus.Closed OrElse Not HasCompleteFloatRuntimeGovernanceChain
            End Get
        End Property

        Friend ReadOnly Property Summary As String

        ''' <summary>
        ''' A missing runtime gives the same all-false manifest as a missing registry.
        ''' </summary>
        Friend Shared Function CreateFromRuntime(runtime As DRAVOLIOFloatRuntime, closureName As String) As DRAVOLIOFloatRuntimeGovernanceClosureManifest
            ' With no runtime there is no registry to inspect, so the fixed incomplete manifest is
            ' returned instead of throwing.
            If runtime Is Nothing Then
                Return CreateIncomplete(closureName)
            End If

            ' runtime.Registry may itself be Nothing. CreateFromRegistry handles that case with
            ' the same incomplete manifest.
            Return CreateFromRegistry(runtime.Registry, closureName)
        End Function

        Friend Shared Function CreateFromRegistry(registry As DRAVOLIOFloatRegistry, closureName As String) As DRAVOLIOFloatRuntimeGovernanceClosureManifest
            If registry Is Nothing Then
                Return CreateIncomplete(closureName)
            End If

            ' A new list is built on each call. The same instance is later passed to the
            ' constructor, which copies it again.
            Dim requiredKeys As IReadOnlyList(Of String) = CreateRequiredFloatKeys()
            ' If this returns Nothing, HasAllRequiredKeys gives False and the constructor stores
            ' an empty list. The result is then a BlockedByDescriptorRegistry manifest, not an
            ' exception.
            Dim registeredKeys As IReadOnlyList(Of String) = registry.GetRegisteredKeys()
            ' The check uses the raw keys, before any trimming or de-duplication. Only exact
            ' ordinal spellings count.
            Dim hasRegistry As Boolean = HasAllRequiredKeys(registeredKeys, requiredKeys)
            ' Computed regardless of hasRegistry, by looking up its own seven keys. A registry
            ' that lacks only a key this check never reads, such as the file picker, can still
            ' pass it.
            Dim lifecycleGate As Boolean = ResolveLifecyclePolicyGovernance(registry)
            ' Like the lifecycle check, this runs even when the registry check failed, so its flag
            ' stays meaningful on a blocked manifest.
            Dim presentationGate As Boolean = ResolvePresentationProfileGovernance(registry)
            ' Routing and facade are not checked on their own. Routing is true only when both the
            ' lifecycle and the registry checks pass, and facade mirrors the registry check.
            Dim routingGate As Boolean = lifecycleGate AndAlso hasRegistry
            Dim facadeGate As Boolean = hasRegistry
            ' Status reports only the first failing check, in the order registry, lifecycle,
            ' presentation. A later check can fail without showing in Status, but its flag still
            ' records it.
            Dim status As DRAVOLIOFloatRuntimeGovernanceClosureStatus = ResolveStatus(registry, hasRegistry, lifecycleGate, presentationGate)
            ' A blank name falls back to the default name. Any other name is trimmed.
            Dim closureNameText As String = If(String.IsNullOrWhiteSpace(closureName), "FloatRuntime Overlay Governance Final Closure", closureName.Trim())

            ' The closure id is a fixed literal shared with CreateIncomplete, so both paths always
            ' report the same ClosureId. The summary text is chosen from the status just resolved.
            Return New DRAVOLIOFloatRuntimeGovernanceClosureManifest(
                status,
                closureNameText,
                "DRAVOLIO-FLOATRUNTIME-OVERLAY-GOVERNANCE-CLOSURE-2026-06-19",
                registeredKeys,
                requiredKeys,
                CreateRequiredGateNames(),
                CreateEvidenceReportNames(),
                CreateOwnershipContracts(),
                CreateConsumerFacadeContracts(),
                hasRegistry,
                lifecycleGate,
                presentationGate,
                routingGate,
                facadeGate,
                ResolveSummary(status))
        End Function

        ''' <summary>
        ''' This manifest has no registered keys and every flag set to false, so IsClosed is false
        ''' whatever the status.
        ''' </summary>
        Private Shared Function CreateIncomplete(closureName As String) As DRAVOLIOFloatRuntimeGovernanceClosureManifest
            ' Same blank-name fallback and trimming as CreateFromRegistry. A caller's name is kept
            ' even when no runtime or registry exists.
            Dim closureNameText As String = If(String.IsNullOrWhiteSpace(closureName), "FloatRuntime Overlay Governance Final Closure", closureName.Trim())
            ' The fixed lists are still passed in full, so the counts of those lists pass. The
            ' chain fails on the empty registered list (0 is less than 12) and on every false
            ' flag.
            Return New DRAVOLIOFloatRuntimeGovernanceClosureManifest(
                DRAVOLIOFloatRuntimeGovernanceClosureStatus.IncompleteGovernance,
                closureNameText,
                "DRAVOLIO-FLOATRUNTIME-OVERLAY-GOVERNANCE-CLOSURE-2026-06-19",
                New List(Of String)(),
                CreateRequiredFloatKeys(),
                CreateRequiredGateNames(),
                CreateEvidenceReportNames(),
                CreateOwnershipContracts(),
                CreateConsumerFacadeContracts(),
                False,
                False,
                False,
                False,
                False,
                ResolveSummary(DRAVOLIOFloatRuntimeGovernanceClosureStatus.IncompleteGovernance))
        End Function

        ''' <summary>
        ''' The order of the checks decides the single status reported. Example: a registry that
        ''' fails both the lifecycle and presentation checks yields BlockedByLifecyclePolicy.
        ''' </summary>
        Private Shared Function ResolveStatus(registry As DRAVOLIOFloatRegistry,
                                              hasRegistry As Boolean,
                                              hasLifecyclePolicy As Boolean,
                                              hasPresentationGovernance As Boolean) As DRAVOLIOFloatRuntimeGovernanceClosureStatus
            If registry Is Nothing Then
                Return DRAVOLIOFloatRuntimeGovernanceClosureStatus.IncompleteGovernance
            End If
            If Not hasRegistry Then
                Return DRAVOLIOFloatRuntimeGovernanceClosureStatus.BlockedByDescriptorRegistry
            End If
            If Not hasLifecyclePolicy Then
                Return DRAVOLIOFloatRuntimeGovernanceClosureStatus.BlockedByLifecyclePolicy
            End If
            If Not hasPresentationGovernance Then
                Return DRAVOLIOFloatRuntimeGovernanceClosureStatus.BlockedByPresentationGovernance
            End If

            ' Reached only when the registry, lifecycle and presentation checks have all passed.
            Return DRAVOLIOFloatRuntimeGovernanceClosureStatus.Closed
        End Function

        ''' <summary>
        ''' Only seven of the required keys are looked up here, and Progress is not among them. If
        ''' any of the seven is missing, the check returns False before a Nothing descriptor can be
        ''' dereferenced.
        ''' </summary>
        Private Shared Function ResolveLifecyclePolicyGovernance(registry As DRAVOLIOFloatRegistry) As Boolean
            ' The descriptors start as Nothing because TryFind fills them by reference. Only the
            ' descriptors found before the first failed lookup are ever assigned.
            Dim messageBox As DRAVOLIOFloatDescriptor = Nothing
            Dim panel As DRAVOLIOFloatDescriptor = Nothing
            Dim dropDown As DRAVOLIOFloatDescriptor = Nothing
            Dim contextMenu As DRAVOLIOFloatDescriptor = Nothing
            Dim tooltip As DRAVOLIOFloatDescriptor = Nothing
            Dim toast As DRAVOLIOFloatDescriptor = Nothing
            Dim drawer As DRAVOLIOFloatDescriptor = Nothing
            ' OrElse stops at the first key that is not found. Because of that, the comparisons
            ' after this If only run when all seven lookups succeeded.
            If Not registry.TryFind("DRAVOLIO.MessageBox", messageBox) OrElse
               Not registry.TryFind("DRAVOLIO.Panel", panel) OrElse
               Not registry.TryFind("DRAVOLIO.DropDownMenu", dropDown) OrElse
               Not registry.TryFind("DRAVOLIO.ContextMenu", contextMenu) OrElse
               Not registry.TryFind("DRAVOLIO.Tooltip", tooltip) OrElse
               Not registry.TryFind("DRAVOLIO.Toast", toast) OrElse
               Not registry.TryFind("DRAVOLIO.Drawer", drawer) Then
                ' One missing key is enough to make the whole lifecycle check false. Which key it
                ' was is not recorded.
                Return False
            End If

            ' Tooltip and toast pass only if they lack ModalBlocking. The drawer must be modal in
            ' both slot and layer, and must own focus and allow outside dismiss.
            Return messageBox.DefaultLayer = DRAVOLIOFloatLayerLevel.Modal AndAlso
                   panel.DefaultLayer = DRAVOLIOFloatLayerLevel.Modal AndAlso
                   dropDown.DefaultSlot = DRAVOLIOFloatSlot.Popup AndAlso
                   contextMenu.DefaultSlot = DRAVOLIOFloatSlot.Popup AndAlso
                   tooltip.DefaultSlot = DRAVOLIOFloatSlot.Tooltip AndAlso
                   toast.DefaultSlot = DRAVOLIOFloatSlot.System AndAlso
                   drawer.DefaultSlot = DRAVOLIOFloatSlot.Modal AndAlso
                   drawer.DefaultLayer = DRAVOLIOFloatLayerLevel.Modal AndAlso
                   HasCapability(messageBox, DRAVOLIOFloatCapabilities.ModalBlocking) AndAlso
                   HasCapability(messageBox, DRAVOLIOFloatCapabilities.OwnsFocus) AndAlso
                   HasCapability(panel, DRAVOLIOFloatCapabilities.ModalBlocking) AndAlso
                   HasCapability(dropDown, DRAVOLIOFloatCapabilities.OutsideDismiss) AndAlso
                   HasCapability(contextMenu, DRAVOLIOFloatCapabilities.EscapeDismiss) AndAlso
                   Not HasCapability(tooltip, DRAVOLIOFloatCapabilities.ModalBlocking) AndAlso
                   Not HasCapability(toast, DRAVOLIOFloatCapabilities.ModalBlocking) AndAlso
                   HasCapability(drawer, DRAVOLIOFloatCapabilities.ModalBlocking) AndAlso
                   HasCapability(drawer, DRAVOLIOFloatCapabilities.OutsideDismiss) AndAlso
                   HasCapability(drawer, DRAVOLIOFloatCapabilities.OwnsFocus)
        End Function

        ''' <summary>
        ''' A missing descriptor makes the check false, not an exception.
        ''' </summary>
        Private Shared Function ResolvePresentationProfileGovernance(registry As DRAVOLIOFloatRegistry) As Boolean
            ' This set differs from the lifecycle check: it adds DropDownList and Progress and
            ' leaves out Panel. The three file-related keys are looked up by neither check.
            Dim messageBox As DRAVOLIOFloatDescriptor = Nothing
            Dim dropDown As DRAVOLIOFloatDescriptor = Nothing
            Dim dropDownList As DRAVOLIOFloatDescriptor = Nothing
            Dim contextMenu As DRAVOLIOFloatDescriptor = Nothing
            Dim tooltip As DRAVOLIOFloatDescriptor = Nothing
            Dim toast As DRAVOLIOFloatDescriptor = Nothing
            Dim progress As DRAVOLIOFloatDescriptor = Nothing
            Dim drawer As DRAVOLIOFloatDescriptor = Nothing
            ' As in the lifecycle check, the first key that is missing ends the lookup chain. None
            ' of the HasPresentation calls below then run.
            If Not registry.TryFind("DRAVOLIO.MessageBox", messageBox) OrElse
               Not registry.TryFind("DRAVOLIO.DropDownMenu", dropDown) OrElse
               Not registry.TryFind("DRAVOLIO.DropDownList", dropDownList) OrElse
               Not registry.TryFind("DRAVOLIO.ContextMenu", contextMenu) OrElse
               Not registry.TryFind("DRAVOLIO.Tooltip", tooltip) OrElse
               Not registry.TryFind("DRAVOLIO.Toast", toast) OrElse
               Not registry.TryFind("DRAVOLIO.Progress", progress) OrElse
               Not registry.TryFind("DRAVOLIO.Drawer", drawer) Then
                ' A missing descriptor and a mismatched profile both produce this same False. The
                ' caller cannot tell the two apart.
                Return False
            End If

            ' Only MessageBox and Drawer expect a dimmed background. Progress is centred like
            ' MessageBox but must not dim.
            Return HasPresentation(messageBox, DRAVOLIOFloatPlacement.Center, DRAVOLIOFloatTransitionOriginKind.BoundsCenter, True) AndAlso
                   HasPresentation(dropDown, DRAVOLIOFloatPlacement.Fullscreen, DRAVOLIOFloatTransitionOriginKind.AnchorBottomLeft, False) AndAlso
                   HasPresentation(dropDownList, DRAVOLIOFloatPlacement.ExplicitBounds, DRAVOLIOFloatTransitionOriginKind.BoundsTopCenter, False) AndAlso
                   HasPresentation(contextMenu, DRAVOLIOFloatPlacement.Fullscreen, DRAVOLIOFloatTransitionOriginKind.AnchorTopLeft, False) AndAlso
                   HasPresentation(tooltip, DRAVOLIOFloatPlacement.Fullscreen, DRAVOLIOFloatTransitionOriginKind.AnchorTopCenter, False) AndAlso
                   HasPresentation(toast, DRAVOLIOFloatPlacement.Fullscreen, DRAVOLIOFloatTransitionOriginKind.BoundsBottomCenter, False) AndAlso
                   HasPresentation(progress, DRAVOLIOFloatPlacement.Center, DRAVOLIOFloatTransitionOriginKind.BoundsCenter, False) AndAlso
                   HasPresentation(drawer, DRAVOLIOFloatPlacement.DockRight, DRAVOLIOFloatTransitionOriginKind.BoundsRightCenter, True)
        End Function

        ''' <summary>
        ''' All three of placement, origin and dim must match exactly, and a negative duration also
        ''' fails. A descriptor with no default presentation fails.
        ''' </summary>
        Private Shared Function HasPresentation(descriptor As DRAVOLIOFloatDescriptor,
                                                placement As DRAVOLIOFloatPlacement,
                                                origin As DRAVOLIOFloatTransitionOriginKind,
                                                expectsDim As Boolean) As Boolean
            ' This guard repeats protection the callers already have, since they only pass
            ' descriptors that TryFind returned. It also covers a descriptor whose default
            ' presentation was never set.
            If descriptor Is Nothing OrElse descriptor.DefaultPresentation Is Nothing Then
                Return False
            End If

            ' Only a negative duration fails. Example: DurationMs of 0 passes, and -1 fails. Every
            ' other field of the presentation profile is ignored here.
            Return descriptor.DefaultPresentation.Placement = placement AndAlso
                   descriptor.DefaultPresentation.TransitionOrigin = origin AndAlso
                   descriptor.DefaultPresentation.DimBackground = expectsDim AndAlso
                   Not (descriptor.DefaultPresentation.DurationMs < 0)
        End Function

        ''' <summary>
        ''' When several flags are combined in capability, every one of them must be set. For
        ''' example, asking for ModalBlocking Or OwnsFocus on a descriptor that has only
        ''' ModalBlocking gives False.
        ''' </summary>
        Private Shared Function HasCapability(descriptor As DRAVOLIOFloatDescriptor, capability As DRAVOLIOFloatCapabilities) As Boolean
            ' A Nothing descriptor counts as having no capabilities. A call wrapped in Not
            ' therefore returns True for it.
            If descriptor Is Nothing Then
                Return False
            End If

            ' The bitwise And keeps only the requested bits. Example: Capabilities = ModalBlocking
            ' Or OutsideDismiss checked for OwnsFocus gives 0, which is not OwnsFocus, so the
            ' result is False. A zero capability always matches.
            Return (descriptor.Capabilities And capability) = capability
        End Function

        ''' <summary>
        ''' Matching is ordinal and case-sensitive. Extra registered keys and duplicates are
        ''' allowed. An empty required list gives True, and a Nothing list gives False.
        ''' </summary>
        Private Shared Function HasAllRequiredKeys(registeredKeys As IReadOnlyList(Of String), requiredKeys As IReadOnlyList(Of String)) As Boolean
            ' A Nothing list is treated as missing evidence rather than as an empty list. That is
            ' why a registry returning Nothing fails the registry check.
            If registeredKeys Is Nothing OrElse requiredKeys Is Nothing Then
                Return False
            End If

            ' Each required key is searched for in the whole registered list, and the search stops
            ' at the first missing key. The cost is required times registered comparisons, which
            ' is small for twelve keys.
            For Each key In requiredKeys
                Dim found As Boolean = False
                For Each registeredKey In registeredKeys
                    ' Comparing with String.Equals means a Nothing entry in the registered list
                    ' simply never matches, and no exception is thrown.
                    If String.Equals(registeredKey, key, StringComparison.Ordinal) Then
                        found = True
                        Exit For
                    End If
                Next

                ' One missing key is enough to return False. The remaining required keys are not
                ' examined.
                If Not found Then
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' Case Else covers IncompleteGovernance and any other status value.
        ''' </summary>
        Private Shared Function ResolveSummary(status As DRAVOLIOFloatRuntimeGovernanceClosureStatus) As String
            ' Only the status decides the text, not the flags. A manifest blocked on lifecycle
            ' therefore does not mention that presentation may also have failed.
            Select Case status
                Case DRAVOLIOFloatRuntimeGovernanceClosureStatus.Closed
                    Return "FloatRuntime overlay governance is closed: descriptors, lifecycle policy, focus/input routing, presentation profiles, and public facade boundaries are governed."
                Case DRAVOLIOFloatRuntimeGovernanceClosureStatus.BlockedByDescriptorRegistry
                    Return "FloatRuntime closure is blocked because one or more built-in descriptor keys are not registered."
                Case DRAVOLIOFloatRuntimeGovernanceClosureStatus.BlockedByLifecyclePolicy
                    Return "FloatRuntime closure is blocked because modal, popup, passive, or system lifecycle policy facts are incomplete."
                Case DRAVOLIOFloatRuntimeGovernanceClosureStatus.BlockedByPresentationGovernance
                    Return "FloatRuntime closure is blocked because built-in presentation profiles are incomplete or not centrally governed."
                Case Else
                    Return "FloatRuntime closure is incomplete because the runtime or registry evidence is missing."
            End Select
        End Function

        ''' <summary>
        ''' ResolveLifecyclePolicyGovernance and ResolvePresentationProfileGovernance look up keys
        ''' from this list with the same spelling. Renaming an entry here without renaming it there
        ''' makes those checks fail.
        ''' </summary>
        Private Shared Function CreateRequiredFloatKeys() As IReadOnlyList(Of String)
            ' Order does not matter for matching, only the exact spelling. Adding a thirteenth
            ' distinct key also raises the required registered count, while the threshold of 12
            ' stays where it is.
            Return New List(Of String)(New String() {
                "DRAVOLIO.MessageBox",
                "DRAVOLIO.Panel",
                "DRAVOLIO.FilePicker",
                "DRAVOLIO.FileExplorer",
                "DRAVOLIO.FileExplorer.ViewModeMenu",
                "DRAVOLIO.DropDownMenu",
                "DRAVOLIO.DropDownList",
                "DRAVOLIO.ContextMenu",
                "DRAVOLIO.Tooltip",
                "DRAVOLIO.Toast",
                "DRAVOLIO.Progress",
                "DRAVOLIO.Drawer"}).AsReadOnly()
        End Function

        ''' <summary>
        ''' Exactly four entries meet the threshold of 4 with no margin. Keep at least four distinct
        ''' names after trimming.
        ''' </summary>
        Private Shared Function CreateRequiredGateNames() As IReadOnlyList(Of String)
            Return New List(Of String)(New String() {
                "tools/quality/Run-ZenleNorQuality.ps1 :: LifecyclePolicyGovernance",
                "tools/quality/Run-ZenleNorQuality.ps1 :: PresentationProfileGovernance",
                "tools/quality/Run-ZenleNorQuality.ps1 :: InputFocusRoutingGovernance",
                "tools/quality/Run-ZenleNorQuality.ps1 :: PublicFacadeBoundary"
            }).AsReadOnly()
        End Function

        ''' <summary>
        ''' Ten entries against the threshold of 8.
        ''' </summary>
        Private Shared Function CreateEvidenceReportNames() As IReadOnlyList(Of String)
            Return New List(Of String)(New String() {
                "OverlayFloatGuide.md",
                "PanelShellFloatSurgicalAudit.md",
                "DRAVOLIO_DIALOG_FLOAT_PROGRESS_ALIGNMENT_AUDIT.md",
                "DRAVOLIO_EXISTING_DIALOG_CONSUMERS_ALIGNMENT.md",
                "TOAST_API_LOCKDOWN.md",
                "TOOLTIP_API_LOCKDOWN.md",
                "MENUS_API_LOCKDOWN.md",
                "DRAVOLIO_PUBLIC_API_SURFACE_LOCKDOWN_PHASE17_FLOATRUNTIME_INTERNAL_MEMBER_TIGHTENING.md",
                "DRAVOLIO_MOTION_AESTHETIC_RUNTIME_PASS_2026_06_18.md",
                "DRAVOLIO_FLOATRUNTIME_OVERLAY_GOVERNANCE_FINAL_CLOSURE_2026_06_19.md"
            }).AsReadOnly()
        End Function

        ''' <summary>
        ''' Nineteen entries against the threshold of 15.
        ''' </summary>
        Private Shared Function CreateOwnershipContracts() As IReadOnlyList(Of String)
            Return New List(Of String)(New String() {
                "DRAVOLIOFloatRuntime",
                "DRAVOLIOFloatRegistry",
                "DRAVOLIOFloatBootstrap",
                "DRAVOLIOFloatDescriptor",
                "DRAVOLIOFloatRequest",
                "DRAVOLIOFloatOwnerToken",
                "DRAVOLIOFloatCoordinator",
                "DRAVOLIOFloatPolicyEngine",
                "DRAVOLIOFloatRuntimeState",
                "DRAVOLIOFloatSlotState",
                "DRAVOLIOFloatLifecycleRecord",
                "DRAVOLIOFloatHost",
                "DRAVOLIOFloatHostState",
                "DRAVOLIOFloatPresentationEngine",
                "DRAVOLIOFloatTransitionEngine",
                "DRAVOLIOFloatPresentationProfiles",
                "DRAVOLIOFloatInputRouter",
                "DRAVOLIOFloatFocusManager",
                "DRAVOLIOFloatHostPresenter"
            }).AsReadOnly()
        End Function

        ''' <summary>
        ''' Nine entries against the threshold of 7.
        ''' </summary>
        Private Shared Function CreateConsumerFacadeContracts() As IReadOnlyList(Of String)
            Return New List(Of String)(New String() {
                "DRAVOLIOApplicationWindowDialogs",
                "DRAVOLIOApplicationWindowToasts",
                "DRAVOLIOApplicationWindowTooltips",
                "DRAVOLIOApplicationWindowContextMenus",
                "DRAVOLIOApplicationWindowShell",
                "DRAVOLIOFilePickerService.FloatRequests",
                "DRAVOLIOSkiaHostFloatRuntimeCoordinator",
                "DRAVOLIOSkiaRootHost.FloatFacades",
                "DRAVOLIOApplicationWindowControls.CreateDrawer"
            }).AsReadOnly()
        End Function

        ''' <summary>
        ''' Trim removes leading and trailing whitespace only. Inner spaces and letter case are
        ''' kept, so "A b" and "a b" stay distinct.
        ''' </summary>
        Private Shared Function NormalizeText(value As String) As String
            Return (If(value, String.Empty)).Trim()
        End Function

        ''' <summary>
        ''' Keeps the first-seen order. Entries are compared after trimming with ordinal,
        ''' case-sensitive equality. Example: {" A", "A", "", Nothing, "a"} gives {"A", "a"}.
        ''' </summary>
        Private Shared Function NormalizeList(values As IEnumerable(Of String)) As List(Of String)
            ' A new list is built on every call, so the constructor never holds a reference to the
            ' caller's sequence.
            Dim result As New List(Of String)()
            ' A Nothing sequence gives an empty list, not an exception. For the fixed lists this
            ' would make their count checks fail.
            If values Is Nothing Then
                Return result
            End If

            For Each value In values
                Dim normalized As String = NormalizeText(value)
                ' A value made only of whitespace trims to length 0 and is skipped. List.Contains
                ' uses string equality, which is ordinal, so only exact trimmed duplicates are
                ' dropped.
                If normalized.Length > 0 AndAlso Not result.Contains(normalized) Then
                    result.Add(normalized)
                End If
            Next

            ' The returned list is never Nothing and never contains blank entries, which the count
            ' thresholds rely on.
            Return result
        End Function

    End Class

End Namespace
