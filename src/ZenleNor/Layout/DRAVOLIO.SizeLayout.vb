' Collects the findings of a Size/Layout runtime verifier and turns them into a verdict and text
' for display. Each finding stores its severity, kind, and trimmed code and message. The report
' copies the findings it is given and is not changed afterwards. Its severity counts are
' recomputed from that list on every access. Those counts feed IsVerified, Summary and the capped
' detail lists built for UI or log output.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace ZenleNor.Layout
	''' <summary>
	''' One internal finding produced by the runtime verifier.
	''' </summary>
	Friend NotInheritable Class DRAVOLIOSizeLayoutRuntimeVerificationFinding
		Friend ReadOnly Property Severity As DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity
		Friend ReadOnly Property Kind As DRAVOLIOSizeLayoutRuntimeVerificationFindingKind
		Friend ReadOnly Property Code As String
		Friend ReadOnly Property Message As String

		Friend Sub New(severity As DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity,
					   kind As DRAVOLIOSizeLayoutRuntimeVerificationFindingKind,
					   code As String,
					   message As String)
			Me._Severity = severity
			Me._Kind = kind
			' Nothing becomes an empty string before trimming, so Code and Message are never
			' Nothing and ToString can always concatenate them.
			Me._Code = (If(code, String.Empty)).Trim()
			Me._Message = (If(message, String.Empty)).Trim()
		End Sub

		Public Overrides Function ToString() As String
			' Fields are joined with " | " in a fixed order, giving lines such as "Warning |
			' <kind> | <code> | <message>".
			Return Severity.ToString() & " | " & Kind.ToString() & " | " & Code & " | " & Message
		End Function
	End Class

	''' <summary>
	''' Report returned by DRAVOLIOSizeLayoutRuntimeVerification.
	''' It summarizes pure Settings-driven Size/Layout probes for responsive bounds, runtime profiles,
	''' DPI metrics, tiny bounds, and hit/visual overflow contracts.
	''' </summary>
	Friend NotInheritable Class DRAVOLIOSizeLayoutRuntimeVerificationReport
		Private ReadOnly _findings As ReadOnlyCollection(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding)

		Friend Sub New(probeCount As Integer, findings As IEnumerable(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding))
			' A negative probe count is clamped to 0, and a count of 0 keeps IsVerified false.
			Me._ProbeCount = Math.Max(0, probeCount)

			' Findings go into a private list, so later changes to the caller's sequence do not
			' alter the report. A Nothing sequence yields an empty report, and Nothing entries are
			' dropped, so FindingCount can be lower than the number passed in.
			Dim list As New List(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding)()
			If findings IsNot Nothing Then
				For Each finding As DRAVOLIOSizeLayoutRuntimeVerificationFinding In findings
					If finding IsNot Nothing Then list.Add(finding)
				Next
			End If
			_findings = New ReadOnlyCollection(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding)(list)
		End Sub

		Friend ReadOnly Property ProbeCount As Integer

		Friend ReadOnly Property Findings As ReadOnlyCollection(Of DRAVOLIOSizeLayoutRuntimeVerificationFinding)
			Get
				Return _findings
			End Get
		End Property

		Friend ReadOnly Property FindingCount As Integer
			Get
				Return _findings.Count
			End Get
		End Property

		Friend ReadOnly Property ErrorCount As Integer
			Get
				Return CountBySeverity(DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity.[Error])
			End Get
		End Property

		Friend ReadOnly Property WarningCount As Integer
			Get
				Return CountBySeverity(DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity.Warning)
			End Get
		End Property

		Friend ReadOnly Property InfoCount As Integer
			Get
				Return CountBySeverity(DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity.Info)
			End Get
		End Property

		Friend ReadOnly Property IsVerified As Boolean
			Get
				' Having no errors is not enough, because at least one probe must have run. An
				' empty run with zero probes is therefore reported as unverified.
				Return ProbeCount > 0 AndAlso ErrorCount = 0
			End Get
		End Property

		Friend ReadOnly Property Summary As String
			Get
				' For example, 5 probes with 0 errors and 2 warnings gives "5 Size/Layout runtime
				' probe(s) passed with 2 monitored warning(s)."
				If IsVerified Then
					If WarningCount > 0 Then
						Return ProbeCount.ToString(CultureInfo.InvariantCulture) & " Size/Layout runtime probe(s) passed with " & WarningCount.ToString(CultureInfo.InvariantCulture) & " monitored warning(s)."
					End If

					Return ProbeCount.ToString(CultureInfo.InvariantCulture) & " Size/Layout runtime probe(s) passed across resolver modes, runtime profiles, DPI conversion, tiny bounds, and hit/visual overflow contracts."
				End If

				' This branch is also reached with zero probes and zero errors, which produces "0
				' blocking ... error(s) were found across 0 probe(s)."
				Return ErrorCount.ToString(CultureInfo.InvariantCulture) & " blocking Size/Layout runtime verification error(s) were found across " & ProbeCount.ToString(CultureInfo.InvariantCulture) & " probe(s)."
			End Get
		End Property

		''' <summary>Creates capped, stable finding strings for UI or headless inspection.</summary>
		Friend Function CreateFindingDetails(maxItems As Integer) As IReadOnlyList(Of String)
			Dim result As New List(Of String)()
			' A zero or negative maxItems gives an empty list. Otherwise the first maxItems
			' findings are returned in their stored order.
			Dim limit As Integer = Math.Max(0, maxItems)

			For Each finding As DRAVOLIOSizeLayoutRuntimeVerificationFinding In _findings
				If result.Count >= limit Then Exit For
				result.Add(finding.ToString())
			Next

			Return New ReadOnlyCollection(Of String)(result)
		End Function

		''' <summary>Creates visible summary details for Headless UI or logs.</summary>
		Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
			Dim result As New List(Of String)()
			result.Add("Probe count: " & ProbeCount.ToString(CultureInfo.InvariantCulture))
			result.Add("Errors: " & ErrorCount.ToString(CultureInfo.InvariantCulture))
			result.Add("Warnings: " & WarningCount.ToString(CultureInfo.InvariantCulture))
			result.Add("Info findings: " & InfoCount.ToString(CultureInfo.InvariantCulture))
			result.Add("Runtime proof: responsive resolver, DRAVOLIOSizeProfile propagation, DPI-to-bounds conversion, tiny/collapsed bounds, and hit/visual overflow facts were evaluated without UI allocation.")

			For Each finding As DRAVOLIOSizeLayoutRuntimeVerificationFinding In _findings
				' The limit of 16 includes the five header lines already added, so at most 11
				' Error or Warning findings appear. Info findings are never listed here.
				If finding.Severity <> DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity.Info AndAlso result.Count < 16 Then
					result.Add(finding.ToString())
				End If
			Next

			Return New ReadOnlyCollection(Of String)(result)
		End Function

		''' <summary>
		''' Each call scans the whole list. Summary can call this up to three times through
		''' IsVerified, WarningCount and ErrorCount.
		''' </summary>
		Private Function CountBySeverity(severity As DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity) As Integer
			Dim count As Integer = 0
			For Each finding As DRAVOLIOSizeLayoutRuntimeVerificationFinding In _findings
				If finding.Severity = severity Then count += 1
			Next
			Return count
		End Function
	End Class

End Namespace
