' Records the fixed set of public members through which callers may choose a surface material, and
' checks that set against an expected shape. CreateCurrent builds the entries with CreateEntries
' and the Entry helper. The constructor passes them through NormalizeEntries into a read-only list
' and stores the four flags and trimmed notes as given. HasLimitedPublicSurfaceMaterialGateways
' folds the entry count, per-entry readiness, all four flags and the
' ContainsRequiredGatewayMembers name check into one verdict. HasRenderVerificationCatchUpDebt
' separately reports any entry that lacks current render-verification proof. The entry list, the
' required-name list and ExpectedGatewayMemberCount must be kept in step, or the verdict turns
' False.
Option Strict On
Option Explicit On

Namespace ZenleNor.Rendering

''' <summary>
''' Every field is assigned only in the constructor and exposed through read-only properties, so an
''' instance does not change after it is built.
''' </summary>
Friend NotInheritable Class DRAVOLIOPublicSurfaceMaterialGatewayManifest

    ''' <summary>
    ''' Holds only non-null entries, in the order supplied, behind a ReadOnlyCollection so callers
    ''' of Entries cannot add or remove items.
    ''' </summary>
    Private ReadOnly _entries As IReadOnlyList(Of DRAVOLIOPublicSurfaceMaterialGatewayEntry)

    ''' <summary>
    ''' Each of the four flags must be True for HasLimitedPublicSurfaceMaterialGateways to hold;
    ''' none of them is checked against the entries.
    ''' </summary>
    Private _HasNoPublicRegistry As Boolean

    Private _HasNoPublicRenderer As Boolean

    Private _HasNoPublicFramePainter As Boolean

    Private _HasNoPublicProofApi As Boolean

    Private _Notes As String

    Friend Sub New(entries As IEnumerable(Of DRAVOLIOPublicSurfaceMaterialGatewayEntry),
                   hasNoPublicRegistry As Boolean,
                   hasNoPublicRenderer As Boolean,
                   hasNoPublicFramePainter As Boolean,
                   hasNoPublicProofApi As Boolean,
                   notes As String)
        ' Null items are dropped before wrapping, so an input of 25 items of which 2 are Nothing
        ' yields 23 entries. A Nothing sequence yields an empty manifest rather than an exception.
        _entries = New System.Collections.ObjectModel.ReadOnlyCollection(Of DRAVOLIOPublicSurfaceMaterialGatewayEntry)(
            NormalizeEntries(entries))
        _HasNoPublicRegistry = hasNoPublicRegistry
        _HasNoPublicRenderer = hasNoPublicRenderer
        _HasNoPublicFramePainter = hasNoPublicFramePainter
        _HasNoPublicProofApi = hasNoPublicProofApi
        ' Nothing becomes an empty string and surrounding whitespace is removed, so Notes is never
        ' Nothing.
        _Notes = If(notes, String.Empty).Trim()
    End Sub

    Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIOPublicSurfaceMaterialGatewayEntry)
        Get
            Return _entries
        End Get
    End Property

    Friend ReadOnly Property HasNoPublicRegistry As Boolean
        Get
            Return _HasNoPublicRegistry
        End Get
    End Property

    Friend ReadOnly Property HasNoPublicRenderer As Boolean
        Get
            Return _HasNoPublicRenderer
        End Get
    End Property

    Friend ReadOnly Property HasNoPublicFramePainter As Boolean
        Get
            Return _HasNoPublicFramePainter
        End Get
    End Property

    Friend ReadOnly Property HasNoPublicProofApi As Boolean
        Get
            Return _HasNoPublicProofApi
        End Get
    End Property

    Friend ReadOnly Property Notes As String
        Get
            Return _Notes
        End Get
    End Property

    Friend ReadOnly Property EntryCount As Integer
        Get
            ' Counts entries after normalization, so Nothing items passed to the constructor are
            ' never included.
            Return Entries.Count
        End Get
    End Property

    Friend ReadOnly Property ReadyGatewayCount As Integer
        Get
            Dim count As Integer = 0
            For Each gatewayEntry As DRAVOLIOPublicSurfaceMaterialGatewayEntry In Entries
                ' An entry counts as ready only when its own IsPublicSurfaceMaterialGateway is
                ' True; the manifest does not decide readiness itself.
                If gatewayEntry IsNot Nothing AndAlso gatewayEntry.IsPublicSurfaceMaterialGateway Then count += 1
            Next
            Return count
        End Get
    End Property

    Friend ReadOnly Property HasLimitedPublicSurfaceMaterialGateways As Boolean
        Get
            ' The AndAlso chain is evaluated left to right and stops at the first failure. With 22
            ' entries the count test fails and nothing else runs. With 23 entries of which one is
            ' not ready, 22 does not equal 23 and the result is False. The final name check
            ' catches 23 ready entries that are the wrong members, such as a duplicate standing in
            ' for a required one.
            Return EntryCount = ExpectedGatewayMemberCount AndAlso
                   ReadyGatewayCount = EntryCount AndAlso
                   HasNoPublicRegistry AndAlso
                   HasNoPublicRenderer AndAlso
                   HasNoPublicFramePainter AndAlso
                   HasNoPublicProofApi AndAlso
                   ContainsRequiredGatewayMembers()
        End Get
    End Property

    Friend ReadOnly Property HasRenderVerificationCatchUpDebt As Boolean
        Get
            ' Returns True at the first entry without current proof, and an empty manifest reports
            ' no debt. This is independent of HasLimitedPublicSurfaceMaterialGateways, so a
            ' complete manifest can still carry debt. CreateCurrent passes True for every entry,
            ' so it reports False.
            For Each gatewayEntry As DRAVOLIOPublicSurfaceMaterialGatewayEntry In Entries
                If gatewayEntry IsNot Nothing AndAlso Not gatewayEntry.HasCurrentRenderVerificationProof Then Return True
            Next
            Return False
        End Get
    End Property

    Friend Shared ReadOnly Property ExpectedGatewayMemberCount As Integer
        Get
            ' Must equal both the number of entries CreateEntries builds and the number of names
            ' ContainsRequiredGatewayMembers checks: 23 in each.
            Return 23
        End Get
    End Property

    Friend Function ContainsGateway(ownerTypeName As String, memberName As String) As Boolean
        ' Linear scan that returns at the first hit. How names are compared (case, whitespace) is
        ' decided by the entry's Matches method. An empty manifest always returns False.
        For Each gatewayEntry As DRAVOLIOPublicSurfaceMaterialGatewayEntry In Entries
            If gatewayEntry IsNot Nothing AndAlso gatewayEntry.Matches(ownerTypeName, memberName) Then Return True
        Next

        Return False
    End Function

    Friend Function CountForConsumer(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Integer
        Dim count As Integer = 0

        For Each gatewayEntry As DRAVOLIOPublicSurfaceMaterialGatewayEntry In Entries
            ' Counts entries by consumer kind. With CreateCurrent, ApplicationChromeSurface gives
            ' 5 (the window pair, the two gateway functions and Apply), ProgressSurface gives 4
            ' and CardSurface gives 3 (the card pair plus WithRegionBackgroundSurfaceMaterial). A
            ' kind with no entries gives 0.
            If gatewayEntry IsNot Nothing AndAlso gatewayEntry.ConsumerKind = consumerKind Then count += 1
        Next

        Return count
    End Function

    Friend Shared Function CreateCurrent() As DRAVOLIOPublicSurfaceMaterialGatewayManifest
        ' All four flags are passed as True, so with these entries the verdict rests on entry
        ' readiness, the count and the name check.
        Return New DRAVOLIOPublicSurfaceMaterialGatewayManifest(
            CreateEntries(),
            True,
            True,
            True,
            True,
            "Limited public surface material gateways are official. " &
            "Registry, renderer, frame painter, proof reports, and runtime policy remain internal.")
    End Function

    Private Shared Function CreateEntries() As IEnumerable(Of DRAVOLIOPublicSurfaceMaterialGatewayEntry)
        ' Builds 23 entries in the same owner/member order that ContainsRequiredGatewayMembers
        ' checks, each with proof set to True. The publicSignature strings are stored as text
        ' only; nothing in this class compares them with the real members.
        Return New DRAVOLIOPublicSurfaceMaterialGatewayEntry() {
            Entry("ZenleNor.Application.DRAVOLIOApplicationWindowTooltips", "SurfaceMaterial", "Property", "Public Property SurfaceMaterial As String", DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface, True),
            Entry("ZenleNor.Application.DRAVOLIOApplicationWindowTooltips", "WithSurfaceMaterial", "Function", "Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOApplicationWindowTooltips", DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface, True),
            Entry("ZenleNor.Controls.DRAVOLIOGroupBox", "SurfaceMaterial", "Property", "Public Property SurfaceMaterial As String", DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface, True),
            Entry("ZenleNor.Controls.DRAVOLIOGroupBox", "WithSurfaceMaterial", "Function", "Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOGroupBox", DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface, True),
            Entry("ZenleNor.Controls.DRAVOLIOOperationProgressBox", "ContainerSurfaceMaterialKey", "Property", "Public Property ContainerSurfaceMaterialKey As String", DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface, True),
            Entry("ZenleNor.Controls.DRAVOLIOOperationProgressBox", "WithContainerSurfaceMaterial", "Function", "Public Function WithContainerSurfaceMaterial(materialKey As String) As DRAVOLIOOperationProgressBox", DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface, True),
            Entry("ZenleNor.Controls.DRAVOLIOProgressBar", "ContainerSurfaceMaterialKey", "Property", "Public Property ContainerSurfaceMaterialKey As String", DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface, True),
            Entry("ZenleNor.Controls.DRAVOLIOProgressBar", "WithContainerSurfaceMaterial", "Function", "Public Function WithContainerSurfaceMaterial(materialKey As String) As DRAVOLIOProgressBar", DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface, True),
            Entry("ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder", "WithCommandBackgroundSurfaceMaterial", "Function", "Public Function WithCommandBackgroundSurfaceMaterial(materialKey As String) As DRAVOLIOApplicationSurfaceLayoutBuilder", DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface, True),
            Entry("ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder", "WithRegionBackgroundSurfaceMaterial", "Function", "Public Function WithRegionBackgroundSurfaceMaterial(materialKey As String) As DRAVOLIOApplicationSurfaceLayoutBuilder", DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface, True),
            Entry("ZenleNor.Application.DRAVOLIOApplicationWindow", "SurfaceMaterial", "Property", "Public Property SurfaceMaterial As String", DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface, True),
            Entry("ZenleNor.Application.DRAVOLIOApplicationWindow", "WithSurfaceMaterial", "Function", "Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOApplicationWindow", DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface, True),
            Entry("ZenleNor.Components.DRAVOLIOToolbar", "SurfaceMaterial", "Property", "Public Property SurfaceMaterial As String", DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface, True),
            Entry("ZenleNor.Components.DRAVOLIOToolbar", "WithSurfaceMaterial", "Function", "Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOToolbar", DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface, True),
            Entry("ZenleNor.Components.DRAVOLIOTopBarComponent", "SurfaceMaterial", "Property", "Public Property SurfaceMaterial As String", DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface, True),
            Entry("ZenleNor.Components.DRAVOLIOTopBarComponent", "WithSurfaceMaterial", "Function", "Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOTopBarComponent", DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface, True),
            Entry("ZenleNor.Controls.DRAVOLIOCard", "SurfaceMaterial", "Property", "Public Property SurfaceMaterial As String", DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface, True),
            Entry("ZenleNor.Controls.DRAVOLIOCard", "WithSurfaceMaterial", "Function", "Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOCard", DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface, True),
            Entry("ZenleNor.Controls.DRAVOLIOToastOptions", "SurfaceMaterial", "Property", "Public Property SurfaceMaterial As String = DRAVOLIOSurfaceMaterialIds.Auto", DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface, True),
            Entry("ZenleNor.Controls.DRAVOLIOToastOptions", "WithSurfaceMaterial", "Function", "Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOToastOptions", DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface, True),
            Entry("ZenleNor.Application.DRAVOLIOApplicationSurfaceMaterialGateway", "GetSelectableMaterials", "Function", "Public Shared Function GetSelectableMaterials() As DRAVOLIOApplicationSurfaceMaterialOption()", DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface, True),
            Entry("ZenleNor.Application.DRAVOLIOApplicationSurfaceMaterialGateway", "CreateScope", "Function", "Public Shared Function CreateScope(window As DRAVOLIOApplicationWindow) As DRAVOLIOApplicationSurfaceMaterialScope", DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface, True),
            Entry("ZenleNor.Application.DRAVOLIOApplicationSurfaceMaterialScope", "Apply", "Function", "Public Function Apply(materialKey As String) As DRAVOLIOApplicationSurfaceMaterialScope", DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface, True)
        }
    End Function

    Private Shared Function Entry(ownerTypeName As String,
                                  memberName As String,
                                  memberKind As String,
                                  publicSignature As String,
                                  consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                  hasCurrentRenderVerificationProof As Boolean) As DRAVOLIOPublicSurfaceMaterialGatewayEntry
        ' Two positional flags of the entry are fixed to True and every entry gets the same notes
        ' text. Only the owner, member, kind, signature, consumer kind and proof flag vary per
        ' call.
        Return New DRAVOLIOPublicSurfaceMaterialGatewayEntry(
            ownerTypeName,
            memberName,
            memberKind,
            publicSignature,
            consumerKind,
            True,
            True,
            hasCurrentRenderVerificationProof,
            "Auto preserves the existing default visual path. " &
            "Explicit material keys resolve through the internal VisualSurface runtime route.")
    End Function

    Private Function ContainsRequiredGatewayMembers() As Boolean
        ' Each ContainsGateway call rescans all entries, so a full pass is 23 linear scans.
        ' AndAlso stops at the first missing owner/member pair.
        Return ContainsGateway("ZenleNor.Application.DRAVOLIOApplicationWindowTooltips", "SurfaceMaterial") AndAlso
               ContainsGateway("ZenleNor.Application.DRAVOLIOApplicationWindowTooltips", "WithSurfaceMaterial") AndAlso
               ContainsGateway("ZenleNor.Controls.DRAVOLIOGroupBox", "SurfaceMaterial") AndAlso
               ContainsGateway("ZenleNor.Controls.DRAVOLIOGroupBox", "WithSurfaceMaterial") AndAlso
               ContainsGateway("ZenleNor.Controls.DRAVOLIOOperationProgressBox", "ContainerSurfaceMaterialKey") AndAlso
               ContainsGateway("ZenleNor.Controls.DRAVOLIOOperationProgressBox", "WithContainerSurfaceMaterial") AndAlso
               ContainsGateway("ZenleNor.Controls.DRAVOLIOProgressBar", "ContainerSurfaceMaterialKey") AndAlso
               ContainsGateway("ZenleNor.Controls.DRAVOLIOProgressBar", "WithContainerSurfaceMaterial") AndAlso
               ContainsGateway("ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder", "WithCommandBackgroundSurfaceMaterial") AndAlso
               ContainsGateway("ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder", "WithRegionBackgroundSurfaceMaterial") AndAlso
               ContainsGateway("ZenleNor.Application.DRAVOLIOApplicationWindow", "SurfaceMaterial") AndAlso
               ContainsGateway("ZenleNor.Application.DRAVOLIOApplicationWindow", "WithSurfaceMaterial") AndAlso
               ContainsGateway("ZenleNor.Components.DRAVOLIOToolbar", "SurfaceMaterial") AndAlso
               ContainsGateway("ZenleNor.Components.DRAVOLIOToolbar", "WithSurfaceMaterial") AndAlso
               ContainsGateway("ZenleNor.Components.DRAVOLIOTopBarComponent", "SurfaceMaterial") AndAlso
               ContainsGateway("ZenleNor.Components.DRAVOLIOTopBarComponent", "WithSurfaceMaterial") AndAlso
               ContainsGateway("ZenleNor.Controls.DRAVOLIOCard", "SurfaceMaterial") AndAlso
               ContainsGateway("ZenleNor.Controls.DRAVOLIOCard", "WithSurfaceMaterial") AndAlso
               ContainsGateway("ZenleNor.Controls.DRAVOLIOToastOptions", "SurfaceMaterial") AndAlso
               ContainsGateway("ZenleNor.Controls.DRAVOLIOToastOptions", "WithSurfaceMaterial") AndAlso
               ContainsGateway("ZenleNor.Application.DRAVOLIOApplicationSurfaceMaterialGateway", "GetSelectableMaterials") AndAlso
               ContainsGateway("ZenleNor.Application.DRAVOLIOApplicationSurfaceMaterialGateway", "CreateScope") AndAlso
               ContainsGateway("ZenleNor.Application.DRAVOLIOApplicationSurfaceMaterialScope", "Apply")
    End Function

    Private Shared Function NormalizeEntries(entries As IEnumerable(Of DRAVOLIOPublicSurfaceMaterialGatewayEntry)) _
        As List(Of DRAVOLIOPublicSurfaceMaterialGatewayEntry)
        ' Builds a new list, so the caller's sequence is enumerated once and later changes to it
        ' do not reach the manifest.
        Dim result As New List(Of DRAVOLIOPublicSurfaceMaterialGatewayEntry)()
        ' A Nothing sequence gives an empty manifest, which then fails the count test in
        ' HasLimitedPublicSurfaceMaterialGateways.
        If entries Is Nothing Then Return result

        For Each gatewayEntry As DRAVOLIOPublicSurfaceMaterialGatewayEntry In entries
            ' Order of the non-null items is preserved. Duplicates are kept, so duplicates count
            ' toward EntryCount.
            If gatewayEntry IsNot Nothing Then result.Add(gatewayEntry)
        Next

        Return result
    End Function

End Class

End Namespace
