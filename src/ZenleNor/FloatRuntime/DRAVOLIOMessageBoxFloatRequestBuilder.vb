' Builds Float requests that show a message box through the Float runtime, without opening them.
' CreateRequest is the common path. It checks the host and owner, wraps the message model in a
' content object wired to the host's invalidate method, and fills in the available and initial
' bounds from the host viewport. The six shortcut functions only build a model and call
' CreateRequest with the queue-after-current policy and no shield or open callback. Default bounds
' start from the content's size contract, then a fallback resolver, then fixed metrics; a text
' measurement may override them, and the result is clamped to margins and centred.
Imports ZenleNor.Components
Imports ZenleNor.Diagnostics
Imports ZenleNor.Host
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.FloatRuntime

    ''' <summary>
    ''' Builder chuẩn hóa cho việc mở MessageBox bằng infrastructure FloatRuntime.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMessageBoxFloatRequestBuilder
        ''' <summary>
        ''' The private constructor prevents instances; all members are shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The owner key must be non-blank. A Nothing messageBox becomes an empty default model.
        ''' The default initialBoundsPx is an empty SKRect, which IsUsableRect rejects, so a centred
        ''' default is computed instead.
        ''' </summary>
        Friend Shared Function CreateRequest(rootHost As DRAVOLIOSkiaRootHost,
                                              ownerKey As String,
                                              messageBox As MessageBoxRequest,
                                              Optional initialBoundsPx As SKRect = Nothing,
                                              Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                                              Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                              Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                              Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            If String.IsNullOrWhiteSpace(ownerKey) Then
                Throw New ArgumentException("MessageBox Float requires a non-empty ownerKey.", NameOf(ownerKey))
            End If

            ' The content receives the host's RequestInvalidate so it can ask the host to redraw.
            Dim model As MessageBoxRequest = If(messageBox, New MessageBoxRequest())
            Dim content = New DRAVOLIOMessageBoxFloatContent(model, AddressOf rootHost.RequestInvalidate)
            ' Every message box uses the same float key. The owner key is trimmed, and a Nothing
            ' shield becomes None.
            Dim request = New DRAVOLIOFloatRequest() With {
                .FloatKey = "DRAVOLIO.MessageBox",
                .OwnerKey = ownerKey.Trim(),
                .Content = content,
                .ShowPolicy = showPolicy,
                .Shield = If(shield, DRAVOLIOFloatShieldOptions.None),
                .OnOpened = onOpened,
                .OnClosed = onClosed
            }

            ' The viewport is used only if it is larger than 1 px both ways. Otherwise
            ' AvailableBoundsPx keeps the request's own initial value.
            Dim viewportPx As SKRect = rootHost.GetSurfaceViewportPx(0F)
            If IsUsableRect(viewportPx) Then
                request.AvailableBoundsPx = viewportPx
            End If

            ' Caller bounds are used unchanged only when usable. Otherwise default bounds are
            ' computed from the same viewport, with the content object passed as the size
            ' contract.
            If IsUsableRect(initialBoundsPx) Then
                request.InitialBoundsPx = initialBoundsPx
            Else
                request.InitialBoundsPx = CreateDefaultCenteredBoundsPx(rootHost, viewportPx, model, content)
            End If

            Return request
        End Function

        ''' <summary>
        ''' Information, Success, Warning and Error differ only in the factory method called. Each
        ''' passes Nothing for bounds and shield, so the box is centred with default sizing and gets
        ''' no onOpened callback.
        ''' </summary>
        Friend Shared Function Information(rootHost As DRAVOLIOSkiaRootHost,
                                           ownerKey As String,
                                           message As String,
                                           Optional title As String = "Information",
                                           Optional detail As String = "",
                                           Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
            Return CreateRequest(rootHost, ownerKey, MessageBoxRequestFactory.Info(message, title, detail), Nothing, DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed, Nothing, Nothing, onClosed)
        End Function

        Friend Shared Function Success(rootHost As DRAVOLIOSkiaRootHost,
                                       ownerKey As String,
                                       message As String,
                                       Optional title As String = "Success",
                                       Optional detail As String = "",
                                       Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
            Return CreateRequest(rootHost, ownerKey, MessageBoxRequestFactory.Success(message, title, detail), Nothing, DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed, Nothing, Nothing, onClosed)
        End Function

        Friend Shared Function Warning(rootHost As DRAVOLIOSkiaRootHost,
                                       ownerKey As String,
                                       message As String,
                                       Optional title As String = "Warning",
                                       Optional detail As String = "",
                                       Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
            Return CreateRequest(rootHost, ownerKey, MessageBoxRequestFactory.Warning(message, title, detail), Nothing, DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed, Nothing, Nothing, onClosed)
        End Function

        Friend Shared Function [Error](rootHost As DRAVOLIOSkiaRootHost,
                                       ownerKey As String,
                                       message As String,
                                       Optional title As String = "Error",
                                       Optional detail As String = "",
                                       Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
            Return CreateRequest(rootHost, ownerKey, MessageBoxRequestFactory.Error(message, title, detail), Nothing, DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed, Nothing, Nothing, onClosed)
        End Function

        ''' <summary>
        ''' Unlike the four shortcuts above, title comes before message here and has no default.
        ''' Both are passed to the factory in that order.
        ''' </summary>
        Friend Shared Function Question(rootHost As DRAVOLIOSkiaRootHost,
                                        ownerKey As String,
                                        title As String,
                                        message As String,
                                        Optional detail As String = "",
                                        Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
            Return CreateRequest(rootHost, ownerKey, MessageBoxRequestFactory.Question(title, message, detail), Nothing, DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed, Nothing, Nothing, onClosed)
        End Function

        ''' <summary>
        ''' Builds its own Question-kind model with OK and Cancel buttons and a close button,
        ''' instead of calling the factory's Question method.
        ''' </summary>
        Friend Shared Function Confirm(rootHost As DRAVOLIOSkiaRootHost,
                                       ownerKey As String,
                                       title As String,
                                       message As String,
                                       Optional detail As String = "",
                                       Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
            Dim model = MessageBoxRequestBuilder.Create(MessageBoxKind.Question).
                WithTitle(title).
                WithMessage(message).
                WithDetail(detail).
                WithButtonsOKCancel().
                WithCloseButton(True).
                Build()
            Return CreateRequest(rootHost, ownerKey, model, Nothing, DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed, Nothing, Nothing, onClosed)
        End Function

        ''' <summary>
        ''' Returns SKRect.Empty when there is no host or no usable area. That empty rect then
        ''' becomes the request's InitialBoundsPx.
        ''' </summary>
        Private Shared Function CreateDefaultCenteredBoundsPx(rootHost As DRAVOLIOSkiaRootHost,
                                                             availablePx As SKRect,
                                                             messageBox As MessageBoxRequest,
                                                             surface As IMASFloatSurfaceSizeContract) As SKRect
            If rootHost Is Nothing Then Return SKRect.Empty

            ' Area that is not usable is replaced by one fresh viewport read before giving up.
            If Not IsUsableRect(availablePx) Then availablePx = rootHost.GetSurfaceViewportPx(0F)
            If Not IsUsableRect(availablePx) Then Return SKRect.Empty

            ' DPI is floored at 0.01, so the scaling below and the pixel-to-logical conversion
            ' never use zero or a negative value.
            Dim dpi As Single = Math.Max(0.01F, rootHost.GetDpi())
            ' Metrics come from the model's override when one is present, otherwise from defaults.
            ' The model may be Nothing here.
            Dim metrics As MessageBoxMetrics = If(messageBox IsNot Nothing AndAlso messageBox.MetricsOverride IsNot Nothing,
                                                  messageBox.MetricsOverride,
                                                  MessageBoxMetricsDefaults.Create())
            ' The theme context may be Nothing. The size context is then built without a theme,
            ' and text measurement is skipped.
            Dim context As JalriRexContext = ResolveContext(rootHost)
            Dim sizeContext As DRAVOLIOSizeContext = CreateSizeContext(availablePx, dpi, context)
            ' The content's size contract is tried first. If that fails, the generic resolver is
            ' used for the MessageBox surface kind with default size and density.
            Dim contractBoundsPx As SKRect = DRAVOLIOFloatSurfaceSizeContractResolver.TryResolveCenteredBoundsPixel(surface,
                                                                                                             sizeContext,
                                                                                                             availablePx,
                                                                                                             dpi,
                                                                                                             DRAVOLIOSize.Default)
            If Not IsUsableRect(contractBoundsPx) Then
                contractBoundsPx = DRAVOLIOFloatSurfaceSizeResolver.ResolveCenteredBoundsPixel(
                    DRAVOLIOFloatSurfaceKind.MessageBox,
                    availablePx,
                    dpi,
                    DRAVOLIOSize.Default,
                    DRAVOLIOControlDensity.Default)
            End If

            ' If neither resolver gives a usable rect, fixed metric sizes are scaled by dpi, with
            ' a minimum of 1 px. Example: FixedPanelWidth 400 at dpi 1.5 gives 600 px.
            Dim panelWidthPx As Single = If(IsUsableRect(contractBoundsPx), contractBoundsPx.Width, Math.Max(1F, metrics.FixedPanelWidth * dpi))
            Dim panelHeightPx As Single = If(IsUsableRect(contractBoundsPx), contractBoundsPx.Height, Math.Max(1F, metrics.FixedPanelHeight * dpi))

            ' The measured size replaces each dimension independently, and only when that
            ' dimension exceeds 1 px.
            If context IsNot Nothing Then
                Dim measured As MessageBoxMeasureResult = MessageBoxMeasureEngine.Measure(dpi, messageBox, context, metrics)
                If measured IsNot Nothing Then
                    If measured.PanelWidth > 1F Then panelWidthPx = measured.PanelWidth
                    If measured.PanelHeight > 1F Then panelHeightPx = measured.PanelHeight
                End If
            End If

            ' The margin is the larger of the token minimum and the metrics margin, both scaled by
            ' dpi.
            Dim edgeMarginPx As Single = Math.Max(ZenleNor.Values.MessageBoxTokens.ViewportEdgeMarginMinDip * dpi, metrics.ViewportEdgeMargin * dpi)
            ' Clamping example: viewport 800 by 600 px with a 24 px margin and a panel of 900 by
            ' 300. The maximum width is 752, so the width becomes 752 and the height stays 300.
            Dim maxWidthPx As Single = Math.Max(1F, availablePx.Width - edgeMarginPx * 2F)
            Dim maxHeightPx As Single = Math.Max(1F, availablePx.Height - edgeMarginPx * 2F)
            panelWidthPx = Math.Min(Math.Max(1F, panelWidthPx), maxWidthPx)
            panelHeightPx = Math.Min(Math.Max(1F, panelHeightPx), maxHeightPx)

            ' Continuing the example at origin 0,0: left = (800 - 752) * 0.5 = 24 and top = (600 -
            ' 300) * 0.5 = 150, giving the rect 24,150 to 776,450. A viewport offset is added
            ' through Left and Top.
            Dim left As Single = availablePx.Left + (availablePx.Width - panelWidthPx) * 0.5F
            Dim top As Single = availablePx.Top + (availablePx.Height - panelHeightPx) * 0.5F
            Return New SKRect(left, top, left + panelWidthPx, top + panelHeightPx)
        End Function

        ''' <summary>
        ''' Converts the pixel viewport to logical units, clamping each side to at least 1 px before
        ''' conversion.
        ''' </summary>
        Private Shared Function CreateSizeContext(availablePx As SKRect,
                                                  dpi As Single,
                                                  themeContext As JalriRexContext) As DRAVOLIOSizeContext
            Dim safeDpi As Single = Math.Max(0.01F, dpi)
            Dim logicalViewport As New SKSize(
                DRAVOLIOLayoutDpiResolver.PixelToLogical(Math.Max(1F, availablePx.Width), safeDpi),
                DRAVOLIOLayoutDpiResolver.PixelToLogical(Math.Max(1F, availablePx.Height), safeDpi))
            ' Without a theme, the runtime size profile is used directly. With a theme, a layout
            ' gateway is built from the theme, profile and dpi. Neither path supplies a text
            ' measure contract, and the themed path passes no diagnostic bag.
            If themeContext Is Nothing Then Return New DRAVOLIOSizeContext(logicalViewport, DRAVOLIORuntimeSizeProfileService.Current, safeDpi, CType(Nothing, JalriRexContext))

            Return New DRAVOLIOSizeContext(
                logicalViewport,
                DRAVOLIOSizeLayoutIntegrationGateway.Create(themeContext, DRAVOLIORuntimeSizeProfileService.Current, safeDpi, CType(Nothing, IMASTextMeasureContract)),
                CType(Nothing, DRAVOLIOSizeLayoutDiagnosticBag))
        End Function

        ''' <summary>
        ''' Any exception from the theme lookup is swallowed as diagnostic-only and yields Nothing.
        ''' Sizing then falls back instead of request creation failing.
        ''' </summary>
        Private Shared Function ResolveContext(rootHost As DRAVOLIOSkiaRootHost) As JalriRexContext
            If rootHost Is Nothing Then Return Nothing

            Try
                Return rootHost.ThemeHostCore.TryGetContext()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "MessageBox.Float.ResolveContext", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' A rect is usable only if it is non-empty and strictly larger than 1 px in each
        ''' direction, so a rect exactly 1 px wide is rejected.
        ''' </summary>
        Private Shared Function IsUsableRect(rect As SKRect) As Boolean
            Return Not rect.IsEmpty AndAlso rect.Width > 1F AndAlso rect.Height > 1F
        End Function

    End Class

End Namespace
