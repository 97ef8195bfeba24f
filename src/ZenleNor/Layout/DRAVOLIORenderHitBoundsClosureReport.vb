' Holds the findings of a render/hit-bounds closure check and turns them into a pass/fail verdict
' and text lines. Each finding is an immutable record built through one of three severity
' factories. The report copies the findings once at construction and recomputes its error, warning
' and info counts by scanning that copy on every access. IsClosed, Summary, CreateFindingDetails
' and CreateSummaryDetails all read the same stored list, so the text they produce agrees with the
' counts.
Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace ZenleNor.Layout

    '''<summary>
    '''One render/hit-bounds closure finding.
    '''</summary>
    Friend NotInheritable Class DRAVOLIORenderHitBoundsClosureFinding
        Friend ReadOnly Property Severity As DRAVOLIORenderHitBoundsClosureFindingSeverity
        Friend ReadOnly Property Kind As DRAVOLIORenderHitBoundsClosureFindingKind
        Friend ReadOnly Property Code As String
        Friend ReadOnly Property Subject As String
        Friend ReadOnly Property Message As String

        ''' <summary>
        ''' Null code, subject or message becomes an empty string and all three are trimmed, so
        ''' ToString never prints a null and codes compare without padding. The constructor is
        ''' private, so every finding goes through Error, Warning or Info and carries the matching
        ''' severity.
        ''' </summary>
        Private Sub New(severity As DRAVOLIORenderHitBoundsClosureFindingSeverity, kind As DRAVOLIORenderHitBoundsClosureFindingKind, code As String, subject As String, message As String)
            Me.Severity = severity
            Me.Kind = kind
            Me.Code = If(code, String.Empty).Trim()
            Me.Subject = If(subject, String.Empty).Trim()
            Me.Message = If(message, String.Empty).Trim()
        End Sub

        Friend Shared Function [Error](kind As DRAVOLIORenderHitBoundsClosureFindingKind, code As String, subject As String, message As String) As DRAVOLIORenderHitBoundsClosureFinding
            Return New DRAVOLIORenderHitBoundsClosureFinding(DRAVOLIORenderHitBoundsClosureFindingSeverity.Error, kind, code, subject, message)
        End Function

        Friend Shared Function Warning(kind As DRAVOLIORenderHitBoundsClosureFindingKind, code As String, subject As String, message As String) As DRAVOLIORenderHitBoundsClosureFinding
            Return New DRAVOLIORenderHitBoundsClosureFinding(DRAVOLIORenderHitBoundsClosureFindingSeverity.Warning, kind, code, subject, message)
        End Function

        Friend Shared Function Info(kind As DRAVOLIORenderHitBoundsClosureFindingKind, code As String, subject As String, message As String) As DRAVOLIORenderHitBoundsClosureFinding
            Return New DRAVOLIORenderHitBoundsClosureFinding(DRAVOLIORenderHitBoundsClosureFindingSeverity.Info, kind, code, subject, message)
        End Function

        ''' <summary>
        ''' Joins the enum names and the three texts with " | "; an error with code "X" and an empty
        ''' subject prints as "Error | &lt;kind&gt; | X |  | &lt;message&gt;", with two spaces where
        ''' the subject would be.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Severity.ToString() & " | " & Kind.ToString() & " | " & Code & " | " & Subject & " | " & Message
        End Function
    End Class

    '''<summary>
    '''Blocking readout for render/hit-bounds closure.
    '''</summary>
    Friend NotInheritable Class DRAVOLIORenderHitBoundsClosureReport
        Private ReadOnly _findings As ReadOnlyCollection(Of DRAVOLIORenderHitBoundsClosureFinding)

        ''' <summary>
        ''' Negative counts are clamped to zero and null findings are dropped. The findings are
        ''' copied into a private list before wrapping, so later changes to the caller's sequence do
        ''' not reach the report. A null sequence yields an empty report.
        ''' </summary>
        Friend Sub New(probeCount As Integer, registeredVisualControlCount As Integer, hitOverrideCount As Integer, findings As IEnumerable(Of DRAVOLIORenderHitBoundsClosureFinding))
            Me.ProbeCount = Math.Max(0, probeCount)
            Me.RegisteredVisualControlCount = Math.Max(0, registeredVisualControlCount)
            Me.HitOverrideCount = Math.Max(0, hitOverrideCount)

            Dim items As New List(Of DRAVOLIORenderHitBoundsClosureFinding)()
            If findings IsNot Nothing Then
                For Each item In findings
                    If item IsNot Nothing Then items.Add(item)
                Next
            End If

            _findings = New ReadOnlyCollection(Of DRAVOLIORenderHitBoundsClosureFinding)(items)
        End Sub

        Friend ReadOnly Property ProbeCount As Integer
        Friend ReadOnly Property RegisteredVisualControlCount As Integer
        Friend ReadOnly Property HitOverrideCount As Integer
        Friend ReadOnly Property Findings As ReadOnlyCollection(Of DRAVOLIORenderHitBoundsClosureFinding)
            Get
                Return _findings
            End Get
        End Property

        Friend ReadOnly Property ErrorCount As Integer
            Get
                Return CountBySeverity(DRAVOLIORenderHitBoundsClosureFindingSeverity.[Error])
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return CountBySeverity(DRAVOLIORenderHitBoundsClosureFindingSeverity.Warning)
            End Get
        End Property

        Friend ReadOnly Property InfoCount As Integer
            Get
                Return CountBySeverity(DRAVOLIORenderHitBoundsClosureFindingSeverity.Info)
            End Get
        End Property

        ''' <summary>
        ''' Closed needs at least one probe and no Error findings; warnings and info findings do not
        ''' block. With ProbeCount 0 the report stays open even with no findings, so an empty run
        ''' never passes.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return ProbeCount > 0 AndAlso ErrorCount = 0
            End Get
        End Property

        Friend ReadOnly Property Summary As String
            Get
                If IsClosed Then
                    Return ProbeCount.ToString(CultureInfo.InvariantCulture) & " render/hit-bounds probe(s) closed. " &
                        RegisteredVisualControlCount.ToString(CultureInfo.InvariantCulture) & " registered visual control(s) remain routed through DRAVOLIOControlBase geometry; " &
                        HitOverrideCount.ToString(CultureInfo.InvariantCulture) & " control(s) add custom hit behavior on top of the base HitBounds route."
                End If

                ' Reached whenever IsClosed is false, including the zero-probe case, which prints
                ' "0 blocking render/hit-bounds closure error(s) were found across 0 probe(s)."
                Return ErrorCount.ToString(CultureInfo.InvariantCulture) & " blocking render/hit-bounds closure error(s) were found across " & ProbeCount.ToString(CultureInfo.InvariantCulture) & " probe(s)."
            End Get
        End Property

        ''' <summary>
        ''' Returns at most maxItems finding lines in stored order, info findings included; zero or
        ''' negative maxItems gives an empty list. For example, 5 findings with maxItems 3 yields
        ''' the first three.
        ''' </summary>
        Friend Function CreateFindingDetails(maxItems As Integer) As IReadOnlyList(Of String)
            Dim items As New List(Of String)()
            Dim max = Math.Max(0, maxItems)
            For Each item In _findings
                If items.Count >= max Then Exit For
                items.Add(item.ToString())
            Next

            Return New ReadOnlyCollection(Of String)(items)
        End Function

        Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
            Dim items As New List(Of String)()
            items.Add("Probe count: " & ProbeCount.ToString(CultureInfo.InvariantCulture))
            items.Add("Registered visual controls: " & RegisteredVisualControlCount.ToString(CultureInfo.InvariantCulture))
            items.Add("Custom HitTest overrides: " & HitOverrideCount.ToString(CultureInfo.InvariantCulture))
            items.Add("Errors: " & ErrorCount.ToString(CultureInfo.InvariantCulture))
            items.Add("Warnings: " & WarningCount.ToString(CultureInfo.InvariantCulture))
            items.Add("Proof chain: DRAVOLIOLayoutSlot.VisualBounds controls render culling, DRAVOLIOLayoutSlot.OuterBounds is passed to Render, DRAVOLIOLayoutSlot.HitBounds controls pointer hit-testing, and ClipBounds guards both render/hit routing.")

            ' Info findings are left out, and the loop stops once the list holds 18 lines; with
            ' the six fixed lines above, at most 12 error or warning findings are listed, in
            ' stored order.
            For Each item In _findings
                If item.Severity = DRAVOLIORenderHitBoundsClosureFindingSeverity.Info Then Continue For
                If items.Count >= 18 Then Exit For
                items.Add(item.ToString())
            Next

            Return New ReadOnlyCollection(Of String)(items)
        End Function

        ''' <summary>
        ''' Linear scan over the stored findings, called by each count property on every read, so
        ''' IsClosed and Summary rescan the list each time they are evaluated.
        ''' </summary>
        Private Function CountBySeverity(severity As DRAVOLIORenderHitBoundsClosureFindingSeverity) As Integer
            Dim count As Integer = 0
            For Each item In _findings
                If item.Severity = severity Then count += 1
            Next
            Return count
        End Function
    End Class

End Namespace
