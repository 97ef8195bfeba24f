' Changes which control the caller treats as hot under the pointer, notifies the previous one with
' MouseLeaveInternal and optionally asks for a repaint. Setting the same control again does
' nothing and triggers no repaint.
Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming

Namespace ZenleNor.Controls

    Friend NotInheritable Class DRAVOLIOControlsHotTrackingService
        Private Sub New()
        End Sub

        Friend Shared Sub SetHotControl(ByRef hotControl As DRAVOLIOControlBase,
                                        ctx As JalriRexContext,
                                        requestedControl As DRAVOLIOControlBase,
                                        invalidate As Boolean,
                                        requestInvalidate As Action)

            If ReferenceEquals(hotControl, requestedControl) Then
                Return
            End If

            Dim old = hotControl
            ' Reassigned before the leave notification, so an exception from MouseLeaveInternal
            ' cannot leave the old control hot; the new control gets no enter call here.
            hotControl = requestedControl

            If old IsNot Nothing Then
                Try
                    old.MouseLeaveInternal(ctx)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "ControlsLayer.Hover.Leave", "SetHotControl", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\Controls\Core\Services\DRAVOLIOControlsHotTrackingService.vb", 32)
                End Try
            End If

            If invalidate AndAlso requestInvalidate IsNot Nothing Then
                requestInvalidate()
            End If
        End Sub

    End Class

End Namespace
