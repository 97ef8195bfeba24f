' A WinForms Button that, when clicked, opens a dropdown menu drawn by a DRAVOLIO root host and
' anchored to the button's rectangle in the host's pixel space. A host is attached through
' RootHost, WithRootHost or BindToShellRootHost, and each of these rebuilds the popup service for
' that host. MenuBuilder supplies the menu content and is extended by chaining the fluent With*
' methods. CommandHandler is passed along with it when the menu is shown. ShowMenu needs both a
' host and a builder, and it creates the service on demand if none exists yet.
Imports System.ComponentModel
Imports JalriRex.Components.DropDownMenu
Imports SkiaSharp
Imports JalriRex.Theming
Imports JalriRex.Host
Imports JalriRex.FloatRuntime
Namespace JalriRex.WinForms
''' <summary>
''' A standard WinForms-hosted trigger that opens a DRAVOLIO root-hosted dropdown menu when clicked.
''' Registerable in a .NET WinForms component palette like any other button.
''' </summary>
<ToolboxItem(True)>
<DesignerCategory("Code")>
Public Class DRAVOLIOMenuButton
    Inherits Button
    Implements IMASMenuTrigger

#Region "Properties"
    ''' <summary>
    ''' Nothing until a host is bound. Without it, ShowMenu does nothing and GetMenuAnchorRectPx
    ''' returns SKRect.Empty.
    ''' </summary>
    Private _rootHost As DRAVOLIOSkiaRootHost
    ''' <summary>
    ''' Always created from the current _rootHost, and reset to Nothing whenever the host changes or
    ''' is cleared, so a service from an old host is never reused.
    ''' </summary>
    Private _menuService As DropDownMenuPopupService

    ''' <summary>
    ''' Fixed defaults of 90×28 with no auto-sizing. FlatStyle.System leaves drawing of the trigger
    ''' itself to the operating system.
    ''' </summary>
    Public Sub New()
        Text = "Menu"
        AutoSize = False
        Width = 90
        Height = 28
        FlatStyle = FlatStyle.System
    End Sub

    ''' <summary>
    ''' Raw low-level root-host wiring. Use the DRAVOLIO application shell bind APIs when wiring
    ''' into a DRAVOLIOApplicationWindow.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    <Obsolete("RootHost is a raw wiring property kept for compatibility. Prefer DRAVOLIOApplicationWindow.Shell.CreateMenuButton or DRAVOLIOApplicationWindow.Shell.BindMenuButton.", False)>
    Friend Property RootHost As DRAVOLIOSkiaRootHost
        Get
            Return _rootHost
        End Get
        Set(value As DRAVOLIOSkiaRootHost)
            _rootHost = value
            ' Setting the host, even to Nothing, immediately discards and recreates the popup
            ' service.
            RebuildMenuService()
        End Set
    End Property

    ''' <summary>
    ''' Handed to the popup service on every ShowMenu. Assigning it, or calling WithMenu, replaces
    ''' whatever the With* helpers chained before.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property MenuBuilder As Action(Of DropDownMenuBuilder)

    ''' <summary>
    ''' Passed to the popup service next to the builder. It may be Nothing, and ShowMenu does not
    ''' check it.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property CommandHandler As Action(Of String)
#End Region

#Region "Methods"
    Public Shared Function Create() As DRAVOLIOMenuButton
        Return New DRAVOLIOMenuButton()
    End Function

    ''' <summary>
    ''' An alias of Create. Both return a new button with the constructor defaults.
    ''' </summary>
    Public Shared Function [Default]() As DRAVOLIOMenuButton
        Return Create()
    End Function

    ''' <summary>
    ''' Raw low-level root-host wiring shortcut. Use the DRAVOLIO application shell bind APIs
    ''' when wiring into a DRAVOLIOApplicationWindow.
    ''' </summary>
    <Obsolete("WithRootHost is a raw wiring shortcut kept for compatibility. Prefer DRAVOLIOApplicationWindow.Shell.CreateMenuButton or DRAVOLIOApplicationWindow.Shell.BindMenuButton.", False)>
    Friend Function WithRootHost(rootHost As DRAVOLIOSkiaRootHost) As DRAVOLIOMenuButton
        _rootHost = rootHost
        RebuildMenuService()
        Return Me
    End Function

    ''' <summary>
    ''' Behaves the same as WithRootHost, but is not marked obsolete.
    ''' </summary>
    Friend Function BindToShellRootHost(rootHost As DRAVOLIOSkiaRootHost) As DRAVOLIOMenuButton
        _rootHost = rootHost
        RebuildMenuService()
        Return Me
    End Function

    Public Function WithText(text As String) As DRAVOLIOMenuButton
        ' Nothing becomes an empty string, so the button never gets a null Text.
        Me.Text = If(text, String.Empty)
        Return Me
    End Function

    Public Function WithSize(width As Integer, height As Integer) As DRAVOLIOMenuButton
        ' Sizes below 1 are raised to 1. For example, WithSize(0, −5) gives a 1×1 button.
        Me.Width = Math.Max(1, width)
        Me.Height = Math.Max(1, height)
        Return Me
    End Function

    Public Function WithBounds(x As Integer, y As Integer, width As Integer, height As Integer) As DRAVOLIOMenuButton
        SetBounds(x, y, Math.Max(1, width), Math.Max(1, height))
        Return Me
    End Function

    Public Function WithMenu(buildMenu As Action(Of DropDownMenuBuilder)) As DRAVOLIOMenuButton
        MenuBuilder = buildMenu
        Return Me
    End Function

    Public Function OnCommand(commandHandler As Action(Of String)) As DRAVOLIOMenuButton
        Me.CommandHandler = commandHandler
        Return Me
    End Function

    Public Function WithAction(text As String, commandId As String,
                               Optional handler As Action = Nothing,
                               Optional enabled As Boolean = True,
                               Optional shortcutText As String = "",
                               Optional intent As DropDownMenuItemIntent = DropDownMenuItemIntent.Default) As DRAVOLIOMenuButton
        ' The previous builder is captured and called first, so items appear in call order. For
        ' example, WithAction("Open","open").WithSeparator().WithAction("Exit","exit") gives Open,
        ' a separator, then Exit. A later WithMenu drops them all.
        Dim previousBuilder = MenuBuilder
        Me.MenuBuilder = Sub(menu)
                             previousBuilder?.Invoke(menu)
                             menu.AddAction(text, commandId, handler, enabled, shortcutText, intent)
                         End Sub
        Return Me
    End Function

    Public Function WithSeparator() As DRAVOLIOMenuButton
        Dim previousBuilder = MenuBuilder
        Me.MenuBuilder = Sub(menu)
                             previousBuilder?.Invoke(menu)
                             menu.AddSeparator()
                         End Sub
        Return Me
    End Function

    ''' <summary>
    ''' Nests into the same chain. The configure delegate is passed through to AddSubMenu as given.
    ''' </summary>
    Public Function WithSubMenu(text As String, configure As Action(Of DropDownMenuBuilder), Optional enabled As Boolean = True) As DRAVOLIOMenuButton
        Dim previousBuilder = MenuBuilder
        Me.MenuBuilder = Sub(menu)
                             previousBuilder?.Invoke(menu)
                             menu.AddSubMenu(text, configure, enabled)
                         End Sub
        Return Me
    End Function

    Protected Overrides Sub OnClick(e As EventArgs)
        ' The base is called first, so Click handlers attached to the button run before the menu
        ' opens.
        MyBase.OnClick(e)
        ShowMenu()
    End Sub

    Public Sub ShowMenu()
        ' Returns silently in the designer, without a host, or without a builder. Clicking an
        ' unconfigured button does nothing.
        If DesignMode OrElse _rootHost Is Nothing OrElse MenuBuilder Is Nothing Then Return
        EnsureMenuService()
        ' Still Nothing only if the host's factory returned Nothing.
        If _menuService Is Nothing Then Return

        _menuService.Show(GetMenuAnchorRectPx(), MenuBuilder, CommandHandler, CType(Nothing, DRAVOLIOFloatPresentation))
        ' A repaint is requested so the host draws the newly shown popup.
        _rootHost.RequestInvalidate()
    End Sub

    Public Sub CloseMenu()
        ' A no-op before any service exists, so calling it on a button that never showed a menu is
        ' harmless.
        If _menuService Is Nothing Then Return
        _menuService.Close()
        If _rootHost IsNot Nothing Then
            _rootHost.RequestInvalidate()
        End If
    End Sub

    Public Function GetMenuAnchorRectPx() As SKRect Implements IMASMenuTrigger.GetMenuAnchorRectPx
        If _rootHost Is Nothing Then Return SKRect.Empty

        ' The button's screen origin is converted into host client coordinates and then multiplied
        ' by the GetDpi value. For example, a client origin of (10,20), a 90×28 button and a value
        ' of 1.5 give (15,30)–(150,72).
        Dim topLeft = PointToScreen(New Point(0, 0))
        Dim clientTopLeft = _rootHost.ScreenToClientPx(topLeft)
        Dim scale = _rootHost.GetDpi()
        Return New SKRect(CSng(clientTopLeft.X * scale),
                          CSng(clientTopLeft.Y * scale),
                          CSng((clientTopLeft.X + Me.Width) * scale),
                          CSng((clientTopLeft.Y + Me.Height) * scale))
    End Function
#End Region

#Region "MISC"
    Private Sub EnsureMenuService()
        If _menuService IsNot Nothing Then Return
        RebuildMenuService()
    End Sub

    Private Sub RebuildMenuService()
        ' Cleared first so that a missing host leaves no stale service behind.
        _menuService = Nothing
        If _rootHost Is Nothing Then Return
        _menuService = _rootHost.CreateDropDownMenuPopupServiceCore(Nothing)
    End Sub

#End Region
End Class
End Namespace
