' Turns a root host and panel options into a ready float request. It takes the available bounds
' from the options or, failing that, from the host viewport, then sizes and centres a group box
' inside them. Room for a footer row is held back, the caller's content builder fills the rest,
' and right-aligned footer buttons go into the held-back strip before the group is wrapped in
' float content. Pixel rects become group-relative logical rects through the host's conversions.
' Button clicks and the request's close callback both send results to options.Completed. The steps
' must run in order: group, then content area, then footer.
Imports System.IO
Imports JalriRex.Components
Imports JalriRex.Controls
Imports JalriRex.Host
Imports JalriRex.Theming
Imports SkiaSharp

Namespace JalriRex.FloatRuntime

    ''' <summary>
    ''' Builds a ready-to-show DRAVOLIOGroupBox float panel request from a root host and user-facing options.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatPanelRequestBuilder

        ''' <summary>
        ''' The private constructor blocks instances, since every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Creates a float request that shows a relocatable DRAVOLIOGroupBox panel inside the float layer.
        ''' </summary>
        Friend Shared Function CreateRequest(
            rootHost As DRAVOLIOSkiaRootHost,
            ownerKey As String,
            options As DRAVOLIOFloatPanelOptions,
            Optional floatKey As String = "DRAVOLIO.Panel",
            Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
            Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            ' Forwards every argument unchanged, so the checks and building all happen in
            ' CreateRequestCore.
            Return CreateRequestCore(rootHost, ownerKey, options, floatKey, showPolicy, shield, onOpened, onClosed)
        End Function

        ''' <summary>
        ''' Creates a float request that shows a relocatable DRAVOLIOGroupBox panel inside the float layer.
        ''' </summary>
        Friend Shared Function CreateRequestCore(
            rootHost As DRAVOLIOSkiaRootHost,
            ownerKey As String,
            options As DRAVOLIOFloatPanelOptions,
            Optional floatKey As String = "DRAVOLIO.Panel",
            Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
            Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            ' Whitespace-only keys are rejected here because the key is trimmed when the request
            ' is built.
            If String.IsNullOrWhiteSpace(ownerKey) Then Throw New ArgumentException("Float panel requires a non-empty ownerKey.", NameOf(ownerKey))
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))

            ' Usable bounds in the options take precedence. The host viewport is asked for only
            ' when they are empty, too small or not finite, and it must pass the same check.
            Dim availableBoundsPx = If(IsUsableBounds(options.AvailableBoundsPx), options.AvailableBoundsPx, rootHost.GetSurfaceViewportPx(0.0F))
            If Not IsUsableBounds(availableBoundsPx) Then Throw New InvalidOperationException("Float panel requires usable available bounds.")

            Dim layout = ResolveLayout(options, availableBoundsPx)
            ' ResolveLayout reports failure through IsValid rather than throwing, so this is where
            ' a zero-size result becomes an exception.
            If Not layout.IsValid Then Throw New InvalidOperationException("Float panel layout could not be resolved.")

            ' The invalidate callback lets the content ask the root host to repaint. The name
            ' falls back to a fixed string when the options give none.
            Dim content As New DRAVOLIOFloatControlsContent(If(options.Name, "DRAVOLIOFloatPanelContent"), rootHost.ThemeHostCore, AddressOf rootHost.RequestInvalidate)
            ' Pointer and keyboard input are always on, so the footer buttons and Escape can work.
            ' Text input is left to the options.
            content.AcceptsPointerInput = True
            content.AcceptsKeyboardInput = True
            content.AcceptsTextInput = options.AcceptsTextInput
            content.CloseOnEscape = options.CloseOnEscape
            content.CloseOnOutsidePointer = options.CloseOnOutsidePointer
            content.SwallowOutsidePointer = options.SwallowOutsidePointer

            ' The group must exist before the content area is resolved, because that area comes
            ' from the group's own content bounds after padding.
            Dim group = CreateGroup(rootHost, options, layout.GroupBoundsPx)
            Dim contentAreaPx = ResolveContentAreaPx(rootHost, group, options)
            If Not IsUsableBounds(contentAreaPx) Then Throw New InvalidOperationException("Float panel content area could not be resolved.")

            ' The builder gets a rect relative to the group, in logical units, that already
            ' excludes the footer strip. A null builder leaves the panel with only its footer.
            options.ContentBuilder?.Invoke(group, ToRelativeLogical(rootHost, group, contentAreaPx))

            If ShouldBuildFooter(options) Then
                ' Footer buttons are laid out below contentAreaPx, so they depend on the same area
                ' handed to the builder.
                AddFooterButtons(rootHost, group, options, content, contentAreaPx)
            End If

            ' The group is added only after the builder and footer have filled it, so the content
            ' receives a complete tree.
            content.Add(group)

            ' InitialBoundsPx is the padded float rect, not the group rect, leaving room around
            ' the group for its shadow.
            Return New DRAVOLIOFloatRequest() With {
                .FloatKey = If(floatKey, "DRAVOLIO.Panel"),
                .OwnerKey = ownerKey.Trim(),
                .Content = content,
                .ShowPolicy = showPolicy,
                .Shield = If(shield, DRAVOLIOFloatShieldOptions.None),
                .AvailableBoundsPx = availableBoundsPx,
                .InitialBoundsPx = layout.FloatBoundsPx,
                .OnOpened = onOpened,
                .OnClosed = Sub(args As DRAVOLIOFloatClosedEventArgs)
                                ' InvokeCompleted runs before the caller's onClosed, so Completed
                                ' always sees the result first.
                                InvokeCompleted(options, args)
                                onClosed?.Invoke(args)
                            End Sub
            }
        End Function

        Private Shared Function CreateGroup(
            rootHost As DRAVOLIOSkiaRootHost,
            options As DRAVOLIOFloatPanelOptions,
            boundsPx As SKRect) As DRAVOLIOGroupBox

            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))

            ' The group works in logical units, so both its bounds and its padding are converted
            ' from pixels.
            Dim boundsLogical = rootHost.PxToLogical(boundsPx)
            Dim paddingLeft = PxLengthToLogical(rootHost, options.PaddingLeftPx)
            Dim paddingTop = PxLengthToLogical(rootHost, options.PaddingTopPx)
            Dim paddingRight = PxLengthToLogical(rootHost, options.PaddingRightPx)
            Dim paddingBottom = PxLengthToLogical(rootHost, options.PaddingBottomPx)

            Dim group = DRAVOLIOGroupBox.Create(options.Title).
                WithBounds(boundsLogical).
                WithSurfaceSource(options.SurfaceSource).
                WithBorderRecipe(options.BorderRecipe).
                WithBorderStrength(options.BorderStrength).
                WithPremiumBorder(options.DrawPremiumBorder).
                WithShadow(options.DrawShadow).
                WithSeparator(options.DrawSeparator).
                WithTitleNotch(options.TitleNotchEnabled).
                WithTitlePlateStrength(options.TitlePlateStrength).
                WithTitleLift(options.TitleLift).
                WithPadding(paddingLeft, paddingTop, paddingRight, paddingBottom)

            ' A null name becomes an empty string here, unlike the content, which falls back to a
            ' fixed name.
            group.Name = If(options.Name, String.Empty)
            Return group
        End Function

        Private Shared Function ResolveContentAreaPx(
            rootHost As DRAVOLIOSkiaRootHost,
            group As DRAVOLIOGroupBox,
            options As DRAVOLIOFloatPanelOptions) As SKRect

            If rootHost Is Nothing OrElse group Is Nothing OrElse options Is Nothing Then Return SKRect.Empty

            ' Content bounds already subtract the group padding set in CreateGroup.
            Dim contentLogical = group.GetContentBoundsLogical()
            If Not IsUsableBounds(contentLogical) Then Return SKRect.Empty

            Dim contentPx = rootHost.LogicalToPx(contentLogical)
            Dim contentHeightPx = contentPx.Height

            If ShouldBuildFooter(options) Then
                ' The reserve is at least ActionButtonHeightPx. Example: content height 300,
                ' FooterHeightPx 38 and gap 12 leave 300 - 38 - 12 = 250 for content.
                contentHeightPx -= Math.Max(DRAVOLIOFloatPanelTokens.ActionButtonHeightPx, options.FooterHeightPx)
                contentHeightPx -= Math.Max(0.0F, options.ContentFooterGapPx)
            End If

            ' If the footer reserve takes nearly all the height, this returns empty and
            ' CreateRequestCore throws.
            If contentHeightPx <= 1.0F Then Return SKRect.Empty
            ' Only the bottom edge moves. The footer later starts at this bottom plus the same
            ' gap, so it sits inside the reserved strip.
            Return New SKRect(contentPx.Left, contentPx.Top, contentPx.Right, contentPx.Top + contentHeightPx)
        End Function

        ''' <summary>
        ''' Mirrors CollectVisibleActions, so a footer is reserved only when at least one visible,
        ''' non-null action exists.
        ''' </summary>
        Private Shared Function ShouldBuildFooter(options As DRAVOLIOFloatPanelOptions) As Boolean
            If options Is Nothing Then Return False
            If Not options.ShowFooter Then Return False
            If options.Actions Is Nothing OrElse options.Actions.Count = 0 Then Return False

            For Each actionItem In options.Actions
                If actionItem IsNot Nothing AndAlso actionItem.Visible Then
                    Return True
                End If
            Next

            Return False
        End Function

        Private Shared Sub AddFooterButtons(
            rootHost As DRAVOLIOSkiaRootHost,
            group As DRAVOLIOGroupBox,
            options As DRAVOLIOFloatPanelOptions,
            content As DRAVOLIOFloatControlsContent,
            contentAreaPx As SKRect)

            If rootHost Is Nothing OrElse group Is Nothing OrElse options Is Nothing OrElse content Is Nothing Then Return
            If Not IsUsableBounds(contentAreaPx) Then Return

            Dim actions = CollectVisibleActions(options.Actions)
            If actions.Count = 0 Then Return

            ' These use the same floors as ResolveContentAreaPx, keeping button height equal to
            ' the reserved strip.
            Dim footerHeight = Math.Max(DRAVOLIOFloatPanelTokens.ActionButtonHeightPx, options.FooterHeightPx)
            ' Every button gets the same width, never below FooterButtonMinWidthPx.
            Dim buttonWidth = Math.Max(DRAVOLIOFloatPanelTokens.FooterButtonMinWidthPx, options.FooterButtonWidthPx)
            Dim buttonGap = Math.Max(0.0F, options.FooterButtonGapPx)
            Dim totalWidth = buttonWidth * actions.Count + buttonGap * Math.Max(0, actions.Count - 1)
            ' Buttons are right-aligned. Example: area 100 to 700, two buttons of 118 and gap 10
            ' give total 246, start 454, buttons at 454-572 and 582-700. If the row is wider than
            ' the area, it starts at the left edge and runs past the right.
            Dim startXPx = Math.Max(contentAreaPx.Left, contentAreaPx.Right - totalWidth)
            Dim footerTopPx = contentAreaPx.Bottom + Math.Max(0.0F, options.ContentFooterGapPx)

            For index = 0 To actions.Count - 1
                Dim actionItem = actions(index)
                If actionItem Is Nothing Then Continue For

                Dim buttonLeftPx = startXPx + index * (buttonWidth + buttonGap)
                Dim button = CreateFooterButton(actionItem, options, content)
                Dim buttonBoundsPx As New SKRect(buttonLeftPx, footerTopPx, buttonLeftPx + buttonWidth, footerTopPx + footerHeight)
                ' Button rects are built in absolute pixels and converted to the group's relative
                ' logical space, the same space given to the content builder.
                group.Add(button, ToRelativeLogical(rootHost, group, buttonBoundsPx))
            Next
        End Sub

        Private Shared Function CreateFooterButton(
            actionItem As DRAVOLIOFloatPanelAction,
            options As DRAVOLIOFloatPanelOptions,
            content As DRAVOLIOFloatControlsContent) As DRAVOLIOButton

            ' Two actions with the same command identifier get the same button name.
            Dim button As New DRAVOLIOButton With {
                .Name = BuildButtonName(actionItem)
            }

            button.Text = If(actionItem.Text, String.Empty)
            button.Intent = actionItem.Intent
            button.Personality = actionItem.Personality
            button.Enabled = actionItem.Enabled
            button.Visible = actionItem.Visible
            button.IsDefaultButton = actionItem.IsDefaultButton

            AddHandler button.Click, Sub(sender As Object, e As EventArgs)
                                         ' Enabled is read again at click time, so disabling the
                                         ' action after the panel is built still blocks it.
                                         If actionItem Is Nothing OrElse Not actionItem.Enabled Then Return

                                         ' The result carries the panel-wide UserState from the
                                         ' options, not anything held by the action.
                                         Dim result = DRAVOLIOFloatPanelResult.FromCommand(actionItem.CommandId, options.UserState)
                                         ' The action's own callback runs before any close. It
                                         ' runs even when no session is attached yet.
                                         actionItem.Callback?.Invoke(result)

                                         ' The session is read at click time. Without one, the
                                         ' click does nothing beyond the action callback.
                                         Dim session = content.Session
                                         If session IsNot Nothing Then
                                             If actionItem.CloseOnClick Then
                                                 ' Closing actions accept the session with the
                                                 ' result. If that close reaches OnClosed,
                                                 ' InvokeCompleted reports it.
                                                 session.Accept(result)
                                             Else
                                                 ' Non-closing actions call Completed directly, so
                                                 ' Completed can fire on each such click and once
                                                 ' more when the panel finally closes.
                                                 options.Completed?.Invoke(result)
                                             End If
                                         End If
                                     End Sub

            Return button
        End Function

        Private Shared Function CollectVisibleActions(actions As IList(Of DRAVOLIOFloatPanelAction)) As List(Of DRAVOLIOFloatPanelAction)
            Dim result As New List(Of DRAVOLIOFloatPanelAction)()
            If actions Is Nothing Then Return result

            For Each actionItem In actions
                If actionItem IsNot Nothing AndAlso actionItem.Visible Then
                    result.Add(actionItem)
                End If
            Next

            Return result
        End Function

        Private Shared Function ResolveLayout(options As DRAVOLIOFloatPanelOptions, availableBoundsPx As SKRect) As PanelLayout
            Dim invalidLayout As New PanelLayout() With {
                .GroupBoundsPx = SKRect.Empty,
                .FloatBoundsPx = SKRect.Empty,
                .IsValid = False
            }

            If options Is Nothing Then Return invalidLayout
            If Not IsUsableBounds(availableBoundsPx) Then Return invalidLayout

            ' The width is the smaller of MaxWidthPx and the available width times the clamped
            ' ratio. Example: available 1000x800 with MaxWidthPx 760 and ratio 0.72 gives min(760,
            ' 720) = 720. With MaxHeightPx 520 and ratio 0.72, the height is min(520, 576) = 520.
            Dim width = Math.Min(Math.Max(1.0F, options.MaxWidthPx), availableBoundsPx.Width * ClampRatio(options.WidthRatio, 0.1F, 1.0F))
            Dim height = Math.Min(Math.Max(1.0F, options.MaxHeightPx), availableBoundsPx.Height * ClampRatio(options.HeightRatio, 0.1F, 1.0F))

            ' A panel below its minimum is raised to that minimum, capped by the available size
            ' less both side pads. Example: available width 400 at ratio 0.72 gives 288; with
            ' MinWidthPx 360 and pad 18 it becomes min(364, 360) = 360.
            If width < options.MinWidthPx Then width = Math.Min(availableBoundsPx.Width - options.VisualPadPx * 2.0F, options.MinWidthPx)
            If height < options.MinHeightPx Then height = Math.Min(availableBoundsPx.Height - options.TopVisualPadPx * 2.0F, options.MinHeightPx)

            If width <= 1.0F OrElse height <= 1.0F Then Return invalidLayout

            ' The group is centred on the available bounds. Continuing 1000x800 with a 720x520
            ' panel gives 140,140 to 860,660.
            Dim groupBoundsPx As New SKRect(
                availableBoundsPx.MidX - width * 0.5F,
                availableBoundsPx.MidY - height * 0.5F,
                availableBoundsPx.MidX + width * 0.5F,
                availableBoundsPx.MidY + height * 0.5F)

            Dim sidePad = Math.Max(0.0F, options.VisualPadPx)
            Dim topPad = Math.Max(0.0F, options.TopVisualPadPx)

            ' The float rect grows by the pads. With both pads at 18, the example becomes 122,122
            ' to 878,678.
            Dim floatBoundsPx As New SKRect(
                groupBoundsPx.Left - sidePad,
                groupBoundsPx.Top - topPad,
                groupBoundsPx.Right + sidePad,
                groupBoundsPx.Bottom + sidePad)

            Return New PanelLayout() With {
                .GroupBoundsPx = groupBoundsPx,
                .FloatBoundsPx = floatBoundsPx,
                .IsValid = True
            }
        End Function

        Private Shared Function ToRelativeLogical(rootHost As DRAVOLIOSkiaRootHost, group As DRAVOLIOGroupBox, rectPx As SKRect) As SKRect
            If rootHost Is Nothing OrElse group Is Nothing Then Return SKRect.Empty
            If rectPx.IsEmpty Then Return SKRect.Empty

            ' The group's logical bounds are turned back into pixels so the subtraction happens in
            ' the same units as rectPx.
            Dim origin = rootHost.LogicalToPx(group.BoundsLogical)
            Dim relativePx As New SKRect(
                rectPx.Left - origin.Left,
                rectPx.Top - origin.Top,
                rectPx.Right - origin.Left,
                rectPx.Bottom - origin.Top)

            ' Example: group left at 140 px and a rect left at 158 px give 18 px, which
            ' PxToLogical then scales.
            Return rootHost.PxToLogical(relativePx)
        End Function

        Private Shared Function ToRelativeLogicalSize(rootHost As DRAVOLIOSkiaRootHost, rectPx As SKRect) As SKRect
            If rootHost Is Nothing Then Return SKRect.Empty
            If Not IsUsableBounds(rectPx) Then Return SKRect.Empty

            Dim dpi = rootHost.GetDpi()
            ' A zero, negative or non-finite factor falls back to 1, so the division stays finite.
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F

            Return New SKRect(0.0F, 0.0F, rectPx.Width / dpi, rectPx.Height / dpi)
        End Function

        ''' <summary>
        ''' Completed always receives a non-null result. Any close that is not accepted with a
        ''' DRAVOLIOFloatPanelResult value is reported as a cancel carrying the options' UserState.
        ''' </summary>
        Private Shared Sub InvokeCompleted(options As DRAVOLIOFloatPanelOptions, args As DRAVOLIOFloatClosedEventArgs)
            If options Is Nothing OrElse options.Completed Is Nothing Then Return

            Dim result As DRAVOLIOFloatPanelResult = Nothing

            ' WasAccepted and a non-null Result are both required before the value is examined.
            If args IsNot Nothing AndAlso args.WasAccepted AndAlso args.Result IsNot Nothing Then
                result = TryCast(args.Result.Value, DRAVOLIOFloatPanelResult)
            End If

            If result Is Nothing Then
                result = DRAVOLIOFloatPanelResult.Cancel(options.UserState)
            End If

            options.Completed.Invoke(result)
        End Sub

        ''' <summary>
        ''' Creates a standard cancel action for generic input and settings panels.
        ''' </summary>
        Public Shared Function CreateStandardCancelAction(Optional text As String = "Cancel", Optional commandId As String = "cancel") As DRAVOLIOFloatPanelAction
            Return New DRAVOLIOFloatPanelAction(text, commandId) With {
                .Intent = ButtonIntent.Subtle,
                .Personality = ButtonPersonality.DRAVOLIO,
                .Enabled = True,
                .Visible = True,
                .IsDefaultButton = False,
                .CloseOnClick = True
            }
        End Function

        ''' <summary>
        ''' Creates a standard apply action for generic input and settings panels.
        ''' </summary>
        Public Shared Function CreateStandardApplyAction(Optional text As String = "Apply", Optional commandId As String = "apply") As DRAVOLIOFloatPanelAction
            Return New DRAVOLIOFloatPanelAction(text, commandId) With {
                .Intent = ButtonIntent.Primary,
                .Personality = ButtonPersonality.DRAVOLIO,
                .Enabled = True,
                .Visible = True,
                .IsDefaultButton = True,
                .CloseOnClick = True
            }
        End Function

        ''' <summary>
        ''' Creates a standard OK action for generic input and settings panels.
        ''' </summary>
        Public Shared Function CreateStandardOkAction(Optional text As String = "OK", Optional commandId As String = "ok") As DRAVOLIOFloatPanelAction
            Return New DRAVOLIOFloatPanelAction(text, commandId) With {
                .Intent = ButtonIntent.Primary,
                .Personality = ButtonPersonality.DRAVOLIO,
                .Enabled = True,
                .Visible = True,
                .IsDefaultButton = True,
                .CloseOnClick = True
            }
        End Function

        Private Shared Function ClampRatio(value As Single, minValue As Single, maxValue As Single) As Single
            ' Non-finite input maps to the minimum, so a NaN ratio yields the smallest panel
            ' fraction.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return minValue
            If value < minValue Then Return minValue
            If value > maxValue Then Return maxValue
            Return value
        End Function

        Private Shared Function IsUsableBounds(bounds As SKRect) As Boolean
            If bounds.IsEmpty Then Return False
            ' NaN widths pass this comparison because NaN compares false, so the next two checks
            ' are still needed.
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return False
            If Single.IsNaN(bounds.Width) OrElse Single.IsInfinity(bounds.Width) Then Return False
            If Single.IsNaN(bounds.Height) OrElse Single.IsInfinity(bounds.Height) Then Return False

            Return True
        End Function

        Private Shared Function PxLengthToLogical(rootHost As DRAVOLIOSkiaRootHost, valuePx As Single) As Single
            If rootHost Is Nothing Then Return Math.Max(0.0F, valuePx)

            Dim dpi = rootHost.GetDpi()
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F
            ' Negative or non-finite lengths become 0 once a host exists. Example: 18 px at factor
            ' 1.5 gives 12.
            If Single.IsNaN(valuePx) OrElse Single.IsInfinity(valuePx) OrElse valuePx < 0.0F Then Return 0.0F

            Return valuePx / dpi
        End Function

        Private Shared Function BuildButtonName(actionItem As DRAVOLIOFloatPanelAction) As String
            ' The name comes from CommandId, then Text, then "Action", each trimmed, so it is
            ' never empty.
            Dim commandId = (If(actionItem?.CommandId, String.Empty)).Trim()
            If commandId.Length = 0 Then commandId = (If(actionItem?.Text, "Action")).Trim()
            If commandId.Length = 0 Then commandId = "Action"

            ' Unsafe characters become underscores. For example, command "save as" gives
            ' "DRAVOLIOFloatPanelButton_save_as". Two actions with the same command identifier get
            ' the same name.
            For Each invalidChar In Path.GetInvalidFileNameChars()
                commandId = commandId.Replace(invalidChar, "_"c)
            Next

            ' These are replaced explicitly because GetInvalidFileNameChars differs by platform
            ' and may not cover space, dot or colon.
            commandId = commandId.Replace(" "c, "_"c)
            commandId = commandId.Replace("."c, "_"c)
            commandId = commandId.Replace(":"c, "_"c)
            commandId = commandId.Replace("/"c, "_"c)
            commandId = commandId.Replace("\"c, "_"c)

            Return "DRAVOLIOFloatPanelButton_" & commandId
        End Function

        ''' <summary>
        ''' IsValid defaults to False, so an uninitialised layout reads as a failure rather than an
        ''' empty success.
        ''' </summary>
        Private Structure PanelLayout
            Public GroupBoundsPx As SKRect
            Public FloatBoundsPx As SKRect
            Public IsValid As Boolean
        End Structure

    End Class

End Namespace
