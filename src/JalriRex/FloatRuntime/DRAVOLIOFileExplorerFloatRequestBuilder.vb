' Builds the file explorer as a float request and can show it. CreateRequest checks its inputs and
' clones the options. It builds and configures a DRAVOLIOFileExplorerView, wraps it in float
' content, and wires the explorer's close, activate and view-mode events to the float session. It
' then picks the initial bounds from the argument, then the options, then a DPI-scaled centered
' default. Show is CreateRequest followed by handing the request to the root host's float runtime.
' The float's handle is only known once OnOpened runs, so a captured variable carries it to the
' view-mode selector as that popup's parent.
Option Strict On
Option Explicit On

Imports SkiaSharp

Imports JalriRex.Components
Imports JalriRex.Host

Namespace JalriRex.FloatRuntime

    Friend NotInheritable Class DRAVOLIOFileExplorerFloatRequestBuilder

        ''' <summary>
        ''' All members are Shared, so no instances are needed.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds the request but shows nothing. It throws on a null host or a blank ownerKey. The
        ''' key is trimmed and used both as the request owner and as the prefix of the view-mode
        ''' selector's owner key.
        ''' </summary>
        Public Shared Function CreateRequest(
                                    rootHost As DRAVOLIOSkiaRootHost,
                                    ownerKey As String,
                                    Optional options As DRAVOLIOFileExplorerFloatOptions = Nothing,
                                    Optional initialBoundsPx As SKRect = Nothing,
                                    Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                    Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                    Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                    Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            If String.IsNullOrWhiteSpace(ownerKey) Then
                Throw New ArgumentException("FileExplorer Float requires a non-empty ownerKey.", NameOf(ownerKey))
            End If

            ' When options is Nothing, a default instance is cloned, so the rest of the method
            ' always has a private options object.
            Dim effectiveOptions As DRAVOLIOFileExplorerFloatOptions =
                If(options, DRAVOLIOFileExplorerFloatOptions.CreateDefault()).Clone()

            Dim explorer As DRAVOLIOFileExplorerView = CreateExplorerFromOptions(effectiveOptions)
            Dim content As New DRAVOLIOFloatControlsContent("DRAVOLIOFileExplorerFloatContent", rootHost.ThemeHostCore, AddressOf rootHost.RequestInvalidate)
            content.Add(explorer)
            ' These flags set how the content takes input: Escape closes it, an outside pointer
            ' does not close it, and outside pointer input is swallowed.
            content.AcceptsPointerInput = True
            content.AcceptsKeyboardInput = True
            content.AcceptsTextInput = True
            content.CloseOnEscape = True
            content.CloseOnOutsidePointer = False
            content.SwallowOutsidePointer = True

            ' This stays Nothing until OnOpened assigns it. The getter lambda reads the variable
            ' each time the view-mode button fires, so it sees the handle set after opening rather
            ' than the initial Nothing.
            Dim selectExplorerViewMode As DRAVOLIOFloatHandle = Nothing

            WireExplorerToSession(rootHost, ownerKey.Trim(), explorer, content, effectiveOptions, Function() selectExplorerViewMode)

            Dim request As New DRAVOLIOFloatRequest With {
                .FloatKey = "DRAVOLIO.FileExplorer",
                .OwnerKey = ownerKey.Trim(),
                .Content = content,
                .ShowPolicy = showPolicy,
                .Shield = If(shield, DRAVOLIOFloatShieldOptions.None),
                .OnOpened = Sub(handle)
                                ' The handle is stored before the caller's callback runs, so the
                                ' selector can find its parent even if that callback opens the
                                ' selector.
                                selectExplorerViewMode = handle
                                onOpened?.Invoke(handle)
                            End Sub,
                .OnClosed = onClosed
            }

            ' AvailableBoundsPx is only set when the viewport is usable. Otherwise it is left
            ' unset here.
            Dim availablePx As SKRect = rootHost.GetSurfaceViewportPx(0.0F)
            If IsUsableRect(availablePx) Then
                request.AvailableBoundsPx = availablePx
            End If

            ' The optional argument defaults to an all-zero SKRect, which is empty. It therefore
            ' falls through to the options bounds, and then to the computed default.
            If IsUsableRect(initialBoundsPx) Then
                request.InitialBoundsPx = initialBoundsPx
            ElseIf IsUsableRect(effectiveOptions.BoundsPx) Then
                request.InitialBoundsPx = effectiveOptions.BoundsPx
            Else
                request.InitialBoundsPx = CreateDefaultCenteredBoundsPx(rootHost, availablePx)
            End If

            Return request
        End Function

        ''' <summary>
        ''' Takes the same arguments as CreateRequest and returns the handle from the float runtime.
        ''' Argument errors surface as exceptions before anything is shown.
        ''' </summary>
        Public Shared Function Show(
                                    rootHost As DRAVOLIOSkiaRootHost,
                                    ownerKey As String,
                                    Optional options As DRAVOLIOFileExplorerFloatOptions = Nothing,
                                    Optional initialBoundsPx As SKRect = Nothing,
                                    Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                    Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                    Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                    Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            Dim request As DRAVOLIOFloatRequest = CreateRequest(rootHost, ownerKey, options, initialBoundsPx, showPolicy, shield, onOpened, onClosed)
            Return rootHost.FloatRuntimeCore.Show(request)
        End Function

        ''' <summary>
        ''' A custom Root takes priority, and UseDefaultComputerRoot only matters when Root is
        ''' Nothing. If neither applies, no root is loaded. InitialFolder is navigated after the
        ''' roots are in place. ConfigureExplorer runs last, so it can override any setting made
        ''' here.
        ''' </summary>
        Private Shared Function CreateExplorerFromOptions(options As DRAVOLIOFileExplorerFloatOptions) As DRAVOLIOFileExplorerView
            Dim explorer As New DRAVOLIOFileExplorerView() With {
                .Name = "DRAVOLIOFileExplorerFloatView"
            }

            explorer.ShowCloseButton = options.ShowCloseButton
            ' A Nothing placeholder becomes an empty string.
            explorer.CommandBar.SearchPlaceholder = If(options.SearchPlaceholder, String.Empty)
            explorer.SetViewMode(options.InitialViewMode)

            If options.Root IsNot Nothing Then
                explorer.AddRoot(options.Root)
                explorer.RebuildFromModel()
            ElseIf options.UseDefaultComputerRoot Then
                explorer.LoadDefaultComputerRoot()
            End If

            If options.InitialFolder IsNot Nothing Then
                explorer.NavigateToFolder(options.InitialFolder)
            End If

            options.ConfigureExplorer?.Invoke(explorer)
            Return explorer
        End Function

        ''' <summary>
        ''' Each handler reads hostContent.Session when its event fires, not at wiring time. A
        ''' Nothing session makes close and accept do nothing.
        ''' </summary>
        Private Shared Sub WireExplorerToSession(
                                    rootHost As DRAVOLIOSkiaRootHost,
                                    ownerKey As String,
                                    explorer As DRAVOLIOFileExplorerView,
                                    hostContent As DRAVOLIOFloatControlsContent,
                                    options As DRAVOLIOFileExplorerFloatOptions,
                                    getParentHandle As Func(Of DRAVOLIOFloatHandle))

            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            If explorer Is Nothing Then Throw New ArgumentNullException(NameOf(explorer))
            If hostContent Is Nothing Then Throw New ArgumentNullException(NameOf(hostContent))
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))

            AddHandler explorer.CloseRequested, Sub(sender, e)
                                                    Dim session As IMASFloatSession = hostContent.Session
                                                    session?.Cancel()
                                                End Sub

            ' With AcceptOnItemActivated False, activation is ignored here. Otherwise the session
            ' is accepted with a snapshot of the explorer's selection and location.
            AddHandler explorer.ExplorerItemActivated, Sub(sender, e)
                                                           If options.AcceptOnItemActivated Then
                                                               Dim session As IMASFloatSession = hostContent.Session
                                                               session?.Accept(DRAVOLIOFileExplorerFloatResult.FromExplorer(explorer))
                                                           End If
                                                       End Sub

            AddHandler explorer.ViewModeRequested, Sub(sender, e)

                                                       If e Is Nothing Then Return

                                                       e.Handled = True

                                                       ' For example, owner "Main.Docs" gives
                                                       ' "Main.Docs.ViewMode", which keeps the selector
                                                       ' under its own owner key, separate from the
                                                       ' explorer float's.
                                                       Dim selectorOwnerKey As String = ownerKey & ".ViewMode"

                                                       Dim parentHandle As DRAVOLIOFloatHandle = Nothing

                                                       If getParentHandle IsNot Nothing Then
                                                           ' If the explorer float has not opened yet, this is
                                                           ' still Nothing and is passed on as is.
                                                           parentHandle = getParentHandle()
                                                       End If

                                                       Dim viewModeRequest =
                                                            DRAVOLIOFileExplorerViewModeFloatRequestBuilder.CreateRequest(
                                                                rootHost,
                                                                selectorOwnerKey,
                                                                e.CurrentViewMode,
                                                                e.AnchorRectPx,
                                                                parentHandle,
                                                                Sub(args)
                                                                    If args Is Nothing Then Return

                                                                    ' Only an accepted result holding a
                                                                    ' DRAVOLIOListViewMode changes the view. A cancel or
                                                                    ' any other value leaves the current mode as it is.
                                                                    If args.WasAccepted AndAlso
                                                                       args.Result IsNot Nothing AndAlso
                                                                       args.Result.Value IsNot Nothing AndAlso
                                                                       TypeOf args.Result.Value Is DRAVOLIOListViewMode Then

                                                                        explorer.SetViewMode(CType(args.Result.Value, DRAVOLIOListViewMode))
                                                                    End If
                                                                End Sub)

                                                       ' The returned handle is not kept. The chosen mode
                                                       ' comes back only through the callback above.
                                                       rootHost.FloatRuntimeCore.Show(viewModeRequest)

                                                   End Sub

        End Sub

        ''' <summary>
        ''' Example with dpi 1.5 and viewport (0,0,1200,800). Desired 1470x930 is capped at
        ''' 1200-48=1152 by 800-48=752. Left is (1200-1152)*0.5=24 and top is (800-752)*0.5=24,
        ''' giving (24,24,1176,776). It returns Empty when the host is Nothing or no usable viewport
        ''' can be found.
        ''' </summary>
        Private Shared Function CreateDefaultCenteredBoundsPx(rootHost As DRAVOLIOSkiaRootHost, availablePx As SKRect) As SKRect
            If rootHost Is Nothing Then Return SKRect.Empty

            If Not IsUsableRect(availablePx) Then
                availablePx = rootHost.GetSurfaceViewportPx(0.0F)
            End If

            If Not IsUsableRect(availablePx) Then Return SKRect.Empty

            ' DPI is floored at 0.01, so a zero or negative reading cannot produce a zero or
            ' negative size.
            Dim dpi As Single = Math.Max(0.01F, rootHost.GetDpi())
            Dim desiredWidth As Single = 980.0F * dpi
            Dim desiredHeight As Single = 620.0F * dpi

            ' The 32*dpi margin leaves 16*dpi on each side when the viewport caps the size.
            ' Math.Max keeps the size at least 1 when the viewport is smaller than the margin.
            desiredWidth = Math.Min(desiredWidth, Math.Max(1.0F, availablePx.Width - 32.0F * dpi))
            desiredHeight = Math.Min(desiredHeight, Math.Max(1.0F, availablePx.Height - 32.0F * dpi))

            Dim left As Single = availablePx.Left + (availablePx.Width - desiredWidth) * 0.5F
            Dim top As Single = availablePx.Top + (availablePx.Height - desiredHeight) * 0.5F

            Return New SKRect(left, top, left + desiredWidth, top + desiredHeight)
        End Function

        ''' <summary>
        ''' Width and height must both exceed 1 px, so a rect exactly 1 px wide counts as unusable.
        ''' </summary>
        Private Shared Function IsUsableRect(rect As SKRect) As Boolean
            Return Not rect.IsEmpty AndAlso rect.Width > 1.0F AndAlso rect.Height > 1.0F
        End Function

    End Class

End Namespace
