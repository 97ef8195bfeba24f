' Manages the pointer-capture reference held by the caller, which is passed ByRef so these shared
' methods can change it directly. Setting capture accepts only a control the routing predicate
' approves, and cancelling clears the reference before the old owner is told.
Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming

Namespace ZenleNor.Controls

    Friend NotInheritable Class DRAVOLIOControlsCaptureService
        Private Sub New()
        End Sub

        Friend Shared Sub SetCapturedControl(ByRef capturedControl As DRAVOLIOControlBase,
                                             requestedControl As DRAVOLIOControlBase,
                                             canRoutePointerTo As Func(Of DRAVOLIOControlBase, Boolean))
            Dim newOwner As DRAVOLIOControlBase = requestedControl
            ' A requested control is kept only when a predicate exists and returns True for it;
            ' with no predicate, any request clears capture.
            If newOwner IsNot Nothing AndAlso (canRoutePointerTo Is Nothing OrElse Not canRoutePointerTo(newOwner)) Then
                newOwner = Nothing
            End If

            If Not ReferenceEquals(capturedControl, newOwner) Then
                capturedControl = newOwner
            End If
        End Sub

        Friend Shared Sub CancelPointerCapture(ByRef capturedControl As DRAVOLIOControlBase,
                                               ctx As JalriRexContext)
            If capturedControl Is Nothing Then
                Return
            End If

            Dim old = capturedControl
            ' Cleared before MouseCancelInternal runs, so capture ends even when that handler
            ' throws.
            capturedControl = Nothing
            Try
                old.MouseCancelInternal(ctx)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "ControlsLayer.Capture.Cancel", "CancelPointerCapture", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\Controls\Core\Services\DRAVOLIOControlsCaptureService.vb", 45)
            End Try
        End Sub
    End Class

End Namespace
