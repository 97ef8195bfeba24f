' Builds an immutable audit report: each finding carries a severity plus a trimmed code, element
' name and message, and the report holds those findings alongside four descriptor and item counts
' clamped at zero. Null findings are dropped when the report is built. The error and warning
' tallies are recomputed by scanning the list each time they are read, and closure is decided from
' the counts plus a zero error tally. Two text views serve output: a capped list of every finding,
' and a summary block of five fixed lines followed by non-Info findings. Because the constructor
' is private, callers create findings only through the Info, Warning and Error factories.
Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace ZenleNor.Layout

    ''' <summary>
    ''' Immutable audit finding for the Size/Layout element closure route.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutElementClosureFinding

        ''' <summary>
        ''' Each of the three factories routes here with its own severity. Every text field passes
        ''' through NormalizeText, so Code, ElementName and Message are never null once the finding
        ''' exists.
        ''' </summary>
        Private Sub New(severity As DRAVOLIOSizeLayoutElementClosureFindingSeverity,
                        code As String,
                        elementName As String,
                        message As String)
            Me.Severity = severity
            Me.Code = NormalizeText(code)
            Me.ElementName = NormalizeText(elementName)
            Me.Message = NormalizeText(message)
        End Sub

        Friend ReadOnly Property Severity As DRAVOLIOSizeLayoutElementClosureFindingSeverity
        Friend ReadOnly Property Code As String
        Friend ReadOnly Property ElementName As String
        Friend ReadOnly Property Message As String

        Friend Shared Function Info(code As String,
                                    elementName As String,
                                    message As String) As DRAVOLIOSizeLayoutElementClosureFinding
            Return New DRAVOLIOSizeLayoutElementClosureFinding(DRAVOLIOSizeLayoutElementClosureFindingSeverity.Info, code, elementName, message)
        End Function

        Friend Shared Function Warning(code As String,
                                       elementName As String,
                                       message As String) As DRAVOLIOSizeLayoutElementClosureFinding
            Return New DRAVOLIOSizeLayoutElementClosureFinding(DRAVOLIOSizeLayoutElementClosureFindingSeverity.Warning, code, elementName, message)
        End Function

        Friend Shared Function [Error](code As String,
                                      elementName As String,
                                      message As String) As DRAVOLIOSizeLayoutElementClosureFinding
            Return New DRAVOLIOSizeLayoutElementClosureFinding(DRAVOLIOSizeLayoutElementClosureFindingSeverity.Error, code, elementName, message)
        End Function

        ''' <summary>
        ''' Joins the enum name and the three texts with " | ". For example, Warning with code "C1",
        ''' element "Grid" and message "m" gives "Warning | C1 | Grid | m".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Severity.ToString() & " | " & Code & " | " & ElementName & " | " & Message
        End Function

        ''' <summary>
        ''' A null value becomes an empty string before Trim runs, which avoids a
        ''' NullReferenceException; surrounding whitespace is removed.
        ''' </summary>
        Private Shared Function NormalizeText(value As String) As String
            Return (If(value, String.Empty)).Trim()
        End Function

    End Class

    ''' <summary>
    ''' Friend audit result for element-level Size/Layout completion.
    ''' It does not create a registry; it audits the single source already present in:
    ''' DRAVOLIOComponentRegistry -> DRAVOLIOControlDescriptor -> helper routes.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutElementClosureReport

        ''' <summary>
        ''' Assigned once in the constructor as a read-only wrapper around a private list, so the
        ''' report's contents stay fixed afterwards.
        ''' </summary>
        Private ReadOnly _findings As IReadOnlyList(Of DRAVOLIOSizeLayoutElementClosureFinding)

        Friend Sub New(descriptorCount As Integer,
                       controlDescriptorCount As Integer,
                       responsiveItemCount As Integer,
                       extraResponsiveProofCount As Integer,
                       findings As IEnumerable(Of DRAVOLIOSizeLayoutElementClosureFinding))
            ' Negative inputs are stored as zero, e.g. -3 becomes 0, so IsClosed and Summary never
            ' see negative counts.
            Me.DescriptorCount = Math.Max(0, descriptorCount)
            Me.ControlDescriptorCount = Math.Max(0, controlDescriptorCount)
            Me.ResponsiveItemCount = Math.Max(0, responsiveItemCount)
            Me.ExtraResponsiveProofCount = Math.Max(0, extraResponsiveProofCount)

            ' Copies into a new list and skips null entries, so later changes to the caller's
            ' sequence do not reach the report. A null sequence yields an empty report.
            Dim items As New List(Of DRAVOLIOSizeLayoutElementClosureFinding)()
            If findings IsNot Nothing Then
                For Each item In findings
                    If item IsNot Nothing Then
                        items.Add(item)
                    End If
                Next
            End If

            _findings = New ReadOnlyCollection(Of DRAVOLIOSizeLayoutElementClosureFinding)(items)
        End Sub

        Friend ReadOnly Property DescriptorCount As Integer
        Friend ReadOnly Property ControlDescriptorCount As Integer
        Friend ReadOnly Property ResponsiveItemCount As Integer
        Friend ReadOnly Property ExtraResponsiveProofCount As Integer
        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIOSizeLayoutElementClosureFinding)
            Get
                Return _findings
            End Get
        End Property

        Friend ReadOnly Property FindingCount As Integer
            Get
                Return Findings.Count
            End Get
        End Property

        ''' <summary>
        ''' Computed by scanning the list on each read. Info findings are counted by neither this
        ''' tally nor WarningCount.
        ''' </summary>
        Friend ReadOnly Property ErrorCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOSizeLayoutElementClosureFindingSeverity.[Error])
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOSizeLayoutElementClosureFindingSeverity.Warning)
            End Get
        End Property

        ''' <summary>
        ''' Closure needs at least one descriptor and one control descriptor, at least as many
        ''' responsive items as descriptors, and no errors; warnings do not block it, and
        ''' ExtraResponsiveProofCount plays no part. Example: 10 descriptors, 4 control descriptors,
        ''' 9 responsive items and 0 errors gives False, because 9 is less than 10.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return DescriptorCount > 0 AndAlso
                       ControlDescriptorCount > 0 AndAlso
                       ResponsiveItemCount >= DescriptorCount AndAlso
                       ErrorCount = 0
            End Get
        End Property

        ''' <summary>
        ''' Invariant culture keeps the digits identical in every locale. The extra proof count and
        ''' Info findings are not shown.
        ''' </summary>
        Friend ReadOnly Property Summary As String
            Get
                Return "Size/Layout element closure: " &
                       DescriptorCount.ToString(CultureInfo.InvariantCulture) & " descriptor(s), " &
                       ControlDescriptorCount.ToString(CultureInfo.InvariantCulture) & " control descriptor(s), " &
                       ResponsiveItemCount.ToString(CultureInfo.InvariantCulture) & " responsive item(s), " &
                       ErrorCount.ToString(CultureInfo.InvariantCulture) & " error(s), " &
                       WarningCount.ToString(CultureInfo.InvariantCulture) & " warning(s)."
            End Get
        End Property

        Friend Function CreateFindingDetails(maxCount As Integer) As IReadOnlyList(Of String)
            Dim result As New List(Of String)()
            ' A maxCount below 1 is treated as 1. For example, maxCount 0 with three findings
            ' returns one line. All severities are included, in list order.
            Dim limit As Integer = Math.Max(1, maxCount)

            For Each finding In Findings
                If finding Is Nothing Then Continue For
                result.Add(finding.ToString())
                If result.Count >= limit Then
                    Exit For
                End If
            Next

            Return New ReadOnlyCollection(Of String)(result)
        End Function

        ''' <summary>
        ''' Starts with five fixed lines, the Summary and four route statements, and then appends
        ''' findings.
        ''' </summary>
        Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
            Dim result As New List(Of String) From {
                Summary,
                "Registry route: DRAVOLIOComponentRegistry.Components is the single source of component identity.",
                "Measurement route: every registered DRAVOLIOControlBase descriptor must implement IMASIntrinsicSizeContract.",
                "Composition fallback route: every registered DRAVOLIOControlBase descriptor must implement Friend-only IMASLayoutParticipant.",
                "Responsive route: every descriptor must have a matching DRAVOLIOResponsiveLayoutConsumptionAudit item; extra family proof items are monitored, not alternate registries."
            }

            For Each finding In Findings
                ' Info findings are skipped here.
                If finding Is Nothing OrElse finding.Severity = DRAVOLIOSizeLayoutElementClosureFindingSeverity.Info Then Continue For
                ' The check runs before each add, so the result never exceeds 16 lines. That
                ' leaves room for at most 11 findings after the five fixed lines.
                If result.Count >= 16 Then Exit For
                result.Add(finding.ToString())
            Next

            Return New ReadOnlyCollection(Of String)(result)
        End Function

        ''' <summary>
        ''' Shared by ErrorCount and WarningCount; it matches exact severity only.
        ''' </summary>
        Private Function CountBySeverity(severity As DRAVOLIOSizeLayoutElementClosureFindingSeverity) As Integer
            Dim total As Integer = 0
            For Each item In Findings
                If item IsNot Nothing AndAlso item.Severity = severity Then
                    total += 1
                End If
            Next
            Return total
        End Function

    End Class

End Namespace
