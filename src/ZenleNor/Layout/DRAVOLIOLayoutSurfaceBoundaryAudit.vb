' Builds a report on whether layout surface geometry is resolved apart from the rendering layer's
' role vocabulary. BuildCurrent passes two fixed facts and the eight expected roles to
' BuildFromFacts. BuildFromFacts resolves metrics for each role at Default density, rejects
' negative insets and records each covered role once. It then derives a single status and its
' summary text. ResolveStatus checks conditions in a fixed priority, so only the first failing one
' is reported. Nothing is stored between calls, and each call builds a new report.
Imports ZenleNor.Layout

Namespace ZenleNor.Layout
    ''' <summary>
    ''' Internal SizeLayout-to-render-consumer boundary audit.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutSurfaceBoundaryAudit
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Both boolean facts are passed as True, so on this path the status depends only on role
        ''' coverage and metric validity.
        ''' </summary>
        Friend Shared Function BuildCurrent() As DRAVOLIOLayoutSurfaceBoundaryReport
            Return BuildFromFacts(True, True, CreateExpectedRoles())
        End Function

        ''' <summary>
        ''' Callers may pass their own roles, and duplicates are allowed. Nothing marks the metrics
        ''' invalid and leaves coverage empty; when both facts are True that yields
        ''' BlockedByIncompleteRoleCoverage, because coverage outranks metrics.
        ''' </summary>
        Friend Shared Function BuildFromFacts(hasNeutralLayoutSurfaceRole As Boolean,
                                              hasNoRenderingSurfaceRoleDependency As Boolean,
                                              expectedRoles As IEnumerable(Of DRAVOLIOLayoutSurfaceRole)) As DRAVOLIOLayoutSurfaceBoundaryReport
            Dim coveredRoles As New List(Of DRAVOLIOLayoutSurfaceRole)()
            Dim hasValidSurfaceMetrics = True

            If expectedRoles Is Nothing Then
                hasValidSurfaceMetrics = False
            Else
                For Each role In expectedRoles
                    ' Density is fixed to Default, which falls to the 1.0 gap scale, so this
                    ' checks the unscaled base geometry only.
                    Dim metrics = DRAVOLIOLayoutSurfaceResolver.Resolve(role, DRAVOLIOControlDensity.Default)
                    If metrics Is Nothing Then
                        hasValidSurfaceMetrics = False
                    ElseIf role <> DRAVOLIOLayoutSurfaceRole.Unknown Then
                        ' A single negative component in either inset is enough to mark all
                        ' metrics invalid.
                        If HasInvalidInset(metrics.ContentInset) OrElse HasInvalidInset(metrics.VisualOverflowInset) Then
                            hasValidSurfaceMetrics = False
                        End If
                    End If

                    ' The Contains check keeps the list distinct, so a role passed twice appears
                    ' once in the report.
                    If Not coveredRoles.Contains(role) Then
                        coveredRoles.Add(role)
                    End If
                Next
            End If

            ' Complete coverage needs all eight named roles whatever list was passed; extra roles
            ' such as Unknown neither help nor hurt.
            Dim hasCompleteLayoutSurfaceRoleCoverage = coveredRoles.Contains(DRAVOLIOLayoutSurfaceRole.Dialog) AndAlso
                                                      coveredRoles.Contains(DRAVOLIOLayoutSurfaceRole.PanelShell) AndAlso
                                                      coveredRoles.Contains(DRAVOLIOLayoutSurfaceRole.FilePicker) AndAlso
                                                      coveredRoles.Contains(DRAVOLIOLayoutSurfaceRole.Toast) AndAlso
                                                      coveredRoles.Contains(DRAVOLIOLayoutSurfaceRole.DropDown) AndAlso
                                                      coveredRoles.Contains(DRAVOLIOLayoutSurfaceRole.Popup) AndAlso
                                                      coveredRoles.Contains(DRAVOLIOLayoutSurfaceRole.Card) AndAlso
                                                      coveredRoles.Contains(DRAVOLIOLayoutSurfaceRole.Control)

            Dim status = ResolveStatus(
                hasNeutralLayoutSurfaceRole,
                hasNoRenderingSurfaceRoleDependency,
                hasCompleteLayoutSurfaceRoleCoverage,
                hasValidSurfaceMetrics)

            Return New DRAVOLIOLayoutSurfaceBoundaryReport(
                status,
                hasNeutralLayoutSurfaceRole,
                hasNoRenderingSurfaceRoleDependency,
                hasCompleteLayoutSurfaceRoleCoverage,
                hasValidSurfaceMetrics,
                coveredRoles,
                ResolveSummary(status))
        End Function

        ''' <summary>
        ''' The Horizontal and Vertical values are tested along with the four sides, and a negative
        ''' value in any of them fails the inset.
        ''' </summary>
        Private Shared Function HasInvalidInset(inset As DRAVOLIOLayoutInset) As Boolean
            Return inset.Left < 0.0F OrElse
                   inset.Top < 0.0F OrElse
                   inset.Right < 0.0F OrElse
                   inset.Bottom < 0.0F OrElse
                   inset.Horizontal < 0.0F OrElse
                   inset.Vertical < 0.0F
        End Function

        ''' <summary>
        ''' This list must keep the same roles that the coverage check in BuildFromFacts requires,
        ''' or BuildCurrent reports incomplete coverage.
        ''' </summary>
        Private Shared Function CreateExpectedRoles() As IReadOnlyList(Of DRAVOLIOLayoutSurfaceRole)
            Return New List(Of DRAVOLIOLayoutSurfaceRole) From {
                DRAVOLIOLayoutSurfaceRole.Dialog,
                DRAVOLIOLayoutSurfaceRole.PanelShell,
                DRAVOLIOLayoutSurfaceRole.FilePicker,
                DRAVOLIOLayoutSurfaceRole.Toast,
                DRAVOLIOLayoutSurfaceRole.DropDown,
                DRAVOLIOLayoutSurfaceRole.Popup,
                DRAVOLIOLayoutSurfaceRole.Card,
                DRAVOLIOLayoutSurfaceRole.Control
            }
        End Function

        ''' <summary>
        ''' The order of checks sets the priority: rendering vocabulary first, then coverage, then
        ''' metrics. A missing role together with a negative inset reports only
        ''' BlockedByIncompleteRoleCoverage.
        ''' </summary>
        Private Shared Function ResolveStatus(hasNeutralLayoutSurfaceRole As Boolean,
                                              hasNoRenderingSurfaceRoleDependency As Boolean,
                                              hasCompleteLayoutSurfaceRoleCoverage As Boolean,
                                              hasValidSurfaceMetrics As Boolean) As DRAVOLIOLayoutSurfaceBoundaryStatus
            If Not hasNeutralLayoutSurfaceRole OrElse Not hasNoRenderingSurfaceRoleDependency Then Return DRAVOLIOLayoutSurfaceBoundaryStatus.BlockedByRenderingVocabulary
            If Not hasCompleteLayoutSurfaceRoleCoverage Then Return DRAVOLIOLayoutSurfaceBoundaryStatus.BlockedByIncompleteRoleCoverage
            If Not hasValidSurfaceMetrics Then Return DRAVOLIOLayoutSurfaceBoundaryStatus.BlockedByInvalidMetrics
            Return DRAVOLIOLayoutSurfaceBoundaryStatus.Complete
        End Function

        ''' <summary>
        ''' Case Else handles BlockedByInvalidMetrics and any other status, so a status added later
        ''' gets the invalid-metrics text until it has its own case.
        ''' </summary>
        Private Shared Function ResolveSummary(status As DRAVOLIOLayoutSurfaceBoundaryStatus) As String
            Select Case status
                Case DRAVOLIOLayoutSurfaceBoundaryStatus.Complete
                    Return "SizeLayout surface geometry is resolved through DRAVOLIOLayoutSurfaceRole; Rendering/SurfaceVisual roles remain outside the SizeLayout resolver boundary."
                Case DRAVOLIOLayoutSurfaceBoundaryStatus.BlockedByRenderingVocabulary
                    Return "SizeLayout surface geometry is blocked because a Rendering/SurfaceVisual role vocabulary leaked into the SizeLayout resolver boundary."
                Case DRAVOLIOLayoutSurfaceBoundaryStatus.BlockedByIncompleteRoleCoverage
                    Return "SizeLayout surface geometry is blocked because one or more layout surface roles are not covered."
                Case Else
                    Return "SizeLayout surface geometry is blocked because one or more layout surface roles resolved invalid metrics."
            End Select
        End Function
    End Class
End Namespace
