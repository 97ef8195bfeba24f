' Checks a virtualization options object field by field and collects every problem into a
' readiness report rather than stopping at the first one. Each failed check adds one Error finding
' tagged with one of the code constants below. The report also carries the option values back, so
' callers read the findings and the values from one object.
Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Virtualization

#Region "Options Gate"

    ''' <summary>
    ''' Validates declarative virtualization options and reports each invalid value as a finding.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationGate

        ''' <summary>
        ''' Each finding carries one of these codes, so a finding can be identified without parsing
        ''' its message text.
        ''' </summary>
        Friend Const MissingOptionsCode As String = "DRAVOLIOVirtualization.MissingOptions"
        Friend Const InvalidEstimatedExtentCode As String = "DRAVOLIOVirtualization.InvalidEstimatedExtent"
        Friend Const InvalidItemCountCode As String = "DRAVOLIOVirtualization.InvalidItemCount"
        Friend Const InvalidOverscanCode As String = "DRAVOLIOVirtualization.InvalidOverscan"
        Friend Const InvalidAxisCode As String = "DRAVOLIOVirtualization.InvalidAxis"
        Friend Const InvalidExtentStrategyCode As String = "DRAVOLIOVirtualization.InvalidExtentStrategy"

        ''' <summary>
        ''' The private constructor keeps the class static-only, and Evaluate is its entry point.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function Evaluate(options As DRAVOLIOVirtualizationOptions) As DRAVOLIOVirtualizationReadinessReport
            Dim findings As New List(Of DRAVOLIOVirtualizationReadinessFinding)()

            ' A null options object yields exactly one finding. Because there are no values to
            ' echo, the report gets a zero count, zero extent, zero overscan and the
            ' EstimatedWithMeasuredOverrides strategy.
            If options Is Nothing Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(MissingOptionsCode, "Virtualization options are required.", DRAVOLIOVirtualizationFindingSeverity.Error))
                Return New DRAVOLIOVirtualizationReadinessReport(0, 0.0F, 0, findings, DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides)
            Else
                ' The checks below are independent Ifs, so one options object can produce several
                ' findings. For example, a count of -1 with overscan -2 yields both
                ' InvalidItemCount and InvalidOverscan. A count of zero is accepted.
                If options.ItemCount < 0 Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(InvalidItemCountCode, "Item count must not be negative.", DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                If Not DRAVOLIOVirtualizationNumericGuard.IsFinitePositive(options.EstimatedItemExtentPx) Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(InvalidEstimatedExtentCode, "Estimated item extent must be a finite value greater than zero.", DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                If options.OverscanItemCount < 0 Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(InvalidOverscanCode, "Overscan count must not be negative.", DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                ' Enum.IsDefined catches integers cast into the enum type that match no declared
                ' member.
                If Not [Enum].IsDefined(GetType(DRAVOLIOVirtualizationAxis), options.Axis) Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(InvalidAxisCode, "Virtualization axis must be a defined DRAVOLIOVirtualizationAxis value.", DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                If Not [Enum].IsDefined(GetType(DRAVOLIOVirtualizationExtentStrategy), options.ExtentStrategy) Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(InvalidExtentStrategyCode, "Virtualization extent strategy must be a defined DRAVOLIOVirtualizationExtentStrategy value.", DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                ' Values pass through unchanged even when a check failed, so the report can hold a
                ' negative count next to the finding that flags it.
                Return New DRAVOLIOVirtualizationReadinessReport(options.ItemCount, options.EstimatedItemExtentPx, options.OverscanItemCount, findings, options.ExtentStrategy)
            End If
        End Function

    End Class

#End Region

End Namespace
