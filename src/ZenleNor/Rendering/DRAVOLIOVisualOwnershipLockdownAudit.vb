' Builds a lockdown report over eight visual ownership areas, each recorded as an entry with an
' owner path, a responsibility text, a status and four readiness flags.
' BuildCurrentVisualOwnershipLockdown first takes the surface treatment consumer-proof alignment
' result, uses it to decide the Surface entry, and builds the other seven entries through
' BuildEntry. The report constructor then folds the entries into counts and combined flags once.
' IsLockedDown is true only when alignment holds, exactly the expected areas are present and every
' entry is ready. No state is shared between calls.
Option Strict On
Option Explicit On

Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOVisualOwnershipEntry
        Friend Sub New(area As DRAVOLIOVisualOwnershipArea,
                       areaName As String,
                       ownerRoot As String,
                       responsibility As String,
                       status As DRAVOLIOVisualOwnershipStatus,
                       hasDedicatedOwner As Boolean,
                       preservesCurrentVisuals As Boolean,
                       blocksLegacyThemeRendering As Boolean,
                       blocksParallelRoute As Boolean,
                       notes As String)
            Me.Area = area
            ' A blank area name falls back to the enum's ToString text, and a blank owner root
            ' falls back to "DRAVOLIOSystem/Visual". Responsibility and notes fall back to empty
            ' strings, so no string property is ever Nothing.
            Me.AreaName = Normalize(areaName, area.ToString())
            Me.OwnerRoot = Normalize(ownerRoot, "DRAVOLIOSystem/Visual")
            Me.Responsibility = Normalize(responsibility, String.Empty)
            Me.Status = status
            Me.HasDedicatedOwner = hasDedicatedOwner
            Me.PreservesCurrentVisuals = preservesCurrentVisuals
            Me.BlocksLegacyThemeRendering = blocksLegacyThemeRendering
            Me.BlocksParallelRoute = blocksParallelRoute
            Me.Notes = Normalize(notes, String.Empty)
        End Sub

        Friend ReadOnly Property Area As DRAVOLIOVisualOwnershipArea
        Friend ReadOnly Property AreaName As String
        Friend ReadOnly Property OwnerRoot As String
        Friend ReadOnly Property Responsibility As String
        Friend ReadOnly Property Status As DRAVOLIOVisualOwnershipStatus
        Friend ReadOnly Property HasDedicatedOwner As Boolean
        Friend ReadOnly Property PreservesCurrentVisuals As Boolean
        Friend ReadOnly Property BlocksLegacyThemeRendering As Boolean
        Friend ReadOnly Property BlocksParallelRoute As Boolean
        Friend ReadOnly Property Notes As String

        ''' <summary>
        ''' Requires the Ready status plus all four flags. A Ready status with any flag False still
        ''' counts as not ready, and the flags alone cannot make a blocked entry ready.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOVisualOwnershipStatus.Ready AndAlso
                       HasDedicatedOwner AndAlso
                       PreservesCurrentVisuals AndAlso
                       BlocksLegacyThemeRendering AndAlso
                       BlocksParallelRoute
            End Get
        End Property

        Private Shared Function Normalize(value As String, fallback As String) As String
            Dim text As String = If(value, String.Empty).Trim()
            If text.Length = 0 Then
                Return fallback
            End If

            Return text
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOVisualOwnershipLockdownReport
        Friend Sub New(name As String,
                       entries As DRAVOLIOVisualOwnershipEntry(),
                       surfaceAlignmentReady As Boolean)
            Me.Name = Normalize(name, "Visual Ownership Lockdown")
            ' A null array becomes a zero-length one (upper bound -1), so Entries, EntryCount and
            ' the loops below never see Nothing.
            Me.Entries = If(entries, New DRAVOLIOVisualOwnershipEntry(-1) {})
            Me.EntryCount = Me.Entries.Length
            Me.SurfaceAlignmentReady = surfaceAlignmentReady

            Dim readyCount As Integer = 0
            ' The three combined flags start True only when there is at least one entry, so an
            ' empty array yields False for all of them rather than a vacuous True.
            Dim allPreserveVisuals As Boolean = Me.EntryCount > 0
            Dim boundaryLocked As Boolean = Me.EntryCount > 0
            Dim allBlockParallelRoutes As Boolean = Me.EntryCount > 0

            For Each entry As DRAVOLIOVisualOwnershipEntry In Me.Entries
                ' A null slot forces every combined flag to False and is not counted as ready.
                ' That keeps readyCount below EntryCount, which alone blocks IsLockedDown.
                If entry Is Nothing Then
                    allPreserveVisuals = False
                    boundaryLocked = False
                    allBlockParallelRoutes = False
                    Continue For
                End If

                If entry.IsReady Then
                    readyCount += 1
                End If

                ' Each combined flag stays True only while every non-null entry so far has its
                ' matching flag, so one False entry makes the combined value False.
                allPreserveVisuals = allPreserveVisuals AndAlso entry.PreservesCurrentVisuals
                boundaryLocked = boundaryLocked AndAlso entry.BlocksLegacyThemeRendering
                allBlockParallelRoutes = allBlockParallelRoutes AndAlso entry.BlocksParallelRoute
            Next

            Me.ReadyAreaCount = readyCount
            Me.PreservesCurrentVisuals = allPreserveVisuals
            Me.ThemeRenderingBoundaryLocked = boundaryLocked
            Me.BlocksParallelRoutes = allBlockParallelRoutes
            ' Count equality alone would accept duplicates, so ContainsAllExpectedAreas also runs.
            ' For example, eight entries with Shadow twice and no Effects match the count of 8 but
            ' fail the area check. Entries must already be assigned at this point because that
            ' instance method reads it. The combined values are computed once here, so later
            ' changes to the array's elements are not reflected.
            Me.IsLockedDown = surfaceAlignmentReady AndAlso
                              Me.EntryCount = ExpectedAreaCount() AndAlso
                              readyCount = Me.EntryCount AndAlso
                              allPreserveVisuals AndAlso
                              boundaryLocked AndAlso
                              allBlockParallelRoutes AndAlso
                              ContainsAllExpectedAreas()
        End Sub

        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Entries As DRAVOLIOVisualOwnershipEntry()
        Friend ReadOnly Property EntryCount As Integer
        Friend ReadOnly Property ReadyAreaCount As Integer
        Friend ReadOnly Property SurfaceAlignmentReady As Boolean
        Friend ReadOnly Property PreservesCurrentVisuals As Boolean
        Friend ReadOnly Property ThemeRenderingBoundaryLocked As Boolean
        Friend ReadOnly Property BlocksParallelRoutes As Boolean
        Friend ReadOnly Property IsLockedDown As Boolean

        ''' <summary>
        ''' A linear scan that skips null slots and returns True at the first entry with a matching
        ''' area, so duplicates make no difference here.
        ''' </summary>
        Friend Function Contains(area As DRAVOLIOVisualOwnershipArea) As Boolean
            For Each entry As DRAVOLIOVisualOwnershipEntry In Entries
                If entry IsNot Nothing AndAlso entry.Area = area Then
                    Return True
                End If
            Next

            Return False
        End Function

        Private Function ContainsAllExpectedAreas() As Boolean
            For Each area As DRAVOLIOVisualOwnershipArea In ExpectedAreas()
                If Not Contains(area) Then
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' Defines the eight areas a locked-down report must hold. A new array is built on each
        ''' call, so changing a returned array does not affect later checks.
        ''' </summary>
        Friend Shared Function ExpectedAreas() As DRAVOLIOVisualOwnershipArea()
            Return New DRAVOLIOVisualOwnershipArea() {
                DRAVOLIOVisualOwnershipArea.Surface,
                DRAVOLIOVisualOwnershipArea.Shadow,
                DRAVOLIOVisualOwnershipArea.Effects,
                DRAVOLIOVisualOwnershipArea.Interaction,
                DRAVOLIOVisualOwnershipArea.ComponentChrome,
                DRAVOLIOVisualOwnershipArea.VisualPrimitives,
                DRAVOLIOVisualOwnershipArea.SharedTokens,
                DRAVOLIOVisualOwnershipArea.ThemeBoundary
            }
        End Function

        ''' <summary>
        ''' Derived from ExpectedAreas, so adding an area there raises the required entry count, now
        ''' 8, with no other change.
        ''' </summary>
        Friend Shared Function ExpectedAreaCount() As Integer
            Return ExpectedAreas().Length
        End Function

        Private Shared Function Normalize(value As String, fallback As String) As String
            Dim text As String = If(value, String.Empty).Trim()
            If text.Length = 0 Then
                Return fallback
            End If

            Return text
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOVisualOwnershipLockdownAudit
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Surface is the only area whose readiness comes from a probe. The other seven entries are
        ''' built with ready set to True, so their blocked-status arguments go unused here. For
        ''' example, a null alignment report makes surfaceReady False and the Surface entry
        ''' BlockedBySurfaceAlignment with all flags False. The report then has ReadyAreaCount 7 and
        ''' IsLockedDown False.
        ''' </summary>
        Friend Shared Function BuildCurrentVisualOwnershipLockdown() As DRAVOLIOVisualOwnershipLockdownReport
            Dim alignment As DRAVOLIOSurfaceTreatmentConsumerProofAlignmentReport =
                DRAVOLIOSurfaceTreatmentConsumerProofAlignmentAudit.BuildFinalConsumerProofAlignment()
            ' A missing alignment report counts as not aligned rather than raising an error.
            Dim surfaceReady As Boolean = alignment IsNot Nothing AndAlso alignment.IsAligned
            Dim entries As New List(Of DRAVOLIOVisualOwnershipEntry)

            entries.Add(BuildEntry(
                            DRAVOLIOVisualOwnershipArea.Surface,
                            "DRAVOLIOSystem/Visual/Surface",
                            "Surface visual composition: material body, frame, surface chrome, surface policy, runtime and governance.",
                            surfaceReady,
                            DRAVOLIOVisualOwnershipStatus.BlockedBySurfaceAlignment,
                            "Uses DRAVOLIOSurfaceTreatmentConsumerCatalog and DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual as the single surface route."))

            entries.Add(BuildEntry(
                            DRAVOLIOVisualOwnershipArea.Shadow,
                            "DRAVOLIOSystem/Visual/Shadow",
                            "Shadow specs, layered shadow painting, hierarchy profiles and DWM shadow integration.",
                            True,
                            DRAVOLIOVisualOwnershipStatus.BlockedByMissingDedicatedOwner,
                            "Materials and ThemeSystem do not own shadow drawing."))

            entries.Add(BuildEntry(
                            DRAVOLIOVisualOwnershipArea.Effects,
                            "DRAVOLIOSystem/Visual/Effects",
                            "Acrylic, texture, effect geometry and visual-effect intensity/tuning profiles.",
                            True,
                            DRAVOLIOVisualOwnershipStatus.BlockedByMissingDedicatedOwner,
                            "Effect profiles are no longer owned by ThemeSystem surface folders or primitive presets."))

            entries.Add(BuildEntry(
                            DRAVOLIOVisualOwnershipArea.Interaction,
                            "DRAVOLIOSystem/Interaction/VisualFeedback",
                            "Interaction rings, overlay contracts, interaction geometry/scenarios and interaction personality profiles.",
                            True,
                            DRAVOLIOVisualOwnershipStatus.BlockedByMissingDedicatedOwner,
                            "Interaction visual tuning lives with Interaction/VisualFeedback while ThemeSystem stays token/recipe oriented."))

            entries.Add(BuildEntry(
                            DRAVOLIOVisualOwnershipArea.ComponentChrome,
                            "DRAVOLIOSystem/Visual/ComponentChrome",
                            "Button/action chrome, chip chrome and input chrome that are not broad Surface materials.",
                            True,
                            DRAVOLIOVisualOwnershipStatus.BlockedByMissingDedicatedOwner,
                            "Component chrome is separated from Surface chrome and does not consume surface-material runtime."))

            entries.Add(BuildEntry(
                            DRAVOLIOVisualOwnershipArea.VisualPrimitives,
                            "DRAVOLIOSystem/Visual/Primitives",
                            "Reusable primitive paint helpers used by Visual owners without owning materials, shadows or theme recipes.",
                            True,
                            DRAVOLIOVisualOwnershipStatus.BlockedByParallelRoute,
                            "Primitives are helper painters only and do not become a second material/effect authority."))

            entries.Add(BuildEntry(
                            DRAVOLIOVisualOwnershipArea.SharedTokens,
                            "DRAVOLIOSystem/Visual/SharedTokens",
                            "Visual-only shared enums and low-level value helpers needed by Visual execution.",
                            True,
                            DRAVOLIOVisualOwnershipStatus.BlockedByMissingDedicatedOwner,
                            "Shared visual tokens are not public APIs and do not reintroduce Theme rendering ownership."))

            entries.Add(BuildEntry(
                            DRAVOLIOVisualOwnershipArea.ThemeBoundary,
                            "DRAVOLIOSystem/Visual/ThemeSystem",
                            "Theme identity, foundation colors, family contracts, recipes and ready themes only.",
                            True,
                            DRAVOLIOVisualOwnershipStatus.BlockedByThemeRenderingLeak,
                            "ThemeSystem remains upstream input; it does not draw materials, shadows, effects, rings or chrome."))

            ' The same surfaceReady value becomes the report's SurfaceAlignmentReady. A failed
            ' alignment therefore blocks lockdown twice: once through the Surface entry and once
            ' through this flag.
            Return New DRAVOLIOVisualOwnershipLockdownReport(
                "ZenleNor Visual Ownership Lockdown",
                entries.ToArray(),
                surfaceReady)
        End Function

        ''' <summary>
        ''' One ready value sets the status (Ready or the supplied blocked status) and all four
        ''' entry flags, so every entry built here has IsReady equal to ready.
        ''' </summary>
        Private Shared Function BuildEntry(area As DRAVOLIOVisualOwnershipArea,
                                           ownerRoot As String,
                                           responsibility As String,
                                           ready As Boolean,
                                           blockedStatus As DRAVOLIOVisualOwnershipStatus,
                                           notes As String) As DRAVOLIOVisualOwnershipEntry
            Dim status As DRAVOLIOVisualOwnershipStatus = If(
                ready,
                DRAVOLIOVisualOwnershipStatus.Ready,
                blockedStatus)

            Return New DRAVOLIOVisualOwnershipEntry(
                area,
                AreaDisplayName(area),
                ownerRoot,
                responsibility,
                status,
                ready,
                ready,
                ready,
                ready,
                notes)
        End Function

        ''' <summary>
        ''' Maps each of the eight areas to a display name, and any other value to "Unknown".
        ''' Because every result is non-blank, the entry's fallback to the enum name is never
        ''' reached through BuildEntry.
        ''' </summary>
        Private Shared Function AreaDisplayName(area As DRAVOLIOVisualOwnershipArea) As String
            Select Case area
                Case DRAVOLIOVisualOwnershipArea.Surface
                    Return "Surface"
                Case DRAVOLIOVisualOwnershipArea.Shadow
                    Return "Shadow"
                Case DRAVOLIOVisualOwnershipArea.Effects
                    Return "Effects"
                Case DRAVOLIOVisualOwnershipArea.Interaction
                    Return "Interaction"
                Case DRAVOLIOVisualOwnershipArea.ComponentChrome
                    Return "Component chrome"
                Case DRAVOLIOVisualOwnershipArea.VisualPrimitives
                    Return "Visual primitives"
                Case DRAVOLIOVisualOwnershipArea.SharedTokens
                    Return "Shared visual tokens"
                Case DRAVOLIOVisualOwnershipArea.ThemeBoundary
                    Return "Theme boundary"
                Case Else
                    Return "Unknown"
            End Select
        End Function
    End Class
End Namespace
