' Builds a float request that shows a centered panel shell, with optional toolbar and footer
' button rows around a scrollable body. CreateRequestCore runs a fixed pipeline: validate the
' inputs, size the float inside the available bounds, create the content and host, measure the
' shell's inner content rect, and split that rect into toolbar, body and footer. It then places an
' optional group box, lets the caller's ContentBuilder fill the body, and adds the command
' buttons. Child rectangles are computed in surface pixels, then handed to the host in logical
' units relative to the full content area. options.Completed is called when the float closes, and
' it can also be called directly by button clicks.
Imports ZenleNor.Application
Imports ZenleNor.Controls
Imports ZenleNor.Host
Imports ZenleNor.Rendering
Imports ZenleNor.Theming

Namespace ZenleNor.FloatRuntime
    ''' <summary>
    ''' Holds only shared members. The private constructor keeps it from being instantiated.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPanelShellFloatRequestBuilder

        ''' <summary>
        ''' Outer rectangle of the float in surface pixels. IsValid uses the same
        ''' more-than-one-pixel rule as IsUsableBounds.
        ''' </summary>
        Private Structure PanelShellLayout
            Friend FloatBoundsPx As SKRect

            Friend ReadOnly Property IsValid As Boolean
                Get
                    Return Not FloatBoundsPx.IsEmpty AndAlso FloatBoundsPx.Width > 1.0F AndAlso FloatBoundsPx.Height > 1.0F
                End Get
            End Property
        End Structure

        ''' <summary>
        ''' Result of splitting the content area into sections. A default instance has every rect
        ''' empty and both flags False, so IsValid is False; ResolveSectionsLayout returns it that
        ''' way whenever the body cannot be formed.
        ''' </summary>
        Private Structure PanelShellSectionsLayout
            Friend FullContentAreaPx As SKRect
            Friend ToolbarAreaPx As SKRect
            Friend BodyAreaPx As SKRect
            Friend FooterAreaPx As SKRect
            Friend HasToolbar As Boolean
            Friend HasFooter As Boolean

            Friend ReadOnly Property IsValid As Boolean
                Get
                    Return Not BodyAreaPx.IsEmpty AndAlso BodyAreaPx.Width > 1.0F AndAlso BodyAreaPx.Height > 1.0F
                End Get
            End Property
        End Structure

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each stage must produce usable bounds or an InvalidOperationException is thrown, so a
        ''' request is returned only when the float, content area, body and caller area all exceed
        ''' one pixel. Order matters: the host must exist before the shell can be measured from its
        ''' bounds, and the ContentBuilder runs before the command buttons are added. The host is
        ''' added to the content last.
        ''' </summary>
        Friend Shared Function CreateRequestCore(
            rootHost As DRAVOLIOSkiaRootHost,
            ownerKey As String,
            options As DRAVOLIOApplicationPanelShellOptions,
            Optional floatKey As String = "DRAVOLIO.Panel",
            Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
            Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            If String.IsNullOrWhiteSpace(ownerKey) Then Throw New ArgumentException("PanelShell float requires a non-empty ownerKey.", NameOf(ownerKey))
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))

            ' Options bounds are used when usable. Otherwise the surface viewport is queried, so a
            ' zero-sized options rect still yields a panel if the viewport is usable.
            Dim availableBoundsPx As SKRect = If(IsUsableBounds(options.AvailableBoundsPx), options.AvailableBoundsPx, rootHost.GetSurfaceViewportPx(0.0F))
            If Not IsUsableBounds(availableBoundsPx) Then
                Throw New InvalidOperationException("PanelShell float requires usable available bounds.")
            End If

            Dim layout As PanelShellLayout = ResolveLayout(options, availableBoundsPx)
            If Not layout.IsValid Then
                Throw New InvalidOperationException("PanelShell float layout could not be resolved.")
            End If

            ' Pointer and keyboard input are always accepted. Text input and the escape and
            ' outside-pointer dismissal settings come from options. The lambda makes the content's
            ' invalidations repaint the root host.
            Dim content As DRAVOLIOFloatControlsContent = New DRAVOLIOFloatControlsContent(
                If(options.Name, "DRAVOLIOPanelShellFloatContent"),
                rootHost.ThemeHostCore,
                Sub() rootHost.RequestInvalidate()) With {
                .AcceptsPointerInput = True,
                .AcceptsKeyboardInput = True,
                .AcceptsTextInput = options.AcceptsTextInput,
                .CloseOnEscape = options.CloseOnEscape,
                .CloseOnOutsidePointer = options.CloseOnOutsidePointer,
                .SwallowOutsidePointer = options.SwallowOutsidePointer
            }

            ' The content area has to be measured from the created host's bounds, because the
            ' shell chrome and visual padding take space from the float rectangle.
            Dim host = CreateHost(rootHost, options, layout.FloatBoundsPx)
            Dim fullContentAreaPx = ResolveFullContentAreaPx(rootHost, host, options)
            If Not IsUsableBounds(fullContentAreaPx) Then
                Throw New InvalidOperationException("PanelShell content area could not be resolved.")
            End If

            Dim sectionsLayout = ResolveSectionsLayout(options, fullContentAreaPx)
            If Not sectionsLayout.IsValid Then
                Throw New InvalidOperationException("PanelShell section layout could not be resolved.")
            End If

            host.ScrollbarEdgeInsetPx = Math.Max(0.0F, options.Content.ScrollbarEdgeInsetPx)
            ' Returns the body area, or the inner bounds of a ContentBody-placed group box when
            ' one was added.
            Dim callerContentAreaPx = ResolveCallerContentAreaPx(rootHost, host, options, sectionsLayout.BodyAreaPx, fullContentAreaPx)
            If Not IsUsableBounds(callerContentAreaPx) Then
                Throw New InvalidOperationException("PanelShell content body could not be resolved.")
            End If

            ' The scrollable area is given in logical units relative to the full content area's
            ' top-left, the same origin used for every fixed child below.
            Dim scrollableAreaRelative As SKRect = ToRelativeLogical(rootHost, fullContentAreaPx, callerContentAreaPx)
            host.SetScrollableArea(scrollableAreaRelative)
            ' Placement is a single value, so at most one of the two group box paths runs. The
            ' ContentBody variant was already added as fixed content in
            ' ResolveCallerContentAreaPx; here the ScrollableArea variant is configured on the
            ' host.
            If ShouldBuildScrollableAreaContentGroupBox(options) Then
                host.ConfigureScrollableAreaGroupBox(options.Content.GroupBox, ResolveDpi(rootHost))
            End If

            ' The builder gets a wrapper over the host and a rect at origin zero, sized as the
            ' caller area's pixels divided by dpi.
            If options.ContentBuilder IsNot Nothing Then
                options.ContentBuilder.Invoke(
                    New DRAVOLIOPanelShellContentHost(host, scrollableAreaRelative),
                    ToRelativeSizeLogical(rootHost, callerContentAreaPx))
            End If

            ' Toolbar buttons pass False, so a toolbar button that does not close the panel never
            ' calls options.Completed.
            If sectionsLayout.HasToolbar Then
                AddCommandBarButtons(
                    rootHost,
                    host,
                    options,
                    content,
                    options.Toolbar,
                    sectionsLayout.ToolbarAreaPx,
                    fullContentAreaPx,
                    "DRAVOLIOPanelShellToolbarButton_",
                    False)
            End If
            ' Footer buttons pass True, so a non-closing footer button still reports its result
            ' through options.Completed.
            If sectionsLayout.HasFooter Then
                AddCommandBarButtons(
                    rootHost,
                    host,
                    options,
                    content,
                    options.Footer,
                    sectionsLayout.FooterAreaPx,
                    fullContentAreaPx,
                    "DRAVOLIOPanelShellFooterButton_",
                    True)
            End If

            content.Add(host)

            ' A Nothing floatKey falls back to the default key, and ownerKey is trimmed; it was
            ' already checked to be non-blank. Without a shield argument the shield is None.
            Return New DRAVOLIOFloatRequest() With {
                .FloatKey = If(floatKey, "DRAVOLIO.Panel"),
                .OwnerKey = ownerKey.Trim(),
                .Content = content,
                .ShowPolicy = showPolicy,
                .Shield = If(shield, DRAVOLIOFloatShieldOptions.None),
                .AvailableBoundsPx = availableBoundsPx,
                .InitialBoundsPx = layout.FloatBoundsPx,
                .OnOpened = onOpened,
                .OnClosed =
                    Sub(args)
                        ' The panel's Completed callback runs before the caller's onClosed, on
                        ' every close.
                        DRAVOLIOPanelShellFloatRequestBuilder.InvokeCompleted(options, args)
                        If onClosed IsNot Nothing Then
                            onClosed(args)
                        End If
                    End Sub
            }
        End Function

        ''' <summary>
        ''' Builds the host at the float rectangle converted to logical units. Drag and close are
        ''' enabled from the SafeClone result, and both pads and the scrollbar inset are floored at
        ''' zero.
        ''' </summary>
        Private Shared Function CreateHost(rootHost As DRAVOLIOSkiaRootHost, options As DRAVOLIOApplicationPanelShellOptions, boundsPx As SKRect) As DRAVOLIOPanelShellFloatHost
            Dim host As DRAVOLIOPanelShellFloatHost = New DRAVOLIOPanelShellFloatHost() With {
                .Name = If(options.Name, "DRAVOLIOPanelShellFloatHost")
            }
            host.SetLocalLayoutBoundsInternal(rootHost.PxToLogical(boundsPx))
            host.ShellOptions = DRAVOLIOPanelShellDialogOptions.SafeClone(options.ShellOptions)
            host.VisualPadPx = Math.Max(0.0F, options.VisualPadPx)
            host.TopVisualPadPx = Math.Max(0.0F, options.TopVisualPadPx)
            host.ScrollbarEdgeInsetPx = Math.Max(0.0F, options.Content.ScrollbarEdgeInsetPx)
            host.PanelShellDragEnabled = host.ShellOptions.AllowHeaderDrag
            host.PanelShellCloseEnabled = host.ShellOptions.ShowCloseButton
            Return host
        End Function

        ''' <summary>
        ''' Returns the shell's content rect in pixels, or Empty when any input is missing or the
        ''' measure gives nothing; the caller treats Empty as a failure. DPI falls back to 1 by the
        ''' same rule as ResolveDpi.
        ''' </summary>
        Private Shared Function ResolveFullContentAreaPx(rootHost As DRAVOLIOSkiaRootHost, host As DRAVOLIOPanelShellFloatHost, options As DRAVOLIOApplicationPanelShellOptions) As SKRect
            If rootHost Is Nothing OrElse host Is Nothing OrElse options Is Nothing Then Return SKRect.Empty

            Dim shellOptions = DRAVOLIOPanelShellDialogOptions.SafeClone(options.ShellOptions)
            Dim hostBoundsPx = rootHost.LogicalToPx(host.BoundsLogical)
            ' The left, right and bottom edges are inset by VisualPadPx and the top by
            ' TopVisualPadPx. For example, a 400 by 300 host with pad 8 and top pad 4 gives a 384
            ' by 288 visual rect.
            Dim visualBoundsPx = New SKRect(
                hostBoundsPx.Left + Math.Max(0.0F, options.VisualPadPx),
                hostBoundsPx.Top + Math.Max(0.0F, options.TopVisualPadPx),
                hostBoundsPx.Right - Math.Max(0.0F, options.VisualPadPx),
                hostBoundsPx.Bottom - Math.Max(0.0F, options.VisualPadPx))
            ' If the pads leave one pixel or less in either direction, the unpadded host bounds
            ' are measured instead.
            If visualBoundsPx.Width <= 1.0F OrElse visualBoundsPx.Height <= 1.0F Then
                visualBoundsPx = hostBoundsPx
            End If

            Dim themeContext = rootHost.ThemeHostCore.TryGetContext()
            Dim dpi As Single = If(themeContext Is Nothing, 1.0F, themeContext.Dpi)
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
                dpi = 1.0F
            End If

            Dim shellResult = DRAVOLIOPanelShellDialogHost.Measure(dpi, visualBoundsPx, shellOptions, False, False)
            If shellResult Is Nothing OrElse shellResult.ContentRectPx.IsEmpty Then
                Return SKRect.Empty
            End If

            Return shellResult.ContentRectPx
        End Function

        ''' <summary>
        ''' The toolbar is carved from the top first, then the footer from the bottom of what is
        ''' left, and the body fills the gap. For example, with content from 0 to 400, a 40 px
        ''' toolbar with an 8 px gap and a 50 px footer with an 8 px gap give toolbar 0–40, footer
        ''' 350–400 and body 48–342 before padding.
        ''' </summary>
        Private Shared Function ResolveSectionsLayout(options As DRAVOLIOApplicationPanelShellOptions, fullContentAreaPx As SKRect) As PanelShellSectionsLayout
            Dim layout As PanelShellSectionsLayout = New PanelShellSectionsLayout()
            If options Is Nothing OrElse Not IsUsableBounds(fullContentAreaPx) Then Return layout

            layout.FullContentAreaPx = fullContentAreaPx

            Dim left As Single = fullContentAreaPx.Left
            Dim right As Single = fullContentAreaPx.Right
            Dim top As Single = fullContentAreaPx.Top
            Dim bottom As Single = fullContentAreaPx.Bottom

            If ShouldBuildToolbar(options) Then
                Dim toolbarHeightPx As Single = SafePositive(options.Toolbar.HeightPx, 0.0F)
                ' A toolbar is placed only if its full height fits; otherwise it is dropped and
                ' HasToolbar stays False, so no buttons are built for it.
                If toolbarHeightPx > 0.0F AndAlso top + toolbarHeightPx <= bottom Then
                    layout.ToolbarAreaPx = New SKRect(left, top, right, top + toolbarHeightPx)
                    layout.HasToolbar = True
                    top = layout.ToolbarAreaPx.Bottom + Math.Max(0.0F, options.Toolbar.ContentGapPx)
                End If
            End If

            If ShouldBuildFooter(options) Then
                Dim footerHeightPx As Single = SafePositive(options.Footer.HeightPx, 0.0F)
                ' The footer is checked against the top already moved down by the toolbar and its
                ' gap, so the two cannot overlap.
                If footerHeightPx > 0.0F AndAlso bottom - footerHeightPx >= top Then
                    layout.FooterAreaPx = New SKRect(left, bottom - footerHeightPx, right, bottom)
                    layout.HasFooter = True
                    bottom = layout.FooterAreaPx.Top - Math.Max(0.0F, options.Footer.ContentGapPx)
                End If
            End If

            ' The gaps can push bottom above top. In that case the body stays empty, and the
            ' caller throws on the invalid layout.
            If bottom <= top Then Return layout

            Dim bodyAreaPx As SKRect = New SKRect(left, top, right, bottom)
            ' Content padding is applied last. A result that ends up too small is caught by
            ' IsValid.
            layout.BodyAreaPx = options.Content.ApplyPadding(bodyAreaPx)
            Return layout
        End Function

        ''' <summary>
        ''' When the group box cannot fit, because its outer or inner bounds are unusable, the plain
        ''' body area is returned and no group box is added. The panel still opens in that case.
        ''' </summary>
        Private Shared Function ResolveCallerContentAreaPx(rootHost As DRAVOLIOSkiaRootHost,
                                                            host As DRAVOLIOPanelShellFloatHost,
                                                            options As DRAVOLIOApplicationPanelShellOptions,
                                                            bodyAreaPx As SKRect,
                                                            fullContentAreaPx As SKRect) As SKRect
            If rootHost Is Nothing OrElse host Is Nothing OrElse options Is Nothing Then Return SKRect.Empty
            If Not IsUsableBounds(bodyAreaPx) OrElse Not IsUsableBounds(fullContentAreaPx) Then Return SKRect.Empty
            If Not ShouldBuildContentBodyGroupBox(options) Then
                Return bodyAreaPx
            End If

            Dim groupBox = options.Content.GroupBox
            Dim dpi As Single = ResolveDpi(rootHost)
            Dim outerBoundsPx As SKRect = groupBox.ApplyOuterInset(bodyAreaPx)
            If Not IsUsableBounds(outerBoundsPx) Then Return bodyAreaPx

            Dim innerBoundsPx As SKRect = groupBox.ResolveInnerContentBoundsPx(outerBoundsPx, dpi)
            If Not IsUsableBounds(innerBoundsPx) Then Return bodyAreaPx

            Dim groupBoxControl As DRAVOLIOGroupBox = groupBox.CreateControl(dpi)
            groupBoxControl.Name = If(options.Name, "DRAVOLIOPanelShell") & "_ContentGroupBox"
            ' The group box frame sits at its outer bounds relative to the full content area,
            ' while the caller's content goes inside its inner bounds.
            host.AddFixedContent(groupBoxControl, ToRelativeLogical(rootHost, fullContentAreaPx, outerBoundsPx))
            Return innerBoundsPx
        End Function

        Private Shared Function ShouldBuildContentBodyGroupBox(options As DRAVOLIOApplicationPanelShellOptions) As Boolean
            If Not ShouldBuildContentGroupBox(options) Then Return False
            Return options.Content.GroupBox.Placement = DRAVOLIOApplicationPanelShellContentGroupBox.PlacementKind.ContentBody
        End Function

        Private Shared Function ShouldBuildScrollableAreaContentGroupBox(options As DRAVOLIOApplicationPanelShellOptions) As Boolean
            If Not ShouldBuildContentGroupBox(options) Then Return False
            Return options.Content.GroupBox.Placement = DRAVOLIOApplicationPanelShellContentGroupBox.PlacementKind.ScrollableArea
        End Function

        ''' <summary>
        ''' A group box needs non-null Content and GroupBox and Enabled set to True. Both placement
        ''' checks depend on this.
        ''' </summary>
        Private Shared Function ShouldBuildContentGroupBox(options As DRAVOLIOApplicationPanelShellOptions) As Boolean
            If options Is Nothing OrElse options.Content Is Nothing Then Return False
            If options.Content.GroupBox Is Nothing Then Return False
            Return options.Content.GroupBox.Enabled
        End Function

        ''' <summary>
        ''' Lays out the visible actions as one row of equal-width buttons, vertically centered in
        ''' the area. Height is the configured value, or the area height if unset, raised to at
        ''' least 24 px and never taller than the area. Width is at least 48 px and defaults to 96
        ''' px.
        ''' </summary>
        Private Shared Sub AddCommandBarButtons(
            rootHost As DRAVOLIOSkiaRootHost,
            host As DRAVOLIOPanelShellFloatHost,
            options As DRAVOLIOApplicationPanelShellOptions,
            content As DRAVOLIOFloatControlsContent,
            commandBar As DRAVOLIOApplicationPanelShellCommandBar,
            areaPx As SKRect,
            fullContentAreaPx As SKRect,
            namePrefix As String,
            notifyCompletedWhenNonClosing As Boolean)

            If rootHost Is Nothing OrElse host Is Nothing OrElse options Is Nothing OrElse content Is Nothing OrElse commandBar Is Nothing OrElse Not IsUsableBounds(areaPx) Then Return

            Dim actions = CollectVisibleActions(commandBar.Actions)
            If actions.Count = 0 Then Return

            Dim buttonHeightPx = Math.Min(areaPx.Height, Math.Max(24.0F, SafePositive(commandBar.ButtonHeightPx, areaPx.Height)))
            Dim buttonWidthPx = Math.Max(48.0F, SafePositive(commandBar.ButtonWidthPx, 96.0F))
            Dim buttonGapPx = Math.Max(0.0F, commandBar.ButtonGapPx)
            ' For example, 3 buttons of 96 px with an 8 px gap give 3×96 + 2×8 = 304 px. The gap
            ' count is floored at zero for the single-button case.
            Dim totalWidthPx = buttonWidthPx * actions.Count + buttonGapPx * Math.Max(0, actions.Count - 1)
            Dim x = ResolveCommandBarX(areaPx, commandBar.Alignment, Math.Max(0.0F, commandBar.EdgeInsetPx), totalWidthPx)
            Dim y = areaPx.Top + (areaPx.Height - buttonHeightPx) * 0.5F

            For i = 0 To actions.Count - 1
                Dim actionItem = actions(i)
                Dim buttonBoundsPx As SKRect = New SKRect(x, y, x + buttonWidthPx, y + buttonHeightPx)
                Dim button = CreateActionButton(actionItem, options, content, namePrefix, notifyCompletedWhenNonClosing)
                ' Each button gets its pixel rect converted to logical units relative to the full
                ' content area.
                host.AddFixedContent(button, ToRelativeLogical(rootHost, fullContentAreaPx, buttonBoundsPx))
                x += buttonWidthPx + buttonGapPx
            Next
        End Sub

        ''' <summary>
        ''' The click handler captures the action, options and content. It reads Enabled and
        ''' content.Session when the click happens, not when the button is built.
        ''' </summary>
        Private Shared Function CreateActionButton(
            actionItem As DRAVOLIOApplicationPanelAction,
            options As DRAVOLIOApplicationPanelShellOptions,
            content As DRAVOLIOFloatControlsContent,
            namePrefix As String,
            notifyCompletedWhenNonClosing As Boolean) As DRAVOLIOButton

            If actionItem Is Nothing Then Throw New ArgumentNullException(NameOf(actionItem))
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))
            If content Is Nothing Then Throw New ArgumentNullException(NameOf(content))

            Dim button As DRAVOLIOButton = New DRAVOLIOButton() With {
                .Name = If(namePrefix, "DRAVOLIOPanelShellButton_") & If(actionItem.CommandId, String.Empty),
                .Text = If(actionItem.Text, String.Empty),
                .Intent = actionItem.Intent,
                .Personality = actionItem.Personality,
                .Enabled = actionItem.Enabled,
                .Visible = actionItem.Visible,
                .IsDefaultButton = actionItem.IsDefaultButton
            }
            AddHandler button.Click,
                Sub(sender, e)
                    If actionItem Is Nothing OrElse Not actionItem.Enabled Then Return

                    ' A result is built from the command id and the options' UserState, then
                    ' passed first to the action's own callback and then to the closing or
                    ' notification path.
                    Dim actionResult = DRAVOLIOApplicationPanelResult.FromCommand(actionItem.CommandId, options.UserState)
                    If actionItem.Callback IsNot Nothing Then
                        actionItem.Callback.Invoke(actionResult)
                    End If
                    Dim session = content.Session
                    ' A closing action accepts through the session when one exists. Without a
                    ' session, it falls back to calling Completed directly.
                    If actionItem.CloseOnClick Then
                        If session IsNot Nothing Then
                            session.Accept(actionResult)
                        ElseIf options.Completed IsNot Nothing Then
                            options.Completed.Invoke(actionResult)
                        End If
                    ElseIf notifyCompletedWhenNonClosing AndAlso options.Completed IsNot Nothing Then
                        options.Completed.Invoke(actionResult)
                    End If
                End Sub
            Return button
        End Function

        Private Shared Function ShouldBuildToolbar(options As DRAVOLIOApplicationPanelShellOptions) As Boolean
            If options Is Nothing Then Return False
            Return ShouldBuildCommandBar(options.Toolbar)
        End Function

        Private Shared Function ShouldBuildFooter(options As DRAVOLIOApplicationPanelShellOptions) As Boolean
            If options Is Nothing Then Return False
            Return ShouldBuildCommandBar(options.Footer)
        End Function

        ''' <summary>
        ''' A bar counts only if it is Visible and has at least one non-null visible action, so an
        ''' empty or hidden bar takes no space in the section layout.
        ''' </summary>
        Private Shared Function ShouldBuildCommandBar(commandBar As DRAVOLIOApplicationPanelShellCommandBar) As Boolean
            If commandBar Is Nothing OrElse Not commandBar.Visible Then Return False
            Return CollectVisibleActions(commandBar.Actions).Count > 0
        End Function

        ''' <summary>
        ''' Always returns a new list, empty for a Nothing source. Null and invisible entries are
        ''' skipped in their original order.
        ''' </summary>
        Private Shared Function CollectVisibleActions(actions As IList(Of DRAVOLIOApplicationPanelAction)) As List(Of DRAVOLIOApplicationPanelAction)
            Dim result = New List(Of DRAVOLIOApplicationPanelAction)()
            If actions Is Nothing Then Return result

            For Each actionItem In actions
                If actionItem Is Nothing OrElse Not actionItem.Visible Then Continue For
                result.Add(actionItem)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Sizes the float as ratios of the available area, clamps the result to the options' min
        ''' and max, caps it at the available size and centers it. For example, 1000 by 800
        ''' available with ratios 0.6 and 0.5 gives 600 by 400 at left 200, top 200 relative to the
        ''' available origin.
        ''' </summary>
        Private Shared Function ResolveLayout(options As DRAVOLIOApplicationPanelShellOptions, availablePx As SKRect) As PanelShellLayout
            Dim layout As PanelShellLayout = New PanelShellLayout()
            If options Is Nothing OrElse Not IsUsableBounds(availablePx) Then Return layout

            Dim width = availablePx.Width * NormalizeRatio(options.WidthRatio, DRAVOLIOApplicationSurfaceSizeTokens.PanelShellDefaultWidthRatio)
            Dim height = availablePx.Height * NormalizeRatio(options.HeightRatio, DRAVOLIOApplicationSurfaceSizeTokens.PanelShellDefaultHeightRatio)
            ' The upper bound is raised to the minimum when MaxWidthPx is smaller, and Clamp lets
            ' the minimum win anyway. The height line follows the same rule.
            width = Clamp(width, Math.Max(1.0F, options.MinWidthPx), Math.Max(options.MinWidthPx, options.MaxWidthPx))
            height = Clamp(height, Math.Max(1.0F, options.MinHeightPx), Math.Max(options.MinHeightPx, options.MaxHeightPx))
            width = Math.Min(width, availablePx.Width)
            height = Math.Min(height, availablePx.Height)

            Dim left = availablePx.Left + (availablePx.Width - width) * 0.5F
            Dim top = availablePx.Top + (availablePx.Height - height) * 0.5F
            layout.FloatBoundsPx = New SKRect(left, top, left + width, top + height)
            Return layout
        End Function

        ''' <summary>
        ''' Center ignores the edge inset. End measures the inset from the right edge, and any other
        ''' alignment measures it from the left. For example, an area from 0 to 500 with a 304 px
        ''' row, End alignment and a 12 px inset gives x = 184.
        ''' </summary>
        Private Shared Function ResolveCommandBarX(areaPx As SKRect, alignment As DRAVOLIOApplicationPanelShellAlignment, edgeInsetPx As Single, totalWidthPx As Single) As Single
            Dim x As Single
            Select Case alignment
                Case DRAVOLIOApplicationPanelShellAlignment.Center
                    x = areaPx.Left + (areaPx.Width - totalWidthPx) * 0.5F
                Case DRAVOLIOApplicationPanelShellAlignment.End
                    x = areaPx.Right - edgeInsetPx - totalWidthPx
                Case Else
                    x = areaPx.Left + edgeInsetPx
            End Select

            ' The start is pulled back inside the area. A row wider than the area starts at the
            ' left edge and runs past the right edge.
            If x < areaPx.Left Then x = areaPx.Left
            If x + totalWidthPx > areaPx.Right Then x = Math.Max(areaPx.Left, areaPx.Right - totalWidthPx)
            Return x
        End Function

        ''' <summary>
        ''' Gives a zero-origin size by dividing the pixel width and height by the resolved dpi.
        ''' </summary>
        Private Shared Function ToRelativeSizeLogical(rootHost As DRAVOLIOSkiaRootHost, boundsPx As SKRect) As SKRect
            If rootHost Is Nothing Then Return SKRect.Empty
            Dim dpi As Single = ResolveDpi(rootHost)
            Return New SKRect(0.0F, 0.0F, boundsPx.Width / dpi, boundsPx.Height / dpi)
        End Function

        ''' <summary>
        ''' Converts both rects to logical units, then subtracts the origin's top-left. The result
        ''' is in the coordinate space of the full content area.
        ''' </summary>
        Private Shared Function ToRelativeLogical(rootHost As DRAVOLIOSkiaRootHost, originPx As SKRect, boundsPx As SKRect) As SKRect
            If rootHost Is Nothing Then Return SKRect.Empty
            Dim localBounds = rootHost.PxToLogical(boundsPx)
            Dim localOrigin = rootHost.PxToLogical(originPx)
            Return New SKRect(
                localBounds.Left - localOrigin.Left,
                localBounds.Top - localOrigin.Top,
                localBounds.Right - localOrigin.Left,
                localBounds.Bottom - localOrigin.Top)
        End Function

        ''' <summary>
        ''' Falls back to 1 when there is no theme context or the dpi is non-positive, NaN or
        ''' infinite, so callers can divide by the result.
        ''' </summary>
        Private Shared Function ResolveDpi(rootHost As DRAVOLIOSkiaRootHost) As Single
            If rootHost Is Nothing Then Return 1.0F
            Dim themeContext = rootHost.ThemeHostCore.TryGetContext()
            Dim dpi As Single = If(themeContext Is Nothing, 1.0F, themeContext.Dpi)
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F
            Return dpi
        End Function

        ''' <summary>
        ''' Both sides must exceed one pixel, so a rect of exactly 1 px is rejected.
        ''' </summary>
        Private Shared Function IsUsableBounds(bounds As SKRect) As Boolean
            Return Not bounds.IsEmpty AndAlso bounds.Width > 1.0F AndAlso bounds.Height > 1.0F
        End Function

        ''' <summary>
        ''' Non-positive or non-finite values return the fallback unclamped. Other values are
        ''' clamped to 0.05–1, so 1.5 becomes 1 and 0.01 becomes 0.05.
        ''' </summary>
        Private Shared Function NormalizeRatio(value As Single, fallback As Single) As Single
            If value <= 0.0F OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return fallback
            Return Math.Max(0.05F, Math.Min(1.0F, value))
        End Function

        ''' <summary>
        ''' Zero, negative, NaN and infinite values all return the fallback.
        ''' </summary>
        Private Shared Function SafePositive(value As Single, fallback As Single) As Single
            If value <= 0.0F OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return fallback
            Return value
        End Function

        ''' <summary>
        ''' When minValue is greater than maxValue, minValue is returned.
        ''' </summary>
        Private Shared Function Clamp(value As Single, minValue As Single, maxValue As Single) As Single
            Return Math.Max(minValue, Math.Min(maxValue, value))
        End Function

        ''' <summary>
        ''' Reports the close result to Completed. A DRAVOLIOApplicationPanelResult carried in the
        ''' close arguments is passed on; any close without one is reported as Cancel with the
        ''' options' UserState.
        ''' </summary>
        Private Shared Sub InvokeCompleted(options As DRAVOLIOApplicationPanelShellOptions, args As DRAVOLIOFloatClosedEventArgs)
            If options Is Nothing OrElse options.Completed Is Nothing Then Return

            Dim panelResult As DRAVOLIOApplicationPanelResult = Nothing
            If args IsNot Nothing AndAlso args.Result IsNot Nothing AndAlso args.Result.Value IsNot Nothing Then
                panelResult = TryCast(args.Result.Value, DRAVOLIOApplicationPanelResult)
            End If
            If panelResult Is Nothing Then
                panelResult = DRAVOLIOApplicationPanelResult.Cancel(options.UserState)
            End If
            options.Completed.Invoke(panelResult)
        End Sub

    End Class
End Namespace
