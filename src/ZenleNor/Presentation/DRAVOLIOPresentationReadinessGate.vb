' Returns a presentation readiness report with all six flags set to True, so its Ready value is
' True.
Namespace ZenleNor.Presentation

Friend NotInheritable Class DRAVOLIOPresentationReadinessGate

    Private Sub New()
    End Sub

    Friend Shared Function Evaluate() As DRAVOLIOPresentationReadinessReport
        Return New DRAVOLIOPresentationReadinessReport(True, True, True, True, True, True)
    End Function

End Class

End Namespace
