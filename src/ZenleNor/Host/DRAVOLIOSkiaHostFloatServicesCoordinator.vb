' Gives the root host one place to create its floating UI: drop-down menu popup services, message
' boxes, file explorer floats and toast services. Each message-box or file-explorer path builds a
' float request through a builder, submits it to the root host's float runtime, and returns the
' result. The "Ex" methods return the full show result. Their plain counterparts pass that result
' through ToCompatibilityHandle, which returns only the handle and turns a rejection into an
' exception. The root host is the only shared state. Every method reads its float runtime, theme
' host or surface viewport at the moment that method or its lambdas run.
Imports ZenleNor.Components.DropDownMenu
Imports ZenleNor.FloatRuntime
Imports ZenleNor.Components
Imports ZenleNor.Controls
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Host

    Friend NotInheritable Class DRAVOLIOSkiaHostFloatServicesCoordinator

        ''' <summary>
        ''' Set once in the constructor and never replaced, so every service and request created
        ''' here is tied to the same root host.
        ''' </summary>
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)

            ' Rejecting Nothing here lets every later member dereference _rootHost without
            ' checking it again.
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost

        End Sub

        ''' <summary>
        ''' The float runtime is read now, but the theme-context and viewport lambdas run only when
        ''' the popup service invokes them. A viewportProvider passed here is therefore called each
        ''' time the service asks for a viewport, not once at creation.
        ''' </summary>
        Friend Function CreateDropDownMenuPopupService(Optional viewportProvider As Func(Of SKRect) = Nothing) As DropDownMenuPopupService

            Return New DropDownMenuPopupService(_rootHost.FloatRuntimeCore,
                                                Function() _rootHost.ThemeHostCore.TryGetContext(),
                                                Function()
                                                    ' A caller-supplied viewport takes precedence, but
                                                    ' only when it yields a usable rectangle; otherwise
                                                    ' the root host's surface viewport is used.
                                                    If viewportProvider IsNot Nothing Then
                                                        Try
                                                            Dim customRect = viewportProvider()
                                                            ' A custom rect is accepted only if it is non-empty
                                                            ' and strictly wider and taller than 1 px. For
                                                            ' example, 0,0,640,480 is returned as is, while
                                                            ' 0,0,1,300 fails the width test and falls through
                                                            ' to the surface viewport.
                                                            If Not customRect.IsEmpty AndAlso customRect.Width > 1.0F AndAlso customRect.Height > 1.0F Then
                                                                Return customRect
                                                            End If
                                                        Catch ex As Exception
                                                            ' An exception from the provider is recorded as
                                                            ' diagnostic-only and swallowed, and control then
                                                            ' falls through to the surface viewport rather than
                                                            ' leaving the lambda without a rect.
                                                            ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                                                                                         "RootHost.FloatServices.DropDownViewport",
                                                                                                                         ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                                                        End Try
                                                    End If

                                                    ' Fallback reached in three cases: no provider, a
                                                    ' rect that failed the size test, or a provider that
                                                    ' threw.
                                                    Return _rootHost.GetSurfaceViewportPx(0.0F)
                                                End Function,
                                                "DRAVOLIO.RootHost.DropDownMenu",
                                                "DRAVOLIO.DropDownMenu")

        End Function

        ''' <summary>
        ''' Builds the request without showing it, so a caller can inspect it or submit it to the
        ''' float runtime later. Every argument goes unchanged to the builder together with the root
        ''' host, and message boxes default to queueing behind the float currently open.
        ''' </summary>
        Friend Function CreateMessageBoxRequest(ownerKey As String,
                                                messageBox As MessageBoxRequest,
                                                Optional initialBoundsPx As SKRect = Nothing,
                                                Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                                                Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                                Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                                Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            Return DRAVOLIOMessageBoxFloatRequestBuilder.CreateRequest(_rootHost,
                                                                  ownerKey,
                                                                  messageBox,
                                                                  initialBoundsPx,
                                                                  showPolicy,
                                                                  shield,
                                                                  onOpened,
                                                                  onClosed)

        End Function

        ''' <summary>
        ''' Compatibility form of ShowMessageBoxEx. A Nothing result becomes Nothing, a rejected
        ''' show throws InvalidOperationException, and any other status yields the result's handle.
        ''' </summary>
        Friend Function ShowMessageBox(ownerKey As String,
                                       messageBox As MessageBoxRequest,
                                       Optional initialBoundsPx As SKRect = Nothing,
                                       Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                                       Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                       Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                       Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityHandle(ShowMessageBoxEx(ownerKey,
                                                          messageBox,
                                                          initialBoundsPx,
                                                          showPolicy,
                                                          shield,
                                                          onOpened,
                                                          onClosed))

        End Function

        ''' <summary>
        ''' Shares CreateMessageBoxRequest with callers that build requests themselves, so both
        ''' paths produce identical requests. The full show result, including a rejection status and
        ''' its reason, is returned without throwing.
        ''' </summary>
        Friend Function ShowMessageBoxEx(ownerKey As String,
                                         messageBox As MessageBoxRequest,
                                         Optional initialBoundsPx As SKRect = Nothing,
                                         Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                                         Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                         Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                         Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult

            Dim request = CreateMessageBoxRequest(ownerKey,
                                                  messageBox,
                                                  initialBoundsPx,
                                                  showPolicy,
                                                  shield,
                                                  onOpened,
                                                  onClosed)

            Return _rootHost.FloatRuntimeCore.ShowEx(request)

        End Function

        ''' <summary>
        ''' Preset information box with title "Information" and an empty detail by default. Unlike
        ''' ShowMessageBox, this form takes no bounds, show policy, shield or onOpened callback; the
        ''' builder's Information preset supplies whatever it uses for those.
        ''' </summary>
        Friend Function ShowInformation(ownerKey As String,
                                        message As String,
                                        Optional title As String = "Information",
                                        Optional detail As String = "",
                                        Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityHandle(ShowInformationEx(ownerKey,
                                                           message,
                                                           title,
                                                           detail,
                                                           onClosed))

        End Function

        Friend Function ShowInformationEx(ownerKey As String,
                                          message As String,
                                          Optional title As String = "Information",
                                          Optional detail As String = "",
                                          Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult

            ' The preset builder produces a complete request, which goes straight to the float
            ' runtime through ShowRequestEx.
            Return ShowRequestEx(DRAVOLIOMessageBoxFloatRequestBuilder.Information(_rootHost,
                                                                              ownerKey,
                                                                              message,
                                                                              title,
                                                                              detail,
                                                                              onClosed))

        End Function

        ''' <summary>
        ''' Same shape as ShowInformation, using the Success preset and the default title "Success".
        ''' </summary>
        Friend Function ShowSuccess(ownerKey As String,
                                    message As String,
                                    Optional title As String = "Success",
                                    Optional detail As String = "",
                                    Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityHandle(ShowSuccessEx(ownerKey,
                                                       message,
                                                       title,
                                                       detail,
                                                       onClosed))

        End Function

        Friend Function ShowSuccessEx(ownerKey As String,
                                      message As String,
                                      Optional title As String = "Success",
                                      Optional detail As String = "",
                                      Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult

            Return ShowRequestEx(DRAVOLIOMessageBoxFloatRequestBuilder.Success(_rootHost,
                                                                          ownerKey,
                                                                          message,
                                                                          title,
                                                                          detail,
                                                                          onClosed))

        End Function

        ''' <summary>
        ''' Same shape as ShowInformation, using the Warning preset and the default title "Warning".
        ''' </summary>
        Friend Function ShowWarning(ownerKey As String,
                                    message As String,
                                    Optional title As String = "Warning",
                                    Optional detail As String = "",
                                    Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityHandle(ShowWarningEx(ownerKey,
                                                       message,
                                                       title,
                                                       detail,
                                                       onClosed))

        End Function

        Friend Function ShowWarningEx(ownerKey As String,
                                      message As String,
                                      Optional title As String = "Warning",
                                      Optional detail As String = "",
                                      Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult

            Return ShowRequestEx(DRAVOLIOMessageBoxFloatRequestBuilder.Warning(_rootHost,
                                                                          ownerKey,
                                                                          message,
                                                                          title,
                                                                          detail,
                                                                          onClosed))

        End Function

        ''' <summary>
        ''' Same shape as ShowInformation, using the Error preset and the default title "Error".
        ''' </summary>
        Friend Function ShowError(ownerKey As String,
                                  message As String,
                                  Optional title As String = "Error",
                                  Optional detail As String = "",
                                  Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityHandle(ShowErrorEx(ownerKey,
                                                     message,
                                                     title,
                                                     detail,
                                                     onClosed))

        End Function

        Friend Function ShowErrorEx(ownerKey As String,
                                    message As String,
                                    Optional title As String = "Error",
                                    Optional detail As String = "",
                                    Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult

            Return ShowRequestEx(DRAVOLIOMessageBoxFloatRequestBuilder.Error(_rootHost,
                                                                        ownerKey,
                                                                        message,
                                                                        title,
                                                                        detail,
                                                                        onClosed))

        End Function

        ''' <summary>
        ''' Here the title is required and comes before message. This is the reverse of the
        ''' Information, Success, Warning and Error methods, so positional arguments must not be
        ''' copied between the two groups unchanged.
        ''' </summary>
        Friend Function ShowQuestion(ownerKey As String,
                                     title As String,
                                     message As String,
                                     Optional detail As String = "",
                                     Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityHandle(ShowQuestionEx(ownerKey,
                                                        title,
                                                        message,
                                                        detail,
                                                        onClosed))

        End Function

        Friend Function ShowQuestionEx(ownerKey As String,
                                       title As String,
                                       message As String,
                                       Optional detail As String = "",
                                       Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult

            Return ShowRequestEx(DRAVOLIOMessageBoxFloatRequestBuilder.Question(_rootHost,
                                                                           ownerKey,
                                                                           title,
                                                                           message,
                                                                           detail,
                                                                           onClosed))

        End Function

        ''' <summary>
        ''' Same parameter order as ShowQuestion, with a required title first, using the Confirm
        ''' preset.
        ''' </summary>
        Friend Function ShowConfirm(ownerKey As String,
                                    title As String,
                                    message As String,
                                    Optional detail As String = "",
                                    Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityHandle(ShowConfirmEx(ownerKey,
                                                       title,
                                                       message,
                                                       detail,
                                                       onClosed))

        End Function

        Friend Function ShowConfirmEx(ownerKey As String,
                                      title As String,
                                      message As String,
                                      Optional detail As String = "",
                                      Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult

            Return ShowRequestEx(DRAVOLIOMessageBoxFloatRequestBuilder.Confirm(_rootHost,
                                                                          ownerKey,
                                                                          title,
                                                                          message,
                                                                          detail,
                                                                          onClosed))

        End Function

        ''' <summary>
        ''' File explorer requests default to closing any float from the same owner before showing,
        ''' whereas message boxes default to queueing. Options may be left as Nothing; the builder
        ''' receives it as is.
        ''' </summary>
        Friend Function CreateFileExplorerRequest(ownerKey As String,
                                                  Optional options As DRAVOLIOFileExplorerFloatOptions = Nothing,
                                                  Optional initialBoundsPx As SKRect = Nothing,
                                                  Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                                  Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                                  Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                                  Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            Return DRAVOLIOFileExplorerFloatRequestBuilder.CreateRequest(_rootHost,
                                                                    ownerKey,
                                                                    options,
                                                                    initialBoundsPx,
                                                                    showPolicy,
                                                                    shield,
                                                                    onOpened,
                                                                    onClosed)

        End Function

        ''' <summary>
        ''' Compatibility form of ShowFileExplorerEx, with the same Nothing, rejection and handle
        ''' rules as ShowMessageBox.
        ''' </summary>
        Friend Function ShowFileExplorer(ownerKey As String,
                                         Optional options As DRAVOLIOFileExplorerFloatOptions = Nothing,
                                         Optional initialBoundsPx As SKRect = Nothing,
                                         Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                         Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                         Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                         Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityHandle(ShowFileExplorerEx(ownerKey,
                                                            options,
                                                            initialBoundsPx,
                                                            showPolicy,
                                                            shield,
                                                            onOpened,
                                                            onClosed))

        End Function

        Friend Function ShowFileExplorerEx(ownerKey As String,
                                           Optional options As DRAVOLIOFileExplorerFloatOptions = Nothing,
                                           Optional initialBoundsPx As SKRect = Nothing,
                                           Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                           Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                           Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                           Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult

            ' Built through CreateFileExplorerRequest so the Ex path and callers that build
            ' requests themselves share one builder.
            Dim request = CreateFileExplorerRequest(ownerKey,
                                                    options,
                                                    initialBoundsPx,
                                                    showPolicy,
                                                    shield,
                                                    onOpened,
                                                    onClosed)

            Return _rootHost.FloatRuntimeCore.ShowEx(request)

        End Function

        ''' <summary>
        ''' Each call returns a new toast service bound to the root host. Nothing is cached here, so
        ''' the caller keeps whichever instance it uses.
        ''' </summary>
        Friend Function CreateToastService() As DRAVOLIOToastFloatService

            Return New DRAVOLIOToastFloatService(_rootHost)

        End Function

        Private Function ShowRequest(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatHandle

            Return ToCompatibilityHandle(ShowRequestEx(request))

        End Function

        ''' <summary>
        ''' Single submission point for the preset message-box requests.
        ''' </summary>
        Private Function ShowRequestEx(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatShowResult

            Return _rootHost.FloatRuntimeCore.ShowEx(request)

        End Function

        ''' <summary>
        ''' Converts a show result into the older handle-only form. When the status is Rejected, the
        ''' exception message is "Float show rejected: " followed by the result's Reason. Any other
        ''' status returns the result's Handle unchanged.
        ''' </summary>
        Private Shared Function ToCompatibilityHandle(result As DRAVOLIOFloatShowResult) As DRAVOLIOFloatHandle

            If result Is Nothing Then Return Nothing

            If result.Status = DRAVOLIOFloatShowStatus.Rejected Then
                Throw New InvalidOperationException("Float show rejected: " & result.Reason)
            End If

            Return result.Handle

        End Function

    End Class

End Namespace
