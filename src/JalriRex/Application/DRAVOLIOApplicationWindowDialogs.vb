' Gives application code one entry point for message boxes and floating panels on a Skia root
' host. Each call runs its owner key through NormalizeOwnerKey, so a blank key falls back to the
' shared dialog owner. It then hands a request to the root host, which owns the float runtime. The
' confirm helpers wrap the caller's callbacks in a close handler that reads the MessageBoxResult
' in the close args and picks accepted or cancelled before onClosed runs. ShowPanel maps
' application-level policy, shield and result types onto float-runtime types, while ShowPanelCore
' takes those float types as they are.
Imports System
Imports System.Collections.Generic

Imports JalriRex.Components
Imports JalriRex.FloatRuntime
Imports JalriRex.Host
Imports JalriRex.Theming

Namespace JalriRex.Application

    ''' <summary>
    ''' The only field is the root host reference, so every call builds its request from its own
    ''' arguments and is independent of earlier calls on the same instance.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowDialogs

        ''' <summary>
        ''' Owner key used when callers pass Nothing, an empty key or an all-whitespace key. Every
        ''' dialog that omits an owner therefore reaches the float runtime under this one owner.
        ''' </summary>
        Private Const DefaultOwnerKey As String = "DRAVOLIO.Application.Dialogs"

        ''' <summary>
        ''' Root host that shows the floats, supplies the surface viewport and repaints. It is set
        ''' once in the constructor and is never Nothing afterwards.
        ''' </summary>
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost

        Friend Sub New(ByVal rootHost As DRAVOLIOSkiaRootHost)
            ' Checked once here so the other members can dereference _rootHost without their own
            ' checks.
            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            _rootHost = rootHost
        End Sub

        ''' <summary>
        ''' Wraps Confirm and turns its MessageBox result into callbacks. OK or Yes runs onAccepted.
        ''' Any other outcome runs onCancelled, including a close with no result or a value that is
        ''' not a MessageBoxResult. onClosed then runs last with the raw args, so each call of the
        ''' close handler runs exactly one of onAccepted and onCancelled, followed by onClosed.
        ''' </summary>
        Public Function ConfirmAction(ByVal title As String,
                                     ByVal message As String,
                                     Optional ByVal detail As String = "",
                                     Optional ByVal ownerKey As String = DefaultOwnerKey,
                                     Optional ByVal onAccepted As Action = Nothing,
                                     Optional ByVal onCancelled As Action = Nothing,
                                     Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
            Return Confirm(title,
                           message,
                           detail,
                           ownerKey,
                           Sub(args As DRAVOLIOFloatClosedEventArgs)
                               ' MessageBox float closes through MessageBox component result.
                               ' It is intentionally not status-only Accepted by the generic float runtime.
                               ' We therefore translate the MessageBox component result to application callbacks here.
                               Dim accepted As Boolean = False
                               ' Guards against both Nothing args and a Nothing result, so a close
                               ' without a MessageBox outcome counts as not accepted instead of
                               ' throwing.
                               If args IsNot Nothing AndAlso args.Result IsNot Nothing Then
                                   ' The type test keeps a payload of another type from being
                                   ' cast. For example, a Boolean value leaves accepted False and
                                   ' leads to onCancelled.
                                   If TypeOf args.Result.Value Is MessageBoxResult Then
                                       Dim messageResult As MessageBoxResult = DirectCast(args.Result.Value, MessageBoxResult)
                                       ' Example: a Yes button yields MessageBoxResult.Yes, so
                                       ' accepted is True, while No or Cancel leave it False.
                                       accepted = (messageResult = MessageBoxResult.OK OrElse messageResult = MessageBoxResult.Yes)
                                   End If

                               End If

                               ' The accepted and cancelled callbacks run before onClosed, so
                               ' onClosed sees any state they changed.
                               If accepted Then
                                   If onAccepted IsNot Nothing Then
                                       onAccepted.Invoke()
                                   End If

                               Else
                                   If onCancelled IsNot Nothing Then
                                       onCancelled.Invoke()
                                   End If

                               End If

                               If onClosed IsNot Nothing Then
                                   onClosed.Invoke(args)
                               End If

                           End Sub)
        End Function

        ''' <summary>
        ''' Builds a Delete-kind message box with a danger-intent confirm button and a subtle cancel
        ''' button, then shows it through Show with the queue policy. Unlike ConfirmAction, only OK
        ''' counts as accepted, and the callbacks run in the same order: accepted or cancelled
        ''' first, then onClosed.
        ''' </summary>
        Public Function DeleteConfirmAction(ByVal title As String,
                                           ByVal message As String,
                                           Optional ByVal detail As String = "",
                                           Optional ByVal confirmText As String = "Delete",
                                           Optional ByVal cancelText As String = "Cancel",
                                           Optional ByVal ownerKey As String = DefaultOwnerKey,
                                           Optional ByVal onAccepted As Action = Nothing,
                                           Optional ByVal onCancelled As Action = Nothing,
                                           Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

            ' Nothing title, message and detail become empty strings before they reach the
            ' builder. Blank captions fall back to the defaults; for example, a confirmText of "
            ' " becomes "Delete".
            Dim resolvedTitle As String = If(title, String.Empty)
            Dim resolvedMessage As String = If(message, String.Empty)
            Dim resolvedDetail As String = If(detail, String.Empty)
            Dim resolvedConfirmText As String = If(String.IsNullOrWhiteSpace(confirmText), "Delete", confirmText)
            Dim resolvedCancelText As String = If(String.IsNullOrWhiteSpace(cancelText), "Cancel", cancelText)

            ' The button list and the result list are paired by position: the first button yields
            ' OK and the second yields Cancel. Reordering one list without the other swaps what
            ' each button does. Default and Escape results are both Cancel, so dismissing with
            ' Escape never confirms the delete.
            Dim messageBox As MessageBoxRequest = MessageBoxRequestBuilder.
                Create(MessageBoxKind.Delete).
                WithTitle(resolvedTitle).
                WithMessage(resolvedMessage).
                WithDetail(resolvedDetail).
                WithButtonsAndResults(New List(Of DRAVOLIOButtonSpec) From {
                    New DRAVOLIOButtonSpec(resolvedConfirmText, ButtonPersonality.Tal, ButtonIntent.Danger, True, False, True),
                    New DRAVOLIOButtonSpec(resolvedCancelText, ButtonPersonality.Tal, ButtonIntent.Subtle, False, False, True)
                }, New List(Of MessageBoxResult) From {
                    MessageBoxResult.OK,
                    MessageBoxResult.Cancel
                }).
                WithDefaultResult(MessageBoxResult.Cancel).
                WithEscapeResult(MessageBoxResult.Cancel).
                WithCloseButton(True).
                Build()

            ' Arguments are positional in Show's parameter order: owner, Nothing bounds, queue
            ' policy, Nothing shield, Nothing onOpened, then the wrapper. Adding or reordering
            ' Show's parameters would shift these.
            Return Show(messageBox,
                        ownerKey,
                        Nothing,
                        DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                        Nothing,
                        Nothing,
                        Sub(args As DRAVOLIOFloatClosedEventArgs)
                            Dim accepted As Boolean = False
                            If args IsNot Nothing AndAlso args.Result IsNot Nothing Then
                                If TypeOf args.Result.Value Is MessageBoxResult Then
                                    Dim messageResult As MessageBoxResult = DirectCast(args.Result.Value, MessageBoxResult)
                                    ' Only OK counts here. No button in this box is mapped to Yes.
                                    accepted = (messageResult = MessageBoxResult.OK)
                                End If

                            End If

                            If accepted Then
                                If onAccepted IsNot Nothing Then
                                    onAccepted.Invoke()
                                End If

                            Else
                                If onCancelled IsNot Nothing Then
                                    onCancelled.Invoke()
                                End If

                            End If

                            ' onClosed still runs after the accepted or cancelled callback, with
                            ' the unconverted args.
                            If onClosed IsNot Nothing Then
                                onClosed.Invoke(args)
                            End If
                        End Sub)
        End Function

        ''' <summary>
        ''' Shared funnel for ready-built MessageBoxRequest objects, and the path
        ''' DeleteConfirmAction uses. The only work done here is the null check and owner key
        ''' normalization; bounds, policy, shield and callbacks go to ShowMessageBoxFloat as given.
        ''' </summary>
        Friend Function Show(ByVal messageBox As MessageBoxRequest,
                      Optional ByVal ownerKey As String = DefaultOwnerKey,
                      Optional ByVal initialBoundsPx As SkiaSharp.SKRect = Nothing,
                      Optional ByVal showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                      Optional ByVal shield As DRAVOLIOFloatShieldOptions = Nothing,
                      Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                      Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

            If messageBox Is Nothing Then
                Throw New ArgumentNullException(NameOf(messageBox))
            End If

            Return _rootHost.ShowMessageBoxFloat(NormalizeOwnerKey(ownerKey),
                                                 messageBox,
                                                 initialBoundsPx,
                                                 showPolicy,
                                                 shield,
                                                 onOpened,
                                                 onClosed)
        End Function

        ''' <summary>
        ''' Argument order here is message first and title second, unlike Question and Confirm,
        ''' which take title first, so positional callers must not mix them up. Message, title and
        ''' detail are forwarded without replacing Nothing.
        ''' </summary>
        Public Function Information(ByVal message As String,
                                    Optional ByVal title As String = "Information",
                                    Optional ByVal detail As String = "",
                                    Optional ByVal ownerKey As String = DefaultOwnerKey,
                                    Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

            Return _rootHost.ShowInformationMessageBox(NormalizeOwnerKey(ownerKey),
                                                       message,
                                                       title,
                                                       detail,
                                                       onClosed)
        End Function

        ''' <summary>
        ''' Same argument order as Information: message before title. No result translation is done,
        ''' so onClosed receives the raw close args.
        ''' </summary>
        Public Function Warning(ByVal message As String,
                                Optional ByVal title As String = "Warning",
                                Optional ByVal detail As String = "",
                                Optional ByVal ownerKey As String = DefaultOwnerKey,
                                Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

            Return _rootHost.ShowWarningMessageBox(NormalizeOwnerKey(ownerKey),
                                                   message,
                                                   title,
                                                   detail,
                                                   onClosed)
        End Function

        ''' <summary>
        ''' Brackets are needed because Error is a Visual Basic keyword. Like Information, it takes
        ''' message before title.
        ''' </summary>
        Public Function [Error](ByVal message As String,
                              Optional ByVal title As String = "Error",
                              Optional ByVal detail As String = "",
                              Optional ByVal ownerKey As String = DefaultOwnerKey,
                              Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

            Return _rootHost.ShowErrorMessageBox(NormalizeOwnerKey(ownerKey),
                                                 message,
                                                 title,
                                                 detail,
                                                 onClosed)
        End Function

        ''' <summary>
        ''' Title comes first here. No accept or cancel translation is done, so onClosed must read
        ''' args.Result itself to learn which button closed the box.
        ''' </summary>
        Public Function Question(ByVal title As String,
                                 ByVal message As String,
                                 Optional ByVal detail As String = "",
                                 Optional ByVal ownerKey As String = DefaultOwnerKey,
                                 Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

            Return _rootHost.ShowQuestionMessageBox(NormalizeOwnerKey(ownerKey),
                                                    title,
                                                    message,
                                                    detail,
                                                    onClosed)
        End Function

        ''' <summary>
        ''' Base call for ConfirmAction. This overload passes onClosed straight through, so its
        ''' callers inspect args.Result themselves.
        ''' </summary>
        Public Function Confirm(ByVal title As String,
                                ByVal message As String,
                                Optional ByVal detail As String = "",
                                Optional ByVal ownerKey As String = DefaultOwnerKey,
                                Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

            Return _rootHost.ShowConfirmMessageBox(NormalizeOwnerKey(ownerKey),
                                                   title,
                                                   message,
                                                   detail,
                                                   onClosed)
        End Function

        ''' <summary>
        ''' Application-facing panel entry. It converts application options, policy and shield to
        ''' their float-runtime forms and fills in the viewport when no usable bounds are given. It
        ''' wraps onClosed so the callback receives an application panel result, then builds the
        ''' request and shows it on the host's float runtime.
        ''' </summary>
        Public Function ShowPanel(ByVal ownerKey As String,
                                  ByVal options As DRAVOLIOApplicationPanelOptions,
                                  Optional ByVal showPolicy As DRAVOLIOApplicationDialogShowPolicy = DRAVOLIOApplicationDialogShowPolicy.CloseSameOwnerThenShow,
                                  Optional ByVal shield As DRAVOLIOApplicationDialogShieldOptions = Nothing,
                                  Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                  Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

            If options Is Nothing Then
                Throw New ArgumentNullException(NameOf(options))
            End If

            Dim floatOptions As DRAVOLIOFloatPanelOptions = options.ToFloatPanelOptions()
            ' Bounds count as unusable when empty or at most 1 px wide or high. For example, a 400
            ' x 1 rect is replaced by the current surface viewport.
            If floatOptions.AvailableBoundsPx.IsEmpty OrElse floatOptions.AvailableBoundsPx.Width <= 1.0F OrElse floatOptions.AvailableBoundsPx.Height <= 1.0F Then
                floatOptions.AvailableBoundsPx = _rootHost.GetSurfaceViewportPx(0.0F)
            End If

            ' The wrapper is built only when a callback exists. With no onClosed, the runtime gets
            ' Nothing and no conversion runs.
            Dim panelOnClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing
            If onClosed IsNot Nothing Then
                panelOnClosed = Sub(args As DRAVOLIOFloatClosedEventArgs)
                                    onClosed.Invoke(ConvertPanelClosedEventArgsToApplicationResult(args))
                                End Sub
            End If

            ' The float key is fixed to "DRAVOLIO.Panel" here; only ShowPanelCore lets it vary.
            Dim request As DRAVOLIOFloatRequest = DRAVOLIOFloatPanelRequestBuilder.CreateRequestCore(_rootHost,
                                                                                            NormalizeOwnerKey(ownerKey),
                                                                                            floatOptions,
                                                                                            "DRAVOLIO.Panel",
                                                                                            ToFloatShowPolicy(showPolicy),
                                                                                            ToFloatShieldOptions(shield),
                                                                                            onOpened,
                                                                                            panelOnClosed)
            ' RequestInvalidate runs only for a non-Nothing handle. A Nothing handle is returned
            ' to the caller unchanged, so callers must check it before using it.
            Dim handle As DRAVOLIOFloatHandle = _rootHost.FloatRuntimeCore.Show(request)
            If handle IsNot Nothing Then
                _rootHost.RequestInvalidate()
            End If

            Return handle
        End Function

        ''' <summary>
        ''' Rewrites close args whose result value is a float panel result into args that carry an
        ''' application panel result. Args without such a payload pass through as the same object.
        ''' The handle and close reason are copied into the new args.
        ''' </summary>
        Private Shared Function ConvertPanelClosedEventArgsToApplicationResult(ByVal args As DRAVOLIOFloatClosedEventArgs) As DRAVOLIOFloatClosedEventArgs
            If args Is Nothing Then
                Return Nothing
            End If

            If args.Result Is Nothing Then
                Return args
            End If

            If args.Result.Value Is Nothing Then
                Return args
            End If

            Dim panelResult As DRAVOLIOFloatPanelResult = TryCast(args.Result.Value, DRAVOLIOFloatPanelResult)
            If panelResult Is Nothing Then
                Return args
            End If

            Dim applicationPanelResult As DRAVOLIOApplicationPanelResult = DRAVOLIOApplicationPanelResult.FromFloatResult(panelResult)
            Dim applicationResult As DRAVOLIOFloatResult
            ' Only Accepted keeps the converted payload. Cancelled and Dismissed are rebuilt
            ' without it, Failed keeps just the error message, and any other status becomes None.
            ' Example: a cancelled panel that carried a partial result reaches onClosed with
            ' DRAVOLIOFloatResult.Cancelled() and no panel payload.
            Select Case args.Result.Status
                Case DRAVOLIOFloatResultStatus.Accepted
                    applicationResult = DRAVOLIOFloatResult.Accepted(applicationPanelResult)
                Case DRAVOLIOFloatResultStatus.Cancelled
                    applicationResult = DRAVOLIOFloatResult.Cancelled()
                Case DRAVOLIOFloatResultStatus.Dismissed
                    applicationResult = DRAVOLIOFloatResult.Dismissed()
                Case DRAVOLIOFloatResultStatus.Failed
                    applicationResult = DRAVOLIOFloatResult.Failed(args.Result.ErrorMessage)
                Case Else
                    applicationResult = DRAVOLIOFloatResult.None
            End Select

            Return New DRAVOLIOFloatClosedEventArgs(args.Handle, applicationResult, args.CloseReason)
        End Function

        ''' <summary>
        ''' Friend variant that takes float-level options directly. Its onClosed gets the raw
        ''' runtime args with no panel result conversion. A Nothing floatKey falls back to
        ''' "DRAVOLIO.Panel" and a Nothing shield to None; an empty key is kept as it is.
        ''' </summary>
        Friend Function ShowPanelCore(ByVal ownerKey As String,
                           ByVal options As DRAVOLIOFloatPanelOptions,
                           Optional ByVal floatKey As String = "DRAVOLIO.Panel",
                           Optional ByVal showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                           Optional ByVal shield As DRAVOLIOFloatShieldOptions = Nothing,
                           Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                           Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

            If options Is Nothing Then
                Throw New ArgumentNullException(NameOf(options))
            End If

            ' Same bounds rule as ShowPanel, but the viewport is assigned onto the options object
            ' the caller passed, so that object keeps the filled-in bounds after the call.
            If options.AvailableBoundsPx.IsEmpty OrElse options.AvailableBoundsPx.Width <= 1.0F OrElse options.AvailableBoundsPx.Height <= 1.0F Then
                options.AvailableBoundsPx = _rootHost.GetSurfaceViewportPx(0.0F)
            End If

            ' Enterprise panel placement belongs to the shared float request/controller boundary.
            ' Dialogs must not push panel-specific insets/side/alignment into List/Cascade controllers.
            Dim request As DRAVOLIOFloatRequest = DRAVOLIOFloatPanelRequestBuilder.CreateRequestCore(_rootHost,
                                                                                            NormalizeOwnerKey(ownerKey),
                                                                                            options,
                                                                                            If(floatKey, "DRAVOLIO.Panel"),
                                                                                            showPolicy,
                                                                                            If(shield, DRAVOLIOFloatShieldOptions.None),
                                                                                            onOpened,
                                                                                            onClosed)

            ' Same repaint rule as ShowPanel: invalidate only when the runtime returned a handle.
            Dim handle As DRAVOLIOFloatHandle = _rootHost.FloatRuntimeCore.Show(request)
            If handle IsNot Nothing Then
                _rootHost.RequestInvalidate()
            End If

            Return handle
        End Function

        ''' <summary>
        ''' Maps each application policy to the float policy of the same name.
        ''' CloseSameOwnerThenShow, and any value outside the listed cases, such as an integer cast
        ''' to the enum, both become CloseSameOwnerThenShow.
        ''' </summary>
        Private Shared Function ToFloatShowPolicy(ByVal policy As DRAVOLIOApplicationDialogShowPolicy) As DRAVOLIOFloatShowPolicy
            Select Case policy
                Case DRAVOLIOApplicationDialogShowPolicy.FailIfOccupied
                    Return DRAVOLIOFloatShowPolicy.FailIfOccupied
                Case DRAVOLIOApplicationDialogShowPolicy.ReplaceCurrent
                    Return DRAVOLIOFloatShowPolicy.ReplaceCurrent
                Case DRAVOLIOApplicationDialogShowPolicy.QueueAfterCurrentClosed
                    Return DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed
                Case DRAVOLIOApplicationDialogShowPolicy.ReuseIfSameOwner
                    Return DRAVOLIOFloatShowPolicy.ReuseIfSameOwner
                Case Else
                    Return DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow
            End Select
        End Function

        ''' <summary>
        ''' No shield options means DRAVOLIOFloatShieldOptions.None, the same fallback ShowPanelCore
        ''' uses.
        ''' </summary>
        Private Shared Function ToFloatShieldOptions(ByVal shield As DRAVOLIOApplicationDialogShieldOptions) As DRAVOLIOFloatShieldOptions
            If shield Is Nothing Then
                Return DRAVOLIOFloatShieldOptions.None
            End If

            Return shield.ToFloatShieldOptions()
        End Function

        ''' <summary>
        ''' Trims the key and falls back to DefaultOwnerKey when nothing remains. For example, "
        ''' Editor.Main " becomes "Editor.Main", while Nothing or "   " becomes the default. Every
        ''' show path in this class passes its key through here.
        ''' </summary>
        Private Shared Function NormalizeOwnerKey(ByVal ownerKey As String) As String
            Dim resolved As String = If(ownerKey, String.Empty).Trim()
            If resolved.Length = 0 Then
                Return DefaultOwnerKey
            End If

            Return resolved
        End Function

    End Class

End Namespace
