' Holds a readiness result as immutable counts, flags and a copied findings list. Error and
' warning totals and an overall verdict are derived from them on demand. Negative counts are
' clamped to zero on entry. The verdict combines the findings with its own thresholds, so it can
' be false even when no error finding exists.
Option Explicit On
Option Strict On
Option Infer Off

Namespace ZenleNor.Localization

    ''' <summary>
    ''' Counts and findings captured by DRAVOLIOLocalizationReadinessGate. Error and warning counts and
    ''' readiness are recomputed from them on every read.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLocalizationReadinessReport

        Private _CultureCount As Integer
        Private _LocalizedStringCount As Integer
        Private _FormatSampleCount As Integer
        Private _ExpansionSampleCount As Integer
        Private _HasRightToLeftCulture As Boolean
        Private _HasMirroredLayoutCulture As Boolean
        Private _Findings As IReadOnlyList(Of DRAVOLIOLocalizationReadinessFinding)

        Friend Sub New(
            cultureCount As Integer,
            localizedStringCount As Integer,
            formatSampleCount As Integer,
            expansionSampleCount As Integer,
            hasRightToLeftCulture As Boolean,
            hasMirroredLayoutCulture As Boolean,
            findings As IEnumerable(Of DRAVOLIOLocalizationReadinessFinding))

            ' A negative count reads back as 0, e.g. -2 becomes 0, which then fails the thresholds
            ' in ReadyForFoundation.
            _CultureCount = Math.Max(0, cultureCount)
            _LocalizedStringCount = Math.Max(0, localizedStringCount)
            _FormatSampleCount = Math.Max(0, formatSampleCount)
            _ExpansionSampleCount = Math.Max(0, expansionSampleCount)
            _HasRightToLeftCulture = hasRightToLeftCulture
            _HasMirroredLayoutCulture = hasMirroredLayoutCulture
            ' Copying detaches the report from the caller's collection.
            _Findings = CopyFindings(findings)
        End Sub

        Friend ReadOnly Property CultureCount As Integer
            Get
                Return _CultureCount
            End Get
        End Property

        Friend ReadOnly Property LocalizedStringCount As Integer
            Get
                Return _LocalizedStringCount
            End Get
        End Property

        Friend ReadOnly Property FormatSampleCount As Integer
            Get
                Return _FormatSampleCount
            End Get
        End Property

        Friend ReadOnly Property ExpansionSampleCount As Integer
            Get
                Return _ExpansionSampleCount
            End Get
        End Property

        Friend ReadOnly Property HasRightToLeftCulture As Boolean
            Get
                Return _HasRightToLeftCulture
            End Get
        End Property

        Friend ReadOnly Property HasMirroredLayoutCulture As Boolean
            Get
                Return _HasMirroredLayoutCulture
            End Get
        End Property

        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIOLocalizationReadinessFinding)
            Get
                Return _Findings
            End Get
        End Property

        Friend ReadOnly Property ErrorCount As Integer
            Get
                ' Null findings are ignored here, and severities other than Error and Warning
                ' count toward neither total.
                Return Enumerable.Count(Findings, Function(finding) finding IsNot Nothing AndAlso finding.Severity = DRAVOLIOLocalizationReadinessSeverity.Error)
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return Enumerable.Count(Findings, Function(finding) finding IsNot Nothing AndAlso finding.Severity = DRAVOLIOLocalizationReadinessSeverity.Warning)
            End Get
        End Property

        ''' <summary>
        ''' Repeats the gate's culture, string and right-to-left rules as direct checks and adds one
        ''' the gate never reports: fewer than three expansion samples makes the report not ready
        ''' even with ErrorCount 0. Example: 3 cultures, 5 strings, 3 format samples, 2 expansion
        ''' samples, both flags true and no errors gives False.
        ''' </summary>
        Friend ReadOnly Property ReadyForFoundation As Boolean
            Get
                Return ErrorCount = 0 AndAlso
                       CultureCount >= 3 AndAlso
                       LocalizedStringCount >= 3 AndAlso
                       FormatSampleCount >= CultureCount AndAlso
                       ExpansionSampleCount >= 3 AndAlso
                       HasRightToLeftCulture AndAlso
                       HasMirroredLayoutCulture
            End Get
        End Property

        ''' <summary>
        ''' Null input gives an empty list. Null entries inside the input are kept, which is why the
        ''' severity counts guard against them. The source is enumerated once, here.
        ''' </summary>
        Private Shared Function CopyFindings(items As IEnumerable(Of DRAVOLIOLocalizationReadinessFinding)) As IReadOnlyList(Of DRAVOLIOLocalizationReadinessFinding)
            Dim copy As New List(Of DRAVOLIOLocalizationReadinessFinding)()
            If items IsNot Nothing Then
                copy.AddRange(items)
            End If
            Return copy.AsReadOnly()
        End Function

    End Class

End Namespace
