' Exposes a root host's top bar, standard top bar layout and drop-down menus to application code,
' delegating nearly every call to that host. AttachStandardTopBar builds a default top bar and
' attaches it with a delegate to ResolveStandardTopBarLogicalRect, so the bar's rectangle is
' computed from the host's current DPI and surface size each time the delegate is called. The bar
' height comes from the global size profile. Drop-down menus for controls travel from a logical
' anchor rectangle to a pixel rectangle, then to a popup service newly created from the host for
' each show.
Imports ZenleNor.Components
Imports ZenleNor.Components.DropDownMenu
Imports ZenleNor.Host
Imports ZenleNor.Layout
Imports ZenleNor.WinForms
Imports SkiaSharp


Namespace ZenleNor.Application
    Public NotInheritable Class DRAVOLIOApplicationWindowShell

        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))

            _rootHost = rootHost
        End Sub

        ''' <summary>
        ''' Reads what the host currently has attached, which may be a bar attached directly on the
        ''' host rather than through this object.
        ''' </summary>
        Public ReadOnly Property TopBar As DRAVOLIOTopBarComponent
            Get
                Return _rootHost.AttachedTopBar
            End Get
        End Property

        Public Sub AttachTopBar(topBar As DRAVOLIOTopBarComponent, getTopBarLogicalRect As Func(Of SKRect), Optional attachWindow As Boolean = True)
            _rootHost.AttachTopBar(topBar, getTopBarLogicalRect, attachWindow)
        End Sub

        Public Sub DetachTopBar()
            _rootHost.DetachTopBar()
        End Sub

        ''' <summary>
        ''' Recomputed on every read, so it follows changes to the current size profile.
        ''' </summary>
        Public ReadOnly Property StandardTopBarHeightLogical As Single
            Get
                Return ResolveStandardTopBarHeightLogical()
            End Get
        End Property

        Public ReadOnly Property StandardContentTopLogical As Single
            Get
                Return DRAVOLIOApplicationLayoutPolicy.ResolveStandardTopBarContentTop(Me)
            End Get
        End Property

        Public Function CreateStandardTopBarLogicalRect() As SKRect
            Return ResolveStandardTopBarLogicalRect()
        End Function

        Public Function AttachStandardTopBar(Optional title As String = Nothing, Optional configureMenu As Action(Of DRAVOLIODropDownMenuBuilder) = Nothing, Optional commandHandler As Action(Of String) = Nothing, Optional showLogo As Boolean = False, Optional attachWindow As Boolean = True) As DRAVOLIOTopBarComponent
            Dim topBarTitle As String = If(title, String.Empty)
            ' An empty or null title falls back to the owner form's caption; a whitespace-only
            ' title is kept as given.
            If topBarTitle.Length = 0 AndAlso _rootHost.OwnerForm IsNot Nothing Then
                topBarTitle = If(_rootHost.OwnerForm.Text, String.Empty)
            End If

            Dim topBar = DRAVOLIOTopBarComponent.Default().WithTitle(topBarTitle)
            If showLogo Then
                topBar.WithLogo(True)
            Else
                topBar.WithoutLogo()
            End If

            If configureMenu IsNot Nothing Then topBar.WithMenu(configureMenu)
            ' The sender is dropped so callers receive only the command id.
            If commandHandler IsNot Nothing Then topBar.OnMenuCommandInvoked(Sub(sender, commandId) commandHandler(commandId))

            ' Passing the method rather than a computed rectangle lets the rectangle be recomputed
            ' later when the window is resized or the DPI changes.
            AttachTopBar(topBar, AddressOf ResolveStandardTopBarLogicalRect, attachWindow)
            Return topBar
        End Function

        Private Function ResolveStandardTopBarLogicalRect() As SKRect
            Dim dpi = _rootHost.GetDpi()
            ' A zero, negative, NaN or infinite value is replaced by 1 so the division below
            ' cannot produce an invalid width.
            If dpi <= 0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F

            Dim logicalWidth As Single = 0.0F
            ' Example: a surface 1920 px wide with a GetDpi value of 2 gives a logical width of
            ' 960.
            If _rootHost.SurfaceSizePx.Width > 0 Then logicalWidth = _rootHost.SurfaceSizePx.Width / dpi
            If logicalWidth <= 0.0F AndAlso _rootHost.OwnerForm IsNot Nothing Then
                ' If the surface has no width yet, the form's client width is used as is, without
                ' dividing by the DPI value, and at least 1.
                logicalWidth = Math.Max(1, _rootHost.OwnerForm.ClientSize.Width)
            End If

            ' The rectangle always starts at the origin and is at least 1 unit wide.
            Return New SKRect(0.0F, 0.0F, Math.Max(1.0F, logicalWidth), ResolveStandardTopBarHeightLogical())
        End Function

        Private Shared Function ResolveStandardTopBarHeightLogical() As Single
            Return DRAVOLIOComponentSizeContractTokens.ResolveApplicationTopBarHeight(DRAVOLIORuntimeSizeProfileService.Current)
        End Function

        Public Function CreateMenuButton(Optional text As String = "Menu", Optional buildMenu As Action(Of DRAVOLIODropDownMenuBuilder) = Nothing, Optional commandHandler As Action(Of String) = Nothing) As DRAVOLIOMenuButton
            Dim button = DRAVOLIOMenuButton.Create().WithText(text)
            ' The button is bound to the root host before any menu or handler is set on it.
            BindMenuButton(button)

            If buildMenu IsNot Nothing Then button.WithMenu(buildMenu)
            If commandHandler IsNot Nothing Then button.OnCommand(commandHandler)
            Return button
        End Function

        Public Function BindMenuButton(button As DRAVOLIOMenuButton) As DRAVOLIOMenuButton
            If button Is Nothing Then Throw New ArgumentNullException(NameOf(button))

            button.BindToShellRootHost(_rootHost)
            Return button
        End Function

        Friend Sub ShowDropDownMenu(anchorRectPx As SKRect, configure As Action(Of DRAVOLIODropDownMenuBuilder), Optional commandHandler As Action(Of String) = Nothing, Optional viewportProvider As Func(Of SKRect) = Nothing)
            If configure Is Nothing Then Throw New ArgumentNullException(NameOf(configure))

            ' A new popup service is created for every show; the last argument of Show is always
            ' Nothing here.
            _rootHost.CreateDropDownMenuPopupServiceCore(viewportProvider).Show(anchorRectPx, configure, commandHandler, Nothing)
            ' Invalidation is requested after showing so the host repaints with the popup.
            _rootHost.RequestInvalidate()
        End Sub

        Friend Sub ShowDropDownMenuLogical(anchorRectLogical As SKRect, configure As Action(Of DRAVOLIODropDownMenuBuilder), Optional commandHandler As Action(Of String) = Nothing, Optional viewportProvider As Func(Of SKRect) = Nothing)
            ShowDropDownMenu(_rootHost.LogicalToPx(anchorRectLogical), configure, commandHandler, viewportProvider)
        End Sub

        Public Sub ShowDropDownMenuForControl(control As Controls.DRAVOLIOControlBase, configure As Action(Of DRAVOLIODropDownMenuBuilder), Optional commandHandler As Action(Of String) = Nothing, Optional viewportProvider As Func(Of SKRect) = Nothing)
            If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))

            ' The control's float anchor is resolved in logical units, then converted to pixels by
            ' ShowDropDownMenuLogical.
            ShowDropDownMenuLogical(DRAVOLIOLayoutSlotBoundsResolver.ResolveFloatAnchorLogical(control), configure, commandHandler, viewportProvider)
        End Sub

        Friend Function CreateDropDownMenuPopupServiceCore(Optional viewportProvider As Func(Of SKRect) = Nothing) As DropDownMenuPopupService
            Return _rootHost.CreateDropDownMenuPopupServiceCore(viewportProvider)
        End Function

    End Class
End Namespace
