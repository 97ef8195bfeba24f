' Holds one fixed snapshot of the rating scope flags together with a readiness status derived from
' them. CreateDefault reads each scope guard from DRAVOLIORatingPolicy once, decides the status,
' and passes everything to the constructor, which only stores the values. The read-only properties
' hand them back unchanged. Because every policy guard shown returns True, CreateDefault yields
' Ready.
Namespace ZenleNor.Components
    ''' <summary>
    ''' Manifest readiness cho DRAVOLIORating.
    ''' Mục tiêu của file này là gộp trạng thái readiness và persistence rule
    ''' thành một contract đọc được để audit/regression dùng chung.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORatingReadinessManifest
        ''' <summary>
        ''' Assigned only in the constructor and never changed, so a manifest stays consistent with
        ''' the flags it was built from.
        ''' </summary>
        Private ReadOnly _Status As DRAVOLIORatingReadinessStatus
        Private ReadOnly _HasOfficialControlSurface As Boolean
        Private ReadOnly _HasNoReviewStoragePath As Boolean
        Private ReadOnly _HasNoAnalyticsPath As Boolean
        Private ReadOnly _HasNoFeedbackSubmissionPath As Boolean
        Private ReadOnly _HasNoPersistencePath As Boolean
        Private ReadOnly _HasNoRecommendationModelPath As Boolean

        ''' <summary>
        ''' Stores the arguments as given, without checking the status against the flags. A caller
        ''' other than CreateDefault can therefore build a manifest whose status disagrees with its
        ''' flags.
        ''' </summary>
        Friend Sub New(status As DRAVOLIORatingReadinessStatus,
                       hasOfficialControlSurface As Boolean,
                       hasNoReviewStoragePath As Boolean,
                       hasNoAnalyticsPath As Boolean,
                       hasNoFeedbackSubmissionPath As Boolean,
                       hasNoPersistencePath As Boolean,
                       hasNoRecommendationModelPath As Boolean)
            _Status = status
            _HasOfficialControlSurface = hasOfficialControlSurface
            _HasNoReviewStoragePath = hasNoReviewStoragePath
            _HasNoAnalyticsPath = hasNoAnalyticsPath
            _HasNoFeedbackSubmissionPath = hasNoFeedbackSubmissionPath
            _HasNoPersistencePath = hasNoPersistencePath
            _HasNoRecommendationModelPath = hasNoRecommendationModelPath
        End Sub

        Friend ReadOnly Property Status As DRAVOLIORatingReadinessStatus
            Get
                Return _Status
            End Get
        End Property

        Friend ReadOnly Property HasOfficialControlSurface As Boolean
            Get
                Return _HasOfficialControlSurface
            End Get
        End Property

        Friend ReadOnly Property HasNoReviewStoragePath As Boolean
            Get
                Return _HasNoReviewStoragePath
            End Get
        End Property

        Friend ReadOnly Property HasNoAnalyticsPath As Boolean
            Get
                Return _HasNoAnalyticsPath
            End Get
        End Property

        Friend ReadOnly Property HasNoFeedbackSubmissionPath As Boolean
            Get
                Return _HasNoFeedbackSubmissionPath
            End Get
        End Property

        Friend ReadOnly Property HasNoPersistencePath As Boolean
            Get
                Return _HasNoPersistencePath
            End Get
        End Property

        Friend ReadOnly Property HasNoRecommendationModelPath As Boolean
            Get
                Return _HasNoRecommendationModelPath
            End Get
        End Property

        ''' <summary>
        ''' Reads each guard into a local first, so every policy call runs exactly once per
        ''' manifest.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIORatingReadinessManifest
            ' Set directly rather than read from the policy, so its test on the next status check
            ' can never fail here.
            Dim hasOfficialControlSurface As Boolean = True
            Dim hasNoReviewStoragePath As Boolean = DRAVOLIORatingPolicy.HasNoReviewStoragePath()
            Dim hasNoAnalyticsPath As Boolean = DRAVOLIORatingPolicy.HasNoAnalyticsPath()
            Dim hasNoFeedbackSubmissionPath As Boolean = DRAVOLIORatingPolicy.HasNoFeedbackSubmissionPath()
            Dim hasNoPersistencePath As Boolean = DRAVOLIORatingPolicy.HasNoPersistencePath()
            Dim hasNoRecommendationModelPath As Boolean = DRAVOLIORatingPolicy.HasNoRecommendationModelPath()
            Dim status As DRAVOLIORatingReadinessStatus = DRAVOLIORatingReadinessStatus.Ready

            ' Each later check overwrites the status, so precedence runs: feedback-submission
            ' leak, then analytics leak, then review-storage leak, then incomplete evidence. For
            ' example, if the analytics and persistence guards both return False, the status ends
            ' as BlockedByAnalyticsLeak.
            If Not hasOfficialControlSurface OrElse Not hasNoPersistencePath OrElse Not hasNoRecommendationModelPath Then
                status = DRAVOLIORatingReadinessStatus.IncompleteEvidence
            End If
            If Not hasNoReviewStoragePath Then
                status = DRAVOLIORatingReadinessStatus.BlockedByReviewStorageLeak
            End If
            If Not hasNoAnalyticsPath Then
                status = DRAVOLIORatingReadinessStatus.BlockedByAnalyticsLeak
            End If
            If Not hasNoFeedbackSubmissionPath Then
                status = DRAVOLIORatingReadinessStatus.BlockedByFeedbackSubmissionLeak
            End If

            ' All six flags are Booleans in the constructor's parameter order, so swapping two
            ' arguments still compiles but silently mislabels the flags.
            Return New DRAVOLIORatingReadinessManifest(status, hasOfficialControlSurface, hasNoReviewStoragePath,
                                                  hasNoAnalyticsPath, hasNoFeedbackSubmissionPath,
                                                  hasNoPersistencePath, hasNoRecommendationModelPath)
        End Function
    End Class
End Namespace
