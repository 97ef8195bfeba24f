' Summarizes a runtime-ownership check: non-negative counts of cultures, strings, probes and
' public gateway methods, plus a null-free, read-only list of findings. Error and warning totals,
' the IsClosed verdict and the summary sentence are all computed from those values on each read.
' Two listing methods turn the findings into display lines. One is capped by the caller; the other
' starts with a fixed summary of the localization routes and omits Info findings.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace ZenleNor.Localization

    Friend NotInheritable Class DRAVOLIOLocalizationRuntimeOwnershipReport

        ''' <summary>
        ''' Filled once in the constructor and never replaced; it wraps a list that only this
        ''' instance holds.
        ''' </summary>
        Private ReadOnly _findings As ReadOnlyCollection(Of DRAVOLIOLocalizationRuntimeOwnershipFinding)

        Friend Sub New(cultureCount As Integer, stringCount As Integer, probeCount As Integer, publicGatewayMethodCount As Integer, findings As IEnumerable(Of DRAVOLIOLocalizationRuntimeOwnershipFinding))
            ' These assign the implicit backing fields of the read-only auto-properties below,
            ' which Visual Basic allows inside the constructor.
            Me._CultureCount = Math.Max(0, cultureCount)
            Me._StringCount = Math.Max(0, stringCount)
            Me._ProbeCount = Math.Max(0, probeCount)
            Me._PublicGatewayMethodCount = Math.Max(0, publicGatewayMethodCount)

            ' Nulls are dropped here, so every later pass over the findings sees only non-null
            ' entries.
            Dim safeFindings As New List(Of DRAVOLIOLocalizationRuntimeOwnershipFinding)()
            If findings IsNot Nothing Then
                For Each finding As DRAVOLIOLocalizationRuntimeOwnershipFinding In findings
                    If finding IsNot Nothing Then
                        safeFindings.Add(finding)
                    End If
                Next
            End If

            Me._findings = New ReadOnlyCollection(Of DRAVOLIOLocalizationRuntimeOwnershipFinding)(safeFindings)
        End Sub

        Friend ReadOnly Property CultureCount As Integer

        Friend ReadOnly Property StringCount As Integer

        Friend ReadOnly Property ProbeCount As Integer

        Friend ReadOnly Property PublicGatewayMethodCount As Integer

        Friend ReadOnly Property Findings As ReadOnlyCollection(Of DRAVOLIOLocalizationRuntimeOwnershipFinding)
            Get
                Return Me._findings
            End Get
        End Property

        Friend ReadOnly Property ErrorCount As Integer
            Get
                Return Me.CountBySeverity(DRAVOLIOLocalizationRuntimeOwnershipFindingSeverity.Error)
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return Me.CountBySeverity(DRAVOLIOLocalizationRuntimeOwnershipFindingSeverity.Warning)
            End Get
        End Property

        ''' <summary>
        ''' Closed requires at least one probe, at least three cultures, at least three strings and
        ''' no Error findings; warnings do not block it. Example: 1 probe, 3 cultures, 5 strings and
        ''' 2 warnings gives True.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return Me.ProbeCount > 0 AndAlso Me.CultureCount >= 3 AndAlso Me.StringCount >= 3 AndAlso Me.ErrorCount = 0
            End Get
        End Property

        Friend ReadOnly Property Summary As String
            Get
                ' Invariant formatting keeps the digits the same whatever the current culture is.
                Return "Localization / RTL runtime ownership: " & Me.CultureCount.ToString(CultureInfo.InvariantCulture) & " culture(s), " &
                       Me.StringCount.ToString(CultureInfo.InvariantCulture) & " localizable string(s), " &
                       Me.ProbeCount.ToString(CultureInfo.InvariantCulture) & " probe(s), " &
                       Me.ErrorCount.ToString(CultureInfo.InvariantCulture) & " error(s), " &
                       Me.WarningCount.ToString(CultureInfo.InvariantCulture) & " warning(s)."
            End Get
        End Property

        Friend Function CreateFindingDetails(maxItems As Integer) As IReadOnlyList(Of String)
            Dim details As New List(Of String)()
            ' The limit is at least 1, so a maxItems of 0 or less still yields the first finding
            ' when any exist.
            Dim limit As Integer = Math.Max(1, maxItems)

            For Each finding As DRAVOLIOLocalizationRuntimeOwnershipFinding In Me._findings
                If finding Is Nothing Then
                    Continue For
                End If

                details.Add(finding.ToString())
                ' The check runs after adding, so exactly limit lines are returned when there are
                ' enough findings, e.g. maxItems 3 with 10 findings gives 3.
                If details.Count >= limit Then
                    Exit For
                End If
            Next

            Return New ReadOnlyCollection(Of String)(details)
        End Function

        Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
            ' The summary and the four fixed route descriptions always take the first five slots.
            Dim details As New List(Of String)() From {
                Me.Summary,
                "Runtime text route: DRAVOLIOLocalization.ResolveText is the Friend-owned resolver for product strings.",
                "Catalog route: DRAVOLIOLocalization.GetStrings exposes the current Friend-owned catalog without opening a public translation API.",
                "RTL route: DRAVOLIOLocalization.ResolveCulture owns direction and mirrored-layout facts; DRAVOLIOLocalizationRtl only attaches the product page.",
                "Fallback route: unknown keys return a caller fallback or the key without throwing or mutating thread culture."
            }

            For Each finding As DRAVOLIOLocalizationRuntimeOwnershipFinding In Me._findings
                ' Info findings never appear in this listing, though they remain in Findings.
                If finding Is Nothing OrElse finding.Severity = DRAVOLIOLocalizationRuntimeOwnershipFindingSeverity.Info Then
                    Continue For
                End If
                ' The cap of 18 lines leaves room for at most 13 Warning or Error findings after
                ' the five fixed lines; any further findings are dropped without notice.
                If details.Count >= 18 Then
                    Exit For
                End If
                details.Add(finding.ToString())
            Next

            Return New ReadOnlyCollection(Of String)(details)
        End Function

        ''' <summary>
        ''' A linear count over the findings, recomputed on every read of ErrorCount, WarningCount,
        ''' IsClosed or Summary.
        ''' </summary>
        Private Function CountBySeverity(severity As DRAVOLIOLocalizationRuntimeOwnershipFindingSeverity) As Integer
            Dim total As Integer = 0

            For Each finding As DRAVOLIOLocalizationRuntimeOwnershipFinding In Me._findings
                If finding IsNot Nothing AndAlso finding.Severity = severity Then
                    total += 1
                End If
            Next

            Return total
        End Function

    End Class

End Namespace
