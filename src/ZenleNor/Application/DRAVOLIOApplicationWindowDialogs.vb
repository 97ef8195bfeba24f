' Shows message boxes and panel shells through a DRAVOLIOSkiaRootHost, translating the caller's
' application-level arguments into the host's float forms and translating results back. Most entry
' points come in pairs. The Ex method returns a show result that carries a status and a reason.
' The plain method unwraps that result into a handle and throws InvalidOperationException when the
' show was rejected. Every path normalizes the owner key before it reaches the host.
' Application-level closed callbacks are wrapped so that raw message box or panel values are
' converted before the caller sees them, and ConfirmAction and DeleteConfirmAction read those
' converted values to choose between their accept and cancel callbacks.
Imports SkiaSharp
Imports ZenleNor.Components
Imports ZenleNor.FloatRuntime
Imports ZenleNor.Host

Namespace ZenleNor.Application
''' <summary>
''' Thin layer over DRAVOLIOSkiaRootHost that normalizes owner keys and maps application-level policies,
''' shields, callbacks and results to their float-runtime forms.
''' </summary>
Public NotInheritable Class DRAVOLIOApplicationWindowDialogs

#Region "Constants"

    ''' <summary>
    ''' NormalizeOwnerKey also substitutes this key when a caller passes a null, empty or
    ''' whitespace-only key, so that key never reaches the host blank.
    ''' </summary>
    Private Const DefaultOwnerKey As String = "DRAVOLIO.Application.Dialogs"

#End Region

#Region "Fields"

    ''' <summary>
    ''' Set once in the constructor and never reassigned. Every show, viewport lookup and
    ''' invalidation in this class goes through this host.
    ''' </summary>
    Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost

#End Region

#Region "Constructors"

    ''' <summary>
    ''' A null host is rejected here so that no later method needs to check _rootHost before using
    ''' it.
    ''' </summary>
    Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
        If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
        _rootHost = rootHost
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Builds on Confirm, so a rejected show throws before any callback can run. A converted result
    ''' of OK or Yes runs onAccepted. Every other outcome runs onCancelled, including None, no value
    ''' at all, or a value that is not a dialog result. onClosed always runs last, after whichever
    ''' of the two ran.
    ''' </summary>
    Public Function ConfirmAction(title As String,
                                   message As String,
                                   Optional detail As String = "",
                                   Optional ownerKey As String = DefaultOwnerKey,
                                   Optional onAccepted As Action = Nothing,
                                   Optional onCancelled As Action = Nothing,
                                   Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceHandle
        ' This lambda is never Nothing, so ToApplicationClosedCallback always wraps it, and
        ' args.Result.Value has already passed through ConvertMessageBoxValue by the time it
        ' arrives here.
        Return Confirm(title, message, detail, ownerKey,
                       Sub(args)
                           If IsAcceptedDialogResult(args) Then
                               onAccepted?.Invoke()
                           Else
                               onCancelled?.Invoke()
                           End If
                           onClosed?.Invoke(args)
                       End Sub)
    End Function

    ''' <summary>
    ''' Builds its own Delete-kind request instead of asking the host for a preset box, so the
    ''' caller can change the button captions.
    ''' </summary>
    Public Function DeleteConfirmAction(title As String,
                                        message As String,
                                        Optional detail As String = "",
                                        Optional confirmText As String = "Delete",
                                        Optional cancelText As String = "Cancel",
                                        Optional ownerKey As String = DefaultOwnerKey,
                                        Optional onAccepted As Action = Nothing,
                                        Optional onCancelled As Action = Nothing,
                                        Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceHandle
        ' A null title, message or detail becomes an empty string before the builder sees it.
        Dim safeTitle As String = If(title, String.Empty)
        Dim safeMessage As String = If(message, String.Empty)
        Dim safeDetail As String = If(detail, String.Empty)
        ' A caption that is null or only whitespace falls back to the default. For example, a
        ' confirmText of "   " shows "Delete".
        Dim safeConfirmText As String = If(String.IsNullOrWhiteSpace(confirmText), "Delete", confirmText)
        Dim safeCancelText As String = If(String.IsNullOrWhiteSpace(cancelText), "Cancel", cancelText)
        ' Buttons and results are paired by position: the first button (Danger intent) yields OK
        ' and the second (Subtle intent) yields Cancel. Both the default result and the escape
        ' result are Cancel, not OK.
        Dim request As MessageBoxRequest = MessageBoxRequestBuilder.Create(MessageBoxKind.Delete).
            WithTitle(safeTitle).
            WithMessage(safeMessage).
            WithDetail(safeDetail).
            WithButtonsAndResults(
                New List(Of DRAVOLIOButtonSpec) From {
                    New DRAVOLIOButtonSpec(safeConfirmText, DRAVOLIOButtonPersonality.Tal, Theming.DRAVOLIOButtonIntent.Danger, True, False, True),
                    New DRAVOLIOButtonSpec(safeCancelText, DRAVOLIOButtonPersonality.Tal, Theming.DRAVOLIOButtonIntent.Subtle, False, False, True)
                },
                New List(Of MessageBoxResult) From {
                    MessageBoxResult.OK,
                    MessageBoxResult.Cancel
                }
            ).
            WithDefaultResult(MessageBoxResult.Cancel).
            WithEscapeResult(MessageBoxResult.Cancel).
            WithCloseButton(True).
            Build()
        ' Only OK counts as accepted here, whereas ConfirmAction also accepts Yes. The box is
        ' queued behind any current float, and a rejected show throws inside Show.
        Return ShowApplicationMessageBox(ownerKey, request,
                                         Sub(args)
                                             ' Because OK is only paired with the confirm button,
                                             ' a dismissal resolved to Cancel, or to None, runs
                                             ' onCancelled.
                                             If IsDialogResult(args, DRAVOLIOApplicationDialogResult.OK) Then
                                                 onAccepted?.Invoke()
                                             Else
                                                 onCancelled?.Invoke()
                                             End If
                                             onClosed?.Invoke(args)
                                         End Sub)
    End Function

    ''' <summary>
    ''' Unwraps ShowEx for callers that want a bare float handle. It returns Nothing when the host
    ''' gives no result and throws only on a Rejected status.
    ''' </summary>
    Friend Function Show(messageBox As MessageBoxRequest,
                         Optional ownerKey As String = DefaultOwnerKey,
                         Optional initialBoundsPx As SKRect = Nothing,
                         Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                         Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                         Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                         Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
        Return ToCompatibilityFloatHandle(ShowEx(messageBox, ownerKey, initialBoundsPx, showPolicy, shield, onOpened, onClosed))
    End Function

    ''' <summary>
    ''' Works at float level: onOpened and onClosed reach the host unchanged, with no value
    ''' conversion. The default policy queues this box behind the current float rather than
    ''' replacing it.
    ''' </summary>
    Friend Function ShowEx(messageBox As MessageBoxRequest,
                           Optional ownerKey As String = DefaultOwnerKey,
                           Optional initialBoundsPx As SKRect = Nothing,
                           Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                           Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                           Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                           Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult
        ' A null request fails here, before the owner key is normalized or the host is called.
        If messageBox Is Nothing Then Throw New ArgumentNullException(NameOf(messageBox))
        Return _rootHost.ShowMessageBoxFloatEx(NormalizeOwnerKey(ownerKey), messageBox, initialBoundsPx, showPolicy, shield, onOpened, onClosed)
    End Function

    ''' <summary>
    ''' Throws InvalidOperationException with the host's reason when the show is rejected. Otherwise
    ''' it returns the handle, which may be Nothing.
    ''' </summary>
    Public Function Information(message As String,
                                Optional title As String = "Information",
                                Optional detail As String = "",
                                Optional ownerKey As String = DefaultOwnerKey,
                                Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceHandle
        Return ToCompatibilitySurfaceHandle(InformationEx(message, title, detail, ownerKey, onClosed))
    End Function

    ''' <summary>
    ''' The closed callback is wrapped so that a MessageBoxResult arrives as a
    ''' DRAVOLIOApplicationDialogResult. A Nothing callback stays Nothing and is passed to the host
    ''' as no callback.
    ''' </summary>
    Friend Function InformationEx(message As String,
                                  Optional title As String = "Information",
                                  Optional detail As String = "",
                                  Optional ownerKey As String = DefaultOwnerKey,
                                  Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceShowResult
        Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
            _rootHost.ShowInformationMessageBoxEx(NormalizeOwnerKey(ownerKey), message, title, detail,
                                                  ToApplicationClosedCallback(onClosed, AddressOf ConvertMessageBoxValue)))
    End Function

    ''' <summary>
    ''' Same unwrapping rule as Information: only a Rejected status throws.
    ''' </summary>
    Public Function Success(message As String,
                            Optional title As String = "Success",
                            Optional detail As String = "",
                            Optional ownerKey As String = DefaultOwnerKey,
                            Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceHandle
        Return ToCompatibilitySurfaceHandle(SuccessEx(message, title, detail, ownerKey, onClosed))
    End Function

    ''' <summary>
    ''' Same conversion path as InformationEx, but uses the host's success preset.
    ''' </summary>
    Friend Function SuccessEx(message As String,
                              Optional title As String = "Success",
                              Optional detail As String = "",
                              Optional ownerKey As String = DefaultOwnerKey,
                              Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceShowResult
        Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
            _rootHost.ShowSuccessMessageBoxEx(NormalizeOwnerKey(ownerKey), message, title, detail,
                                              ToApplicationClosedCallback(onClosed, AddressOf ConvertMessageBoxValue)))
    End Function

    ''' <summary>
    ''' Same unwrapping rule as Information: only a Rejected status throws.
    ''' </summary>
    Public Function Warning(message As String,
                            Optional title As String = "Warning",
                            Optional detail As String = "",
                            Optional ownerKey As String = DefaultOwnerKey,
                            Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceHandle
        Return ToCompatibilitySurfaceHandle(WarningEx(message, title, detail, ownerKey, onClosed))
    End Function

    ''' <summary>
    ''' Same conversion path as InformationEx, but uses the host's warning preset.
    ''' </summary>
    Friend Function WarningEx(message As String,
                              Optional title As String = "Warning",
                              Optional detail As String = "",
                              Optional ownerKey As String = DefaultOwnerKey,
                              Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceShowResult
        Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
            _rootHost.ShowWarningMessageBoxEx(NormalizeOwnerKey(ownerKey), message, title, detail,
                                              ToApplicationClosedCallback(onClosed, AddressOf ConvertMessageBoxValue)))
    End Function

    ''' <summary>
    ''' Bracketed because Error is a reserved word in Visual Basic. It unwraps like Information.
    ''' </summary>
    Public Function [Error](message As String,
                           Optional title As String = "Error",
                           Optional detail As String = "",
                           Optional ownerKey As String = DefaultOwnerKey,
                           Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceHandle
        Return ToCompatibilitySurfaceHandle(ErrorEx(message, title, detail, ownerKey, onClosed))
    End Function

    ''' <summary>
    ''' Same conversion path as InformationEx, but uses the host's error preset.
    ''' </summary>
    Friend Function ErrorEx(message As String,
                            Optional title As String = "Error",
                            Optional detail As String = "",
                            Optional ownerKey As String = DefaultOwnerKey,
                            Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceShowResult
        Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
            _rootHost.ShowErrorMessageBoxEx(NormalizeOwnerKey(ownerKey), message, title, detail,
                                            ToApplicationClosedCallback(onClosed, AddressOf ConvertMessageBoxValue)))
    End Function

    ''' <summary>
    ''' Takes title before message, unlike Information, Success, Warning and Error, which take
    ''' message first and give title a default.
    ''' </summary>
    Public Function Question(title As String,
                             message As String,
                             Optional detail As String = "",
                             Optional ownerKey As String = DefaultOwnerKey,
                             Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceHandle
        Return ToCompatibilitySurfaceHandle(QuestionEx(title, message, detail, ownerKey, onClosed))
    End Function

    ''' <summary>
    ''' Passes title, message and detail to the host in that order. The closed callback is converted
    ''' the same way as in InformationEx.
    ''' </summary>
    Friend Function QuestionEx(title As String,
                               message As String,
                               Optional detail As String = "",
                               Optional ownerKey As String = DefaultOwnerKey,
                               Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceShowResult
        Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
            _rootHost.ShowQuestionMessageBoxEx(NormalizeOwnerKey(ownerKey), title, message, detail,
                                               ToApplicationClosedCallback(onClosed, AddressOf ConvertMessageBoxValue)))
    End Function

    ''' <summary>
    ''' ConfirmAction calls this with its own wrapped callback, so a rejection thrown here also
    ''' stops ConfirmAction.
    ''' </summary>
    Public Function Confirm(title As String,
                            message As String,
                            Optional detail As String = "",
                            Optional ownerKey As String = DefaultOwnerKey,
                            Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceHandle
        Return ToCompatibilitySurfaceHandle(ConfirmEx(title, message, detail, ownerKey, onClosed))
    End Function

    ''' <summary>
    ''' Same conversion path as QuestionEx, but uses the host's confirm preset.
    ''' </summary>
    Friend Function ConfirmEx(title As String,
                              message As String,
                              Optional detail As String = "",
                              Optional ownerKey As String = DefaultOwnerKey,
                              Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceShowResult
        Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
            _rootHost.ShowConfirmMessageBoxEx(NormalizeOwnerKey(ownerKey), title, message, detail,
                                              ToApplicationClosedCallback(onClosed, AddressOf ConvertMessageBoxValue)))
    End Function

    ''' <summary>
    ''' The default policy closes the same owner's current surface before showing, unlike the
    ''' message boxes, which queue.
    ''' </summary>
    Friend Function ShowSelectionPanel(ownerKey As String,
                                       options As DRAVOLIOSelectionPanelOptions,
                                       Optional showPolicy As DRAVOLIOApplicationDialogShowPolicy = DRAVOLIOApplicationDialogShowPolicy.CloseSameOwnerThenShow,
                                       Optional shield As DRAVOLIOApplicationDialogShieldOptions = Nothing,
                                       Optional onCompleted As Action(Of DRAVOLIOSelectionPanelResult) = Nothing,
                                       Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
                                       Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceHandle
        Return ToCompatibilitySurfaceHandle(ShowSelectionPanelEx(ownerKey, options, showPolicy, shield, onCompleted, onOpened, onClosed))
    End Function

    ''' <summary>
    ''' onCompleted is not called here. It is handed to the request builder, which embeds it in the
    ''' panel shell options it returns.
    ''' </summary>
    Friend Function ShowSelectionPanelEx(ownerKey As String,
                                         options As DRAVOLIOSelectionPanelOptions,
                                         Optional showPolicy As DRAVOLIOApplicationDialogShowPolicy = DRAVOLIOApplicationDialogShowPolicy.CloseSameOwnerThenShow,
                                         Optional shield As DRAVOLIOApplicationDialogShieldOptions = Nothing,
                                         Optional onCompleted As Action(Of DRAVOLIOSelectionPanelResult) = Nothing,
                                         Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
                                         Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceShowResult
        ' Checked here so that a null options object fails before the builder runs.
        If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))
        Dim panelOptions As DRAVOLIOApplicationPanelShellOptions = DRAVOLIOSelectionPanelRequestBuilder.Build(options, onCompleted)
        Return ShowPanelShellEx(ownerKey, panelOptions, showPolicy, shield, onOpened, onClosed)
    End Function

    Friend Function ShowPanelShell(ownerKey As String,
                                   options As DRAVOLIOApplicationPanelShellOptions,
                                   Optional showPolicy As DRAVOLIOApplicationDialogShowPolicy = DRAVOLIOApplicationDialogShowPolicy.CloseSameOwnerThenShow,
                                   Optional shield As DRAVOLIOApplicationDialogShieldOptions = Nothing,
                                   Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
                                   Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceHandle
        Return ToCompatibilitySurfaceHandle(ShowPanelShellEx(ownerKey, options, showPolicy, shield, onOpened, onClosed))
    End Function

    ''' <summary>
    ''' Shared by ShowPanelShell and ShowSelectionPanelEx. It fills in missing bounds, builds a
    ''' float request and shows it directly on the host's float runtime.
    ''' </summary>
    Friend Function ShowPanelShellEx(ownerKey As String,
                                     options As DRAVOLIOApplicationPanelShellOptions,
                                     Optional showPolicy As DRAVOLIOApplicationDialogShowPolicy = DRAVOLIOApplicationDialogShowPolicy.CloseSameOwnerThenShow,
                                     Optional shield As DRAVOLIOApplicationDialogShieldOptions = Nothing,
                                     Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
                                     Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceShowResult
        If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))
        ' Bounds count as unusable when they are empty or either side is 1 px or less. For
        ' example, a 1 x 400 rect is replaced by the surface viewport. The replacement is written
        ' back into the caller's options object, so it remains set on that object after the call.
        If options.AvailableBoundsPx.IsEmpty OrElse options.AvailableBoundsPx.Width <= 1.0F OrElse options.AvailableBoundsPx.Height <= 1.0F Then
            options.AvailableBoundsPx = _rootHost.GetSurfaceViewportPx(0.0F)
        End If

        ' The request receives the normalized owner key, the mapped show policy, a shield that is
        ' never null, and callbacks wrapped to application-level arguments. Closed values go
        ' through ConvertPanelShellValue.
        Dim request As DRAVOLIOFloatRequest = DRAVOLIOPanelShellFloatRequestBuilder.CreateRequestCore(
            _rootHost,
            NormalizeOwnerKey(ownerKey),
            options,
            "DRAVOLIO.Panel",
            ToFloatShowPolicy(showPolicy),
            ToFloatShieldOptions(shield),
            ToApplicationOpenedCallback(onOpened),
            ToApplicationClosedCallback(onClosed, AddressOf ConvertPanelShellValue))
        Dim result As DRAVOLIOFloatShowResult = _rootHost.FloatRuntimeCore.ShowEx(request)
        ' A redraw is requested only when the show produced a handle, so a show that returns no
        ' result, or a result without a handle, leaves the surface alone.
        If result IsNot Nothing AndAlso result.HasHandle Then
            _rootHost.RequestInvalidate()
        End If
        Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(result)
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Fixed settings: queue behind the current float, no initial bounds, no shield and no opened
    ''' callback. Show throws on rejection before FromFloatHandle wraps the float handle.
    ''' </summary>
    Private Function ShowApplicationMessageBox(ownerKey As String,
                                               messageBox As MessageBoxRequest,
                                               Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceHandle
        Return DRAVOLIOApplicationSurfaceHandle.FromFloatHandle(
            Show(messageBox,
                 ownerKey,
                 Nothing,
                 DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                 Nothing,
                 Nothing,
                 ToApplicationClosedCallback(onClosed, AddressOf ConvertMessageBoxValue)))
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no callback, so the host receives no opened callback at all.
    ''' </summary>
    Private Shared Function ToApplicationOpenedCallback(onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs)) As Action(Of DRAVOLIOFloatHandle)
        If onOpened Is Nothing Then Return Nothing
        Return Sub(handle As DRAVOLIOFloatHandle)
                   Dim args As DRAVOLIOApplicationOpenedEventArgs = DRAVOLIOApplicationOpenedEventArgs.FromFloatHandle(handle)
                   ' If the float handle cannot be converted into opened arguments, the caller's
                   ' callback is skipped rather than called with Nothing.
                   If args IsNot Nothing Then onOpened.Invoke(args)
               End Sub
    End Function

    ''' <summary>
    ''' The converter is not applied here. It is handed to FromFloatEventArgs, which uses it for the
    ''' result value. A Nothing onClosed yields no callback.
    ''' </summary>
    Private Shared Function ToApplicationClosedCallback(onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs),
                                                        Optional valueConverter As Func(Of Object, Object) = Nothing) As Action(Of DRAVOLIOFloatClosedEventArgs)
        If onClosed Is Nothing Then Return Nothing
        Return Sub(args As DRAVOLIOFloatClosedEventArgs)
                   onClosed.Invoke(DRAVOLIOApplicationClosedEventArgs.FromFloatEventArgs(args, valueConverter))
               End Sub
    End Function

    ''' <summary>
    ''' Accepts only OK and Yes. For example, No, Cancel, Close or an unreadable result all give
    ''' False.
    ''' </summary>
    Private Shared Function IsAcceptedDialogResult(args As DRAVOLIOApplicationClosedEventArgs) As Boolean
        Dim result As DRAVOLIOApplicationDialogResult = DRAVOLIOApplicationDialogResult.None
        If Not TryGetDialogResult(args, result) Then Return False
        Return result = DRAVOLIOApplicationDialogResult.OK OrElse
               result = DRAVOLIOApplicationDialogResult.Yes
    End Function

    ''' <summary>
    ''' Compares exactly against expected. A missing or None result is False even when expected is
    ''' None.
    ''' </summary>
    Private Shared Function IsDialogResult(args As DRAVOLIOApplicationClosedEventArgs,
                                           expected As DRAVOLIOApplicationDialogResult) As Boolean
        Dim result As DRAVOLIOApplicationDialogResult = DRAVOLIOApplicationDialogResult.None
        If Not TryGetDialogResult(args, result) Then Return False
        Return result = expected
    End Function

    Private Shared Function TryGetDialogResult(args As DRAVOLIOApplicationClosedEventArgs,
                                               ByRef result As DRAVOLIOApplicationDialogResult) As Boolean
        ' The output starts as None so that every False return leaves a defined value behind.
        result = DRAVOLIOApplicationDialogResult.None
        If args Is Nothing OrElse args.Result Is Nothing OrElse args.Result.Value Is Nothing Then Return False

        ' The value may already have been converted by ToApplicationClosedCallback.
        ' ConvertMessageBoxValue passes DRAVOLIOApplicationDialogResult through unchanged, so running
        ' it a second time is harmless.
        Dim value As Object = ConvertMessageBoxValue(args.Result.Value)
        ' Only a converted DRAVOLIOApplicationDialogResult other than None yields True. For
        ' example, a MessageBoxResult outside the mapped cases converts to None and gives False.
        If TypeOf value Is DRAVOLIOApplicationDialogResult Then
            result = CType(value, DRAVOLIOApplicationDialogResult)
            Return result <> DRAVOLIOApplicationDialogResult.None
        End If
        Return False
    End Function

    ''' <summary>
    ''' Maps raw MessageBoxResult values to DRAVOLIOApplicationDialogResult. A MessageBoxResult outside
    ''' the listed cases becomes None. Any other type is returned unchanged, so callers may still
    ''' get a non-enum value in args.Result.Value.
    ''' </summary>
    Private Shared Function ConvertMessageBoxValue(value As Object) As Object
        ' Nothing maps to Nothing, and a value that is already a dialog result is returned as is,
        ' which is why a second pass makes no difference.
        If value Is Nothing Then Return Nothing
        If TypeOf value Is DRAVOLIOApplicationDialogResult Then Return value
        ' Each listed member maps to the dialog result with the same name. For example,
        ' MessageBoxResult.Retry becomes DRAVOLIOApplicationDialogResult.Retry.
        If TypeOf value Is MessageBoxResult Then
            Select Case CType(value, MessageBoxResult)
                Case MessageBoxResult.OK
                    Return DRAVOLIOApplicationDialogResult.OK
                Case MessageBoxResult.Cancel
                    Return DRAVOLIOApplicationDialogResult.Cancel
                Case MessageBoxResult.Yes
                    Return DRAVOLIOApplicationDialogResult.Yes
                Case MessageBoxResult.No
                    Return DRAVOLIOApplicationDialogResult.No
                Case MessageBoxResult.Retry
                    Return DRAVOLIOApplicationDialogResult.Retry
                Case MessageBoxResult.Abort
                    Return DRAVOLIOApplicationDialogResult.Abort
                Case MessageBoxResult.Ignore
                    Return DRAVOLIOApplicationDialogResult.Ignore
                Case MessageBoxResult.Close
                    Return DRAVOLIOApplicationDialogResult.Close
                Case Else
                    Return DRAVOLIOApplicationDialogResult.None
            End Select
        End If
        Return value
    End Function

    ''' <summary>
    ''' A DRAVOLIOApplicationPanelResult is returned as is, and any other value, including Nothing,
    ''' is returned unchanged as well.
    ''' </summary>
    Private Shared Function ConvertPanelShellValue(value As Object) As Object
        Dim panelResult As DRAVOLIOApplicationPanelResult = TryCast(value, DRAVOLIOApplicationPanelResult)
        If panelResult IsNot Nothing Then Return panelResult
        Return value
    End Function

    ''' <summary>
    ''' Four policies map one-to-one to their float forms. CloseSameOwnerThenShow, and any value not
    ''' listed, falls through to CloseSameOwnerThenShow.
    ''' </summary>
    Private Shared Function ToFloatShowPolicy(policy As DRAVOLIOApplicationDialogShowPolicy) As DRAVOLIOFloatShowPolicy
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
    ''' A null shield maps to DRAVOLIOFloatShieldOptions.None instead of being passed on as null.
    ''' </summary>
    Private Shared Function ToFloatShieldOptions(shield As DRAVOLIOApplicationDialogShieldOptions) As DRAVOLIOFloatShieldOptions
        ' The float runtime therefore never receives a null shield from ShowPanelShellEx. A
        ' non-null shield converts itself.
        If shield Is Nothing Then Return DRAVOLIOFloatShieldOptions.None
        Return shield.ToFloatShieldOptions()
    End Function

    ''' <summary>
    ''' A Nothing result gives a Nothing handle without throwing. Only Rejected throws, and any
    ''' other status returns result.Handle, which may itself be Nothing.
    ''' </summary>
    Private Shared Function ToCompatibilitySurfaceHandle(result As DRAVOLIOApplicationSurfaceShowResult) As DRAVOLIOApplicationSurfaceHandle
        If result Is Nothing Then Return Nothing
        If result.Status = DRAVOLIOApplicationSurfaceShowStatus.Rejected Then
            Throw New InvalidOperationException("Application surface show rejected: " & result.Reason)
        End If
        Return result.Handle
    End Function

    ''' <summary>
    ''' Float-level counterpart with the same rules: Nothing passes through, Rejected throws with
    ''' the reason, and every other status returns the handle.
    ''' </summary>
    Private Shared Function ToCompatibilityFloatHandle(result As DRAVOLIOFloatShowResult) As DRAVOLIOFloatHandle
        If result Is Nothing Then Return Nothing
        If result.Status = DRAVOLIOFloatShowStatus.Rejected Then
            Throw New InvalidOperationException("Float show rejected: " & result.Reason)
        End If
        Return result.Handle
    End Function

    ''' <summary>
    ''' Null is treated as empty, then trimmed. For example, "  editor " becomes "editor", while "
    ''' " becomes DefaultOwnerKey.
    ''' </summary>
    Private Shared Function NormalizeOwnerKey(ownerKey As String) As String
        Dim safeOwnerKey As String = If(ownerKey, String.Empty).Trim()
        If safeOwnerKey.Length = 0 Then Return DefaultOwnerKey
        Return safeOwnerKey
    End Function

#End Region

End Class
End Namespace
