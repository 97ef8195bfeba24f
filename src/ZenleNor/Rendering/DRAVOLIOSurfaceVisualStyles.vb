' Describes the surface kinds that share the visual-style path and resolves string style keys to
' registered surface visual styles. The consumer catalog is a set of shared functions that each
' return a fresh array of consumer kinds, and its membership checks, counts and defaults are all
' computed from those arrays on every call. A gateway entry checks its own trimmed text fields and
' its consumer kind against the catalog to decide whether it counts as a public surface material
' gateway. The style registry builds a case-insensitive dictionary once, when the type is first
' used. Resolve turns an empty, whitespace or "auto" key into the platform dialog frame id and
' falls back to that same style when a key is unknown.
Imports System.ComponentModel

Namespace ZenleNor.Rendering
    ''' <summary>
    ''' Internal surface material consumer category for a public DRAVOLIO surface gateway.
    ''' This is catalog metadata only. It does not change rendering behavior.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPublicSurfaceMaterialGatewayEntry

        ''' <summary>
        ''' Every field is assigned only in the constructor. The string fields are trimmed there and
        ''' are never Nothing, so callers can read Length on them directly.
        ''' </summary>
        Private _OwnerTypeName As String
        Private _MemberName As String
        Private _MemberKind As String
        Private _PublicSignature As String
        Private _ConsumerKind As DRAVOLIOSurfaceTreatmentConsumerKind
        Private _PreservesAutoDefaultPath As Boolean
        Private _UsesStringMaterialKey As Boolean
        Private _HasCurrentRenderVerificationProof As Boolean
        Private _Notes As String

        Friend ReadOnly Property OwnerTypeName As String
            Get
                Return _OwnerTypeName
            End Get
        End Property

        Friend ReadOnly Property MemberName As String
            Get
                Return _MemberName
            End Get
        End Property

        Friend ReadOnly Property MemberKind As String
            Get
                Return _MemberKind
            End Get
        End Property

        Friend ReadOnly Property PublicSignature As String
            Get
                Return _PublicSignature
            End Get
        End Property

        Friend ReadOnly Property ConsumerKind As DRAVOLIOSurfaceTreatmentConsumerKind
            Get
                Return _ConsumerKind
            End Get
        End Property

        Friend ReadOnly Property PreservesAutoDefaultPath As Boolean
            Get
                Return _PreservesAutoDefaultPath
            End Get
        End Property

        Friend ReadOnly Property UsesStringMaterialKey As Boolean
            Get
                Return _UsesStringMaterialKey
            End Get
        End Property

        Friend ReadOnly Property HasCurrentRenderVerificationProof As Boolean
            Get
                Return _HasCurrentRenderVerificationProof
            End Get
        End Property

        Friend ReadOnly Property Notes As String
            Get
                Return _Notes
            End Get
        End Property

        Friend Sub New(ownerTypeName As String,
                       memberName As String,
                       memberKind As String,
                       publicSignature As String,
                       consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                       preservesAutoDefaultPath As Boolean,
                       usesStringMaterialKey As Boolean,
                       hasCurrentRenderVerificationProof As Boolean,
                       notes As String)
            ' Normalize maps Nothing to an empty string before trimming. That is why
            ' IsPublicSurfaceGateway can test Length without null checks, and why a blank argument
            ' becomes an empty field that fails that test.
            _OwnerTypeName = Normalize(ownerTypeName)
            _MemberName = Normalize(memberName)
            _MemberKind = Normalize(memberKind)
            _PublicSignature = Normalize(publicSignature)
            _ConsumerKind = consumerKind
            _PreservesAutoDefaultPath = preservesAutoDefaultPath
            _UsesStringMaterialKey = usesStringMaterialKey
            _HasCurrentRenderVerificationProof = hasCurrentRenderVerificationProof
            _Notes = Normalize(notes)
        End Sub

        ''' <summary>
        ''' All eight conditions must hold. PanelShellSurface fails here because it is a runtime
        ''' visual consumer but not a public gateway. FloatingOverlaySurface fails because it is in
        ''' neither list. HasCurrentRenderVerificationProof and Notes play no part in the result.
        ''' </summary>
        Friend ReadOnly Property IsPublicSurfaceMaterialGateway As Boolean
            Get
                Return OwnerTypeName.Length > 0 AndAlso
                       MemberName.Length > 0 AndAlso
                       MemberKind.Length > 0 AndAlso
                       PublicSignature.Length > 0 AndAlso
                       DRAVOLIOSurfaceTreatmentConsumerCatalog.IsRuntimeSurfaceVisualConsumer(ConsumerKind) AndAlso
                       DRAVOLIOSurfaceTreatmentConsumerCatalog.IsPublicSurfaceGateway(ConsumerKind) AndAlso
                       PreservesAutoDefaultPath AndAlso
                       UsesStringMaterialKey
            End Get
        End Property

        ''' <summary>
        ''' Both inputs are trimmed the same way as the stored values and then compared ordinally
        ''' and case-sensitively. For example, " Foo " matches a stored "Foo" but "foo" does not. A
        ''' Nothing argument matches a field that was built from Nothing or whitespace.
        ''' </summary>
        Friend Function Matches(ownerTypeName As String, memberName As String) As Boolean
            Return String.Equals(Me.OwnerTypeName, Normalize(ownerTypeName), StringComparison.Ordinal) AndAlso
                   String.Equals(Me.MemberName, Normalize(memberName), StringComparison.Ordinal)
        End Function

        ''' <summary>
        ''' Shared by the constructor and Matches, so stored values and lookup arguments are always
        ''' trimmed the same way.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class

    ''' <summary>
    ''' Internal catalog of surface-treatment consumers. This does not change the
    ''' current rendering path; it defines which semantic consumers already share
    ''' the visual-style/pipeline path and which areas are intentionally left to
    ''' existing component-specific renderers.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentConsumerCatalog

        ''' <summary>
        ''' The private constructor prevents instances, because every member is shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' This returns True for the ten ownership kinds plus FloatingOverlaySurface, which is
        ''' listed in no array and is only accepted by this explicit check. None is never a
        ''' treatment consumer.
        ''' </summary>
        Friend Shared Function IsSurfaceTreatmentConsumer(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            Return Contains(CurrentOwnershipConsumers(), consumerKind) OrElse
                   consumerKind = DRAVOLIOSurfaceTreatmentConsumerKind.FloatingOverlaySurface
        End Function

        Friend Shared Function IsLowRiskRuntimeAlignedConsumer(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            Return Contains(LowRiskRuntimeAlignedConsumers(), consumerKind)
        End Function

        Friend Shared Function IsRuntimeSurfaceVisualConsumer(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            Return Contains(RuntimeSurfaceVisualConsumers(), consumerKind)
        End Function

        ''' <summary>
        ''' A new array is built on every call, so a caller that changes the returned array does not
        ''' change the catalog. The counts below rebuild the array each time they are read.
        ''' </summary>
        Friend Shared Function CurrentOwnershipConsumers() As DRAVOLIOSurfaceTreatmentConsumerKind()
            Return New DRAVOLIOSurfaceTreatmentConsumerKind() {
                DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface
            }
        End Function

        ''' <summary>
        ''' CurrentVisualCaptureConsumers and FrameRuntimeProofConsumers both delegate to
        ''' LowRiskRuntimeAlignedConsumers. Editing that one list changes all three lists, their
        ''' three counts, and ExpectedFrameRuntimeProofPlanCount.
        ''' </summary>
        Friend Shared Function CurrentVisualCaptureConsumers() As DRAVOLIOSurfaceTreatmentConsumerKind()
            Return LowRiskRuntimeAlignedConsumers()
        End Function

        ''' <summary>
        ''' These three kinds are a subset of both the ownership list and the runtime visual list,
        ''' so each of them also passes IsSurfaceTreatmentConsumer and
        ''' IsRuntimeSurfaceVisualConsumer.
        ''' </summary>
        Friend Shared Function LowRiskRuntimeAlignedConsumers() As DRAVOLIOSurfaceTreatmentConsumerKind()
            Return New DRAVOLIOSurfaceTreatmentConsumerKind() {
                DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface
            }
        End Function

        ''' <summary>
        ''' This has the same ten members as CurrentOwnershipConsumers but in a different order.
        ''' Membership checks ignore the order; only callers that iterate the array see it.
        ''' </summary>
        Friend Shared Function RuntimeSurfaceVisualConsumers() As DRAVOLIOSurfaceTreatmentConsumerKind()
            Return New DRAVOLIOSurfaceTreatmentConsumerKind() {
                DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface,
                DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface
            }
        End Function

        ''' <summary>
        ''' This shares the low-risk list, so FrameRuntimeProofConsumerCount is currently 3.
        ''' </summary>
        Friend Shared Function FrameRuntimeProofConsumers() As DRAVOLIOSurfaceTreatmentConsumerKind()
            Return LowRiskRuntimeAlignedConsumers()
        End Function

        ''' <summary>
        ''' With the lists as written, the counts are 10 for ownership, 3 for visual capture, 3 for
        ''' low risk, 10 for runtime visual and 3 for frame proof.
        ''' </summary>
        Friend Shared ReadOnly Property CurrentOwnershipConsumerCount As Integer
            Get
                Return CurrentOwnershipConsumers().Length
            End Get
        End Property

        Friend Shared ReadOnly Property CurrentVisualCaptureConsumerCount As Integer
            Get
                Return CurrentVisualCaptureConsumers().Length
            End Get
        End Property

        Friend Shared ReadOnly Property LowRiskRuntimeAlignedConsumerCount As Integer
            Get
                Return LowRiskRuntimeAlignedConsumers().Length
            End Get
        End Property

        Friend Shared ReadOnly Property RuntimeSurfaceVisualConsumerCount As Integer
            Get
                Return RuntimeSurfaceVisualConsumers().Length
            End Get
        End Property

        Friend Shared ReadOnly Property FrameRuntimeProofConsumerCount As Integer
            Get
                Return FrameRuntimeProofConsumers().Length
            End Get
        End Property

        ''' <summary>
        ''' A negative profile count is clamped to zero before multiplying. For example, 4 profiles
        ''' gives 3 * 4 = 12 plans, and -2 profiles gives 0.
        ''' </summary>
        Friend Shared Function ExpectedFrameRuntimeProofPlanCount(materialProfileCount As Integer) As Integer
            If materialProfileCount < 0 Then materialProfileCount = 0
            Return FrameRuntimeProofConsumerCount * materialProfileCount
        End Function

        ''' <summary>
        ''' Only ApplicationChromeSurface gets Level4. Every other kind gets Level3, including kinds
        ''' outside the low-risk list and None.
        ''' </summary>
        Friend Shared Function DefaultLowRiskRuntimeFrameStrength(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As DRAVOLIOSurfaceFrameStrength
            Select Case consumerKind
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface
                    Return DRAVOLIOSurfaceFrameStrength.Level4
                Case Else
                    Return DRAVOLIOSurfaceFrameStrength.Level3
            End Select
        End Function

        ''' <summary>
        ''' This returns Level3 for every consumer kind; the argument is not consulted.
        ''' </summary>
        Friend Shared Function DefaultCurrentVisualCaptureFrameStrength(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As DRAVOLIOSurfaceFrameStrength
            Return DRAVOLIOSurfaceFrameStrength.Level3
        End Function

        ''' <summary>
        ''' The labels are for display only and are not used as keys anywhere in the catalog. None,
        ''' and any value without a case, yields "Unknown surface".
        ''' </summary>
        Friend Shared Function ConsumerDisplayName(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As String
            Select Case consumerKind
                Case DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface
                    Return "Application background / form surface"
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface
                    Return "Application chrome / ready form shell"
                Case DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface
                    Return "PanelShell / dialog surfaces"
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface
                    Return "Progress container surface"
                Case DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface
                    Return "Card / application region background surfaces"
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface
                    Return "Toast panel surface"
                Case DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface
                    Return "Tooltip surface"
                Case DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface
                    Return "TopBar chrome surface"
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface
                    Return "Toolbar strip surface"
                Case DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface
                    Return "GroupBox container surface"
                Case DRAVOLIOSurfaceTreatmentConsumerKind.FloatingOverlaySurface
                    Return "Floating overlay surface"
                Case Else
                    Return "Unknown surface"
            End Select
        End Function

        ''' <summary>
        ''' Nine kinds are gateways. PanelShellSurface, FloatingOverlaySurface and None fall through
        ''' to False, even though PanelShellSurface is an ownership consumer.
        ''' </summary>
        Friend Shared Function IsPublicSurfaceGateway(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            Select Case consumerKind
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface,
                     DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                     DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface,
                     DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface,
                     DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface,
                     DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface,
                     DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface,
                     DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface,
                     DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface
                    Return True
            End Select

            Return False
        End Function

        ''' <summary>
        ''' This is True for None and for every kind accepted by IsSurfaceTreatmentConsumer. A value
        ''' outside both is reported as not excluding interactive controls.
        ''' </summary>
        Friend Shared Function ExcludesInteractiveControlConsumer(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            Return consumerKind = DRAVOLIOSurfaceTreatmentConsumerKind.None OrElse
                   IsSurfaceTreatmentConsumer(consumerKind)
        End Function

        ''' <summary>
        ''' Six fixed descriptive labels, returned in a new array on each call. Nothing in the
        ''' catalog matches these labels against consumer kinds.
        ''' </summary>
        Friend Shared Function ExcludedInteractiveControlNames() As String()
            Return New String() {
                "Button/action state overlays",
                "Input/text editing state overlays",
                "ComboBox/dropdown item interaction",
                "List rows and item internals",
                "Tile items",
                "DataGrid internals"
            }
        End Function

        ''' <summary>
        ''' This compares the length of the fixed list above against 6, so it follows the number of
        ''' labels in ExcludedInteractiveControlNames.
        ''' </summary>
        Friend Shared ReadOnly Property InteractiveControlsAreOutOfScope As Boolean
            Get
                Return ExcludedInteractiveControlNames().Length >= 6
            End Get
        End Property

        ''' <summary>
        ''' A linear scan over a list of at most ten kinds. A Nothing array is treated as empty and
        ''' yields False.
        ''' </summary>
        Private Shared Function Contains(consumers As DRAVOLIOSurfaceTreatmentConsumerKind(), consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            If consumers Is Nothing Then Return False

            For Each consumer In consumers
                If consumer = consumerKind Then Return True
            Next

            Return False
        End Function

    End Class

    ''' <summary>
    ''' An immutable set of three flags. The values are fixed in the constructor and exposed only
    ''' through read-only properties.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceVisualStyleFeatures

        ''' <summary>
        ''' Platform chooses this material. The style-backed default is intentionally
        ''' minimal, currently listing the frame/material path for rectangular platform
        ''' dialog surfaces.
        ''' </summary>
        Friend Shared ReadOnly PlatformDialogFrame As New DRAVOLIOSurfaceVisualStyleFeatures(
            usesSurfaceMaterial:=True,
            usesSurfaceFrame:=True,
            usesSurfaceChrome:=True)

        ''' <summary>
        ''' This and the other two backing fields are written only by the constructor.
        ''' </summary>
        Private _UsesSurfaceMaterial As Boolean

        Friend ReadOnly Property UsesSurfaceMaterial As Boolean
            Get
                Return _UsesSurfaceMaterial
            End Get
        End Property

        Private _UsesSurfaceFrame As Boolean

        Friend ReadOnly Property UsesSurfaceFrame As Boolean
            Get
                Return _UsesSurfaceFrame
            End Get
        End Property

        Private _UsesSurfaceChrome As Boolean

        Friend ReadOnly Property UsesSurfaceChrome As Boolean
            Get
                Return _UsesSurfaceChrome
            End Get
        End Property

        ''' <summary>
        ''' This stores the three flags exactly as given. The shared PlatformDialogFrame instance
        ''' passes True for all three.
        ''' </summary>
        Friend Sub New(usesSurfaceMaterial As Boolean,
                      usesSurfaceFrame As Boolean,
                      usesSurfaceChrome As Boolean)
            _UsesSurfaceMaterial = usesSurfaceMaterial
            _UsesSurfaceFrame = usesSurfaceFrame
            _UsesSurfaceChrome = usesSurfaceChrome
        End Sub

    End Class

    ''' <summary>
    ''' Internal identifier catalog for resolved DRAVOLIO surface visual styles.
    ''' Keep these ids semantic and short.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOSurfaceVisualStyleIds

        ''' <summary>
        ''' Auto is a sentinel key and never a dictionary key. Resolve replaces it with
        ''' PlatformDialogFrame before the lookup, and NormalizeKey also produces it for blank
        ''' input.
        ''' </summary>
        Friend Const Auto As String = "auto"

        ''' <summary>
        ''' The platform-selected dialog/file picker frame material.
        ''' </summary>
        Friend Const PlatformDialogFrame As String = "platform.dialog-frame"

        ''' <summary>
        ''' The private constructor keeps this a constants-only class.
        ''' </summary>
        Private Sub New()
        End Sub

    End Class

    ''' <summary>
    ''' Internal lookup table for resolved surface visual styles. Style construction
    ''' stays here so ThemeManager and component rendering can share one semantic
    ''' source of truth.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceVisualStyleRegistry

        ''' <summary>
        ''' This is built once when the type is first used and is not changed by any shown member
        ''' afterward. All reads go through Resolve and RegisteredStyles.
        ''' </summary>
        Private Shared ReadOnly _styles As Dictionary(Of String, DRAVOLIOSurfaceVisualStyle) = CreateDefaultStyles()

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Resolves styleKey to a known id. Unknown, empty, or "auto" keys fall back
        ''' to PlatformDialogFrame, which keeps the current default rendering behavior.
        ''' </summary>
        Friend Shared Function Resolve(styleKey As String) As DRAVOLIOSurfaceVisualStyle
            ' Nothing, empty and whitespace keys all become "auto" here. Other keys are only
            ' trimmed.
            Dim normalized As String = NormalizeKey(styleKey)
            ' The check ignores case, so "AUTO" or " Auto " also maps to the platform dialog frame
            ' id.
            If String.Equals(normalized, DRAVOLIOSurfaceVisualStyleIds.Auto, StringComparison.OrdinalIgnoreCase) Then
                normalized = DRAVOLIOSurfaceVisualStyleIds.PlatformDialogFrame
            End If

            ' The dictionary uses an ordinal ignore-case comparer, so "Platform.Dialog-Frame"
            ' finds the same entry as "platform.dialog-frame".
            Dim style As DRAVOLIOSurfaceVisualStyle = Nothing
            If _styles.TryGetValue(normalized, style) Then Return style
            ' Any unknown key lands here. This indexer throws KeyNotFoundException if the entry is
            ' absent, so CreateDefaultStyles must keep registering the PlatformDialogFrame id for
            ' Resolve to keep working.
            Return _styles(DRAVOLIOSurfaceVisualStyleIds.PlatformDialogFrame)
        End Function

        ''' <summary>
        ''' This copies the dictionary values into a new array and skips Nothing entries, so callers
        ''' cannot change the registry through the result. The order follows dictionary enumeration.
        ''' </summary>
        Friend Shared Function RegisteredStyles() As DRAVOLIOSurfaceVisualStyle()
            Dim styles As New List(Of DRAVOLIOSurfaceVisualStyle)

            For Each style As DRAVOLIOSurfaceVisualStyle In _styles.Values
                If style IsNot Nothing Then styles.Add(style)
            Next

            Return styles.ToArray()
        End Function

        ''' <summary>
        ''' Roles are folded into fewer families: Dialog and FilePicker share PanelShell, Control
        ''' maps to Card, ApplicationChrome maps to TopBar, and Popup maps to Fenster. Any unlisted
        ''' role gets Generic.
        ''' </summary>
        Friend Shared Function ResolveArchitectureSurfaceFamily(surfaceRole As DRAVOLIOSurfaceRole) As ZenleNor.Values.CommonEnums.SurfaceFamily
            Select Case surfaceRole
                Case DRAVOLIOSurfaceRole.PanelShell, DRAVOLIOSurfaceRole.Dialog, DRAVOLIOSurfaceRole.FilePicker
                    Return ZenleNor.Values.CommonEnums.SurfaceFamily.PanelShell
                Case DRAVOLIOSurfaceRole.Toast
                    Return ZenleNor.Values.CommonEnums.SurfaceFamily.Toast
                Case DRAVOLIOSurfaceRole.DropDown
                    Return ZenleNor.Values.CommonEnums.SurfaceFamily.DropDown
                Case DRAVOLIOSurfaceRole.Popup
                    Return ZenleNor.Values.CommonEnums.SurfaceFamily.Fenster
                Case DRAVOLIOSurfaceRole.Card
                    Return ZenleNor.Values.CommonEnums.SurfaceFamily.Card
                Case DRAVOLIOSurfaceRole.ApplicationChrome
                    Return ZenleNor.Values.CommonEnums.SurfaceFamily.TopBar
                Case DRAVOLIOSurfaceRole.Control
                    Return ZenleNor.Values.CommonEnums.SurfaceFamily.Card
                Case Else
                    Return ZenleNor.Values.CommonEnums.SurfaceFamily.Generic
            End Select
        End Function

        ''' <summary>
        ''' The ignore-case comparer is what makes lookups in Resolve case-insensitive. Without it,
        ''' "AUTO" would still map correctly, but a differently cased id would fall back to the
        ''' default.
        ''' </summary>
        Private Shared Function CreateDefaultStyles() As Dictionary(Of String, DRAVOLIOSurfaceVisualStyle)
            Dim result As New Dictionary(Of String, DRAVOLIOSurfaceVisualStyle)(StringComparer.OrdinalIgnoreCase)

            ' Only one style is registered: the platform dialog frame id with the PanelShell role
            ' and the shared feature set that has all three flags on. Resolve therefore returns
            ' this instance for every key.
            Add(result, New DRAVOLIOSurfaceVisualStyle(
                DRAVOLIOSurfaceVisualStyleIds.PlatformDialogFrame,
                "surface.material.platform-default",
                "platform.default",
                "platform.default",
                DRAVOLIOSurfaceRole.PanelShell,
                DRAVOLIOSurfaceVisualStyleFeatures.PlatformDialogFrame))

            Return result
        End Function

        ''' <summary>
        ''' Nothing targets and Nothing styles are ignored. Because the indexer assigns rather than
        ''' calling Dictionary.Add, a duplicate id replaces the earlier style instead of throwing,
        ''' so the last registration wins.
        ''' </summary>
        Private Shared Sub Add(target As Dictionary(Of String, DRAVOLIOSurfaceVisualStyle), style As DRAVOLIOSurfaceVisualStyle)
            If target Is Nothing OrElse style Is Nothing Then Return
            target(style.Id) = style
        End Sub

        ''' <summary>
        ''' Mapping blank input to "auto" lets Resolve treat a missing key and an explicit "auto"
        ''' the same way.
        ''' </summary>
        Private Shared Function NormalizeKey(value As String) As String
            Dim result As String = If(value, String.Empty).Trim()
            If result.Length = 0 Then Return DRAVOLIOSurfaceVisualStyleIds.Auto
            Return result
        End Function

    End Class

End Namespace
