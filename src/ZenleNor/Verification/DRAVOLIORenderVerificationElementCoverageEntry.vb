' Holds one immutable coverage result per component, as produced by the element coverage builder.
' Every text value is trimmed, and a null one becomes an empty string, so readers never see
' Nothing strings. The state and the optional joined snapshot row drive the derived display text,
' the blocking flag and the preview flag.
Imports ZenleNor.Certification

Namespace ZenleNor.Verification
    Friend NotInheritable Class DRAVOLIORenderVerificationElementCoverageEntry

#Region "Constructors"
        ''' <summary>
        ''' Enum values and the snapshot row are stored as given. The snapshot row may be Nothing,
        ''' as on the blocking-gap path, and that is what HasVisualPreview reports.
        ''' </summary>
        Friend Sub New(
                       ByVal componentTypeName As String,
                       ByVal componentFullName As String,
                       ByVal categoryName As String,
                       ByVal coverageKind As DRAVOLIOQualityComponentCoverageKind,
                       ByVal evidenceKey As String,
                       ByVal targetId As String,
                       ByVal scenarioId As String,
                       ByVal state As DRAVOLIORenderVerificationElementCoverageState,
                       ByVal evidenceRouteText As String,
                       ByVal snapshotEntry As DRAVOLIORenderVerificationEntry,
                       ByVal summary As String)
            ' These underscore names are the backing fields of the ReadOnly auto-properties below,
            ' which can only be assigned in the constructor.
            Me._ComponentTypeName = Normalize(componentTypeName)
            Me._ComponentFullName = Normalize(componentFullName)
            Me._CategoryName = Normalize(categoryName)
            Me._CoverageKind = coverageKind
            Me._EvidenceKey = Normalize(evidenceKey)
            Me._TargetId = Normalize(targetId)
            Me._ScenarioId = Normalize(scenarioId)
            Me._State = state
            Me._EvidenceRouteText = Normalize(evidenceRouteText)
            Me._SnapshotEntry = snapshotEntry
            Me._Summary = Normalize(summary)
        End Sub
#End Region

#Region "Properties"
        Friend ReadOnly Property ComponentTypeName As String
#End Region

#Region "Properties"
        Friend ReadOnly Property ComponentFullName As String
#End Region

#Region "Properties"
        Friend ReadOnly Property CategoryName As String
#End Region

#Region "Properties"
        Friend ReadOnly Property CoverageKind As DRAVOLIOQualityComponentCoverageKind
#End Region

#Region "Properties"
        Friend ReadOnly Property EvidenceKey As String
#End Region

#Region "Properties"
        Friend ReadOnly Property TargetId As String

#End Region

#Region "Properties"
        Friend ReadOnly Property ScenarioId As String
#End Region

#Region "State"
        Friend ReadOnly Property State As DRAVOLIORenderVerificationElementCoverageState

#End Region

#Region "Properties"
        Friend ReadOnly Property EvidenceRouteText As String

#End Region

#Region "Properties"
        Friend ReadOnly Property SnapshotEntry As DRAVOLIORenderVerificationEntry

#End Region

#Region "Properties"
        Friend ReadOnly Property Summary As String

#End Region

#Region "Properties"
        ''' <summary>
        ''' True exactly when a snapshot row was joined, whatever that row's outcome.
        ''' </summary>
        Friend ReadOnly Property HasVisualPreview As Boolean
            Get
                Return Me.SnapshotEntry IsNot Nothing
            End Get
        End Property
#End Region

#Region "Component State"
        ''' <summary>
        ''' Turns the state into a display label, showing VisualReview as "Review". Unclassified and
        ''' any value not listed fall through to "Unclassified".
        ''' </summary>
        Friend ReadOnly Property StateText As String
            Get
                Select Case Me.State
                    Case DRAVOLIORenderVerificationElementCoverageState.Matched
                        Return "Matched"

                    Case DRAVOLIORenderVerificationElementCoverageState.VisualReview
                        Return "Review"

                    Case DRAVOLIORenderVerificationElementCoverageState.Changed
                        Return "Changed"

                    Case DRAVOLIORenderVerificationElementCoverageState.Invalid
                        Return "Invalid"

                    Case DRAVOLIORenderVerificationElementCoverageState.MissingSnapshot
                        Return "Missing snapshot"

                    Case DRAVOLIORenderVerificationElementCoverageState.ContractProof
                        Return "Contract proof"

                    Case Else
                        Return "Unclassified"

                End Select
            End Get
        End Property
#End Region

#Region "Component Diagnostics"
        ''' <summary>
        ''' Only Unclassified, MissingSnapshot and Invalid block. Matched, VisualReview,
        ''' ContractProof and also Changed do not, so a failed comparison is reported but does not
        ''' block.
        ''' </summary>
        Friend ReadOnly Property IsBlocking As Boolean
            Get
                Select Case Me.State
                    Case DRAVOLIORenderVerificationElementCoverageState.Unclassified,
                         DRAVOLIORenderVerificationElementCoverageState.MissingSnapshot,
                         DRAVOLIORenderVerificationElementCoverageState.Invalid
                        Return True

                    Case Else
                        Return False

                End Select
            End Get
        End Property
#End Region

#Region "Component Diagnostics"
        ''' <summary>
        ''' Gives a single pipe-separated line, such as "&lt;type&gt; | DirectRenderScenario |
        ''' Missing snapshot | MissingVisualEvidence", using the display label rather than the enum
        ''' name for the state.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Me.ComponentTypeName & " | " & Me.CoverageKind.ToString & " | " & Me.StateText & " | " & Me.EvidenceRouteText
        End Function
#End Region

#Region "Private Helpers"
        ''' <summary>
        ''' Nothing becomes an empty string, "  x " becomes "x", and a value made only of whitespace
        ''' becomes an empty string.
        ''' </summary>
        Private Shared Function Normalize(ByVal value As String) As String
            Return If(value, String.Empty).Trim
        End Function
#End Region
    End Class
End Namespace
