' Window-shell facade over a DRAVOLIOSkiaRootHost. It attaches and detaches the top bar, creates
' menu buttons bound to that host, and shows ad hoc drop-down menus. Every call forwards to the
' root host, and this class keeps no state of its own beyond that reference.
Imports SkiaSharp
Imports JalriRex.Components
Imports JalriRex.Components.DropDownMenu
Imports JalriRex.FloatRuntime
Imports JalriRex.Host
Imports JalriRex.WinForms

Namespace JalriRex.Application
    Public NotInheritable Class DRAVOLIOApplicationWindowShell
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
        End Sub

        Public ReadOnly Property TopBar As TopBarComponent
            Get
                ' Read from the root host on each access, so it reflects the latest AttachTopBar
                ' or DetachTopBar call.
                Return _rootHost.AttachedTopBar
            End Get
        End Property

        Public Sub AttachTopBar(topBar As TopBarComponent,
                                getTopBarLogicalRect As Func(Of SKRect),
                                Optional attachWindow As Boolean = True)
            ' The rect function is stored by the root host rather than evaluated once, so the top
            ' bar's logical bounds can follow later layout changes.
            _rootHost.AttachTopBar(topBar, getTopBarLogicalRect, attachWindow)
        End Sub

        Public Sub DetachTopBar()
            _rootHost.DetachTopBar()
        End Sub

        Public Function CreateMenuButton(Optional text As String = "Menu",
                                         Optional buildMenu As Action(Of DropDownMenuBuilder) = Nothing,
                                         Optional commandHandler As Action(Of String) = Nothing) As DRAVOLIOMenuButton
            ' The button is bound to the root host before its menu and command handler are set. If
            ' no builder or handler is given, the button is returned with only text and binding.
            Dim button = DRAVOLIOMenuButton.Create().WithText(text)
            BindMenuButton(button)
            If buildMenu IsNot Nothing Then button.WithMenu(buildMenu)
            If commandHandler IsNot Nothing Then button.OnCommand(commandHandler)
            Return button
        End Function

        Public Function BindMenuButton(button As DRAVOLIOMenuButton) As DRAVOLIOMenuButton
            If button Is Nothing Then Throw New ArgumentNullException(NameOf(button))
            ' Returns the same button instance, so the call can be chained the way
            ' CreateMenuButton uses it.
            button.BindToShellRootHost(_rootHost)
            Return button
        End Function

        Public Sub ShowDropDownMenu(anchorRectPx As SKRect,
                                    configure As Action(Of DropDownMenuBuilder),
                                    Optional commandHandler As Action(Of String) = Nothing,
                                    Optional viewportProvider As Func(Of SKRect) = Nothing)
            If configure Is Nothing Then Throw New ArgumentNullException(NameOf(configure))
            ' Each call creates a new popup service from the root host with the given viewport
            ' provider, or Nothing, and shows the menu at the pixel anchor with no float
            ' presentation. An invalidate is then requested so the new popup gets painted.
            _rootHost.CreateDropDownMenuPopupServiceCore(viewportProvider).Show(anchorRectPx, configure, commandHandler, CType(Nothing, DRAVOLIOFloatPresentation))
            _rootHost.RequestInvalidate()
        End Sub

        Friend Function CreateDropDownMenuPopupServiceCore(Optional viewportProvider As Func(Of SKRect) = Nothing) As DropDownMenuPopupService
            Return _rootHost.CreateDropDownMenuPopupServiceCore(viewportProvider)
        End Function
    End Class
End Namespace
