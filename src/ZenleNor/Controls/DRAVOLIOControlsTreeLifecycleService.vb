' Connects a control to a host and its shared callbacks, and disconnects it again, including any
' child layer the control owns. On attach, runtime services are bound before Attach is called, and
' then the child layer receives its invalidate callback, runtime services, host and focus
' forwarder. On detach, the layer's host, services and forwarder are cleared before Detach is
' called. A separate pair of methods installs and removes focus request callbacks recursively
' across children and child layers.
Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming

Namespace ZenleNor.Controls

    Friend NotInheritable Class DRAVOLIOControlsTreeLifecycleService
        Private Sub New()
        End Sub

        Friend Shared Sub AttachControlTree(control As DRAVOLIOControlBase,
                                            host As ThemeHost,
                                            requestInvalidate As Action,
                                            focusForwarder As Action(Of DRAVOLIOControlBase),
                                            runtimeServices As DRAVOLIOControlRuntimeServices)

            ' Both a control and a host are required; otherwise nothing is bound or attached.
            If control Is Nothing OrElse host Is Nothing Then Return
            ' Bound before Attach runs, so code inside Attach can already reach the runtime
            ' services.
            BindRuntimeServicesTree(control, runtimeServices)
            Try
                control.Attach(host, requestInvalidate)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "ControlsLayer.Tree.Attach", "AttachControlTree", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\Controls\Core\Services\DRAVOLIOControlsTreeLifecycleService.vb", 31)
            End Try
            ' Still runs when Attach threw, since that exception was caught above.
            If control.HasChildLayerInternal() Then
                control.ChildLayerInternal.SetInvalidate(requestInvalidate)
                control.ChildLayerInternal.SetRuntimeServices(runtimeServices)
                control.ChildLayerInternal.SetHost(host)
                control.ChildLayerInternal.SetFocusForwarder(focusForwarder)
            End If

        End Sub

        Friend Shared Sub DetachControlTree(control As DRAVOLIOControlBase)
            If control Is Nothing Then
                Return
            End If

            ' The layer is cut from the host before the control's own Detach runs.
            If control.HasChildLayerInternal() Then
                control.ChildLayerInternal.SetHost(Nothing)
                control.ChildLayerInternal.SetRuntimeServices(Nothing)
                control.ChildLayerInternal.SetFocusForwarder(Nothing)
            End If
            Try
                control.Detach()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "ControlsLayer.Tree.Detach", "DetachControlTree", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\Controls\Core\Services\DRAVOLIOControlsTreeLifecycleService.vb", 54)
            End Try
        End Sub

        Friend Shared Sub BindRuntimeServicesTree(
    control As DRAVOLIOControlBase,
    runtimeServices As DRAVOLIOControlRuntimeServices)

            If control Is Nothing Then
                Return
            End If

            ' Sets the services on the given control only; its children are not visited here.
            control.SetRuntimeServicesInternal(runtimeServices)
        End Sub

        Friend Shared Sub InstallFocusRequestTree(
    control As DRAVOLIOControlBase,
    focusForwarder As Action(Of DRAVOLIOControlBase))

            If control Is Nothing Then
                Return
            End If

            ' Each control gets the forwarder and its children follow depth first; a child layer
            ' receives it through SetFocusForwarder and is not walked here;
            ' UninstallFocusRequestTree mirrors this with Nothing.
            control.SetFocusRequestCallbackInternal(focusForwarder)

            For Each child In control.GetChildrenSnapshotInternal()
                InstallFocusRequestTree(child, focusForwarder)
            Next

            If control.HasChildLayerInternal() Then
                control.ChildLayerInternal.SetFocusForwarder(focusForwarder)
            End If
        End Sub
        Friend Shared Sub UninstallFocusRequestTree(control As DRAVOLIOControlBase)
            If control Is Nothing Then
                Return
            End If

            control.SetFocusRequestCallbackInternal(Nothing)

            For Each child In control.GetChildrenSnapshotInternal()
                UninstallFocusRequestTree(child)
            Next

            If control.HasChildLayerInternal() Then
                control.ChildLayerInternal.SetFocusForwarder(Nothing)
            End If
        End Sub

    End Class


End Namespace
