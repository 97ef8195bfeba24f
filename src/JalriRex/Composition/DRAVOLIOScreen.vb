' Builds dock layout nodes from up to five slots (top, bottom, left, right, center), given either
' as controls or as existing layout nodes. Each non-null slot becomes one dock item with a default
' size policy, empty slots are skipped, and the items go to DRAVOLIOComposition.Dock along with
' the padding. AppShell and ContentShell are preset calls to the control-based Dock that fill only
' some slots.
Option Strict On
Option Explicit On
Option Infer Off

Imports JalriRex.Controls

Namespace JalriRex.Composition

    ''' <summary>
    ''' Static façade for common composed-screen layout presets. DRAVOLIOScreen builds
    ''' pure DRAVOLIO layout nodes only; it does not add a native top bar, WindowTitle,
    ''' caption buttons, or any operating-system window chrome.
    ''' Leaf controls render child imagery; DRAVOLIOScreen owns where those children live.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOScreen
        ''' <summary>
        ''' Default sizes in logical units: bars get a fixed height of 64 (top) or 56 (bottom), and
        ''' side panels a fixed width of 240.
        ''' </summary>
        Private Const DEFAULT_TOP_HEIGHT As Single = 64.0F
        Private Const DEFAULT_BOTTOM_HEIGHT As Single = 56.0F
        Private Const DEFAULT_SIDE_WIDTH As Single = 240.0F

        ''' <summary>
        ''' All members are shared, so no instances are created.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Passes the items and padding straight to DRAVOLIOComposition.Dock without adding
        ''' defaults.
        ''' </summary>
        Public Shared Function Dock(children As IEnumerable(Of DRAVOLIOLayoutItem),
                                    Optional padding As DRAVOLIOLayoutThickness = Nothing) As DRAVOLIODockLayoutNode
            Return DRAVOLIOComposition.Dock(children, padding)
        End Function

        ''' <summary>
        ''' Top and bottom items get only a height policy and leave width Nothing, left and right
        ''' get only a width, and content fills both axes. Example: passing only content yields a
        ''' node with one Center item.
        ''' </summary>
        Public Shared Function Dock(Optional top As ControlsBase = Nothing,
                                    Optional bottom As ControlsBase = Nothing,
                                    Optional left As ControlsBase = Nothing,
                                    Optional right As ControlsBase = Nothing,
                                    Optional content As ControlsBase = Nothing,
                                    Optional topHeight As DRAVOLIOSizePolicy = Nothing,
                                    Optional bottomHeight As DRAVOLIOSizePolicy = Nothing,
                                    Optional leftWidth As DRAVOLIOSizePolicy = Nothing,
                                    Optional rightWidth As DRAVOLIOSizePolicy = Nothing,
                                    Optional padding As DRAVOLIOLayoutThickness = Nothing) As DRAVOLIODockLayoutNode

            Dim items As New List(Of DRAVOLIOLayoutItem)()

            ' Items are added as top, bottom, left, right, then content last, and
            ' DRAVOLIOComposition.Dock receives them in that order.
            AddDockControl(items, top, DRAVOLIOLayoutDock.Top, Nothing, If(topHeight, DRAVOLIOSizePolicy.Fixed(DEFAULT_TOP_HEIGHT)))
            AddDockControl(items, bottom, DRAVOLIOLayoutDock.Bottom, Nothing, If(bottomHeight, DRAVOLIOSizePolicy.Fixed(DEFAULT_BOTTOM_HEIGHT)))
            AddDockControl(items, left, DRAVOLIOLayoutDock.Left, If(leftWidth, DRAVOLIOSizePolicy.Fixed(DEFAULT_SIDE_WIDTH)), Nothing)
            AddDockControl(items, right, DRAVOLIOLayoutDock.Right, If(rightWidth, DRAVOLIOSizePolicy.Fixed(DEFAULT_SIDE_WIDTH)), Nothing)
            ' Fill(1.0F) on both axes lets the center take whatever the docked edges leave over.
            AddDockControl(items, content, DRAVOLIOLayoutDock.Center, DRAVOLIOSizePolicy.Fill(1.0F), DRAVOLIOSizePolicy.Fill(1.0F))

            ' Padding is forwarded as given, including Nothing.
            Return DRAVOLIOComposition.Dock(items.ToArray(), padding)
        End Function

        ''' <summary>
        ''' Same slot rules and defaults as the control-based Dock, but each slot takes an already
        ''' built layout node, so screens can nest.
        ''' </summary>
        Public Shared Function DockNodes(Optional top As IMASLayoutNode = Nothing,
                                         Optional bottom As IMASLayoutNode = Nothing,
                                         Optional left As IMASLayoutNode = Nothing,
                                         Optional right As IMASLayoutNode = Nothing,
                                         Optional content As IMASLayoutNode = Nothing,
                                         Optional topHeight As DRAVOLIOSizePolicy = Nothing,
                                         Optional bottomHeight As DRAVOLIOSizePolicy = Nothing,
                                         Optional leftWidth As DRAVOLIOSizePolicy = Nothing,
                                         Optional rightWidth As DRAVOLIOSizePolicy = Nothing,
                                         Optional padding As DRAVOLIOLayoutThickness = Nothing) As DRAVOLIODockLayoutNode

            Dim items As New List(Of DRAVOLIOLayoutItem)()

            AddDockNode(items, top, DRAVOLIOLayoutDock.Top, Nothing, If(topHeight, DRAVOLIOSizePolicy.Fixed(DEFAULT_TOP_HEIGHT)))
            AddDockNode(items, bottom, DRAVOLIOLayoutDock.Bottom, Nothing, If(bottomHeight, DRAVOLIOSizePolicy.Fixed(DEFAULT_BOTTOM_HEIGHT)))
            AddDockNode(items, left, DRAVOLIOLayoutDock.Left, If(leftWidth, DRAVOLIOSizePolicy.Fixed(DEFAULT_SIDE_WIDTH)), Nothing)
            AddDockNode(items, right, DRAVOLIOLayoutDock.Right, If(rightWidth, DRAVOLIOSizePolicy.Fixed(DEFAULT_SIDE_WIDTH)), Nothing)
            AddDockNode(items, content, DRAVOLIOLayoutDock.Center, DRAVOLIOSizePolicy.Fill(1.0F), DRAVOLIOSizePolicy.Fill(1.0F))

            Return DRAVOLIOComposition.Dock(items.ToArray(), padding)
        End Function

        ''' <summary>
        ''' Top bar, left sidebar and content only. Bottom and right stay empty, and omitted sizes
        ''' fall back to the same 64 and 240 defaults that Dock would apply.
        ''' </summary>
        Public Shared Function AppShell(Optional topBar As ControlsBase = Nothing,
                                        Optional sidebar As ControlsBase = Nothing,
                                        Optional content As ControlsBase = Nothing,
                                        Optional topBarHeight As DRAVOLIOSizePolicy = Nothing,
                                        Optional sidebarWidth As DRAVOLIOSizePolicy = Nothing,
                                        Optional padding As DRAVOLIOLayoutThickness = Nothing) As DRAVOLIODockLayoutNode
            Return Dock(top:=topBar,
                        left:=sidebar,
                        content:=content,
                        topHeight:=If(topBarHeight, DRAVOLIOSizePolicy.Fixed(DEFAULT_TOP_HEIGHT)),
                        leftWidth:=If(sidebarWidth, DRAVOLIOSizePolicy.Fixed(DEFAULT_SIDE_WIDTH)),
                        padding:=padding)
        End Function

        ''' <summary>
        ''' Top, content and bottom only, with 64 and 56 as the default bar heights. Left and right
        ''' stay empty.
        ''' </summary>
        Public Shared Function ContentShell(Optional top As ControlsBase = Nothing,
                                            Optional content As ControlsBase = Nothing,
                                            Optional bottom As ControlsBase = Nothing,
                                            Optional topHeight As DRAVOLIOSizePolicy = Nothing,
                                            Optional bottomHeight As DRAVOLIOSizePolicy = Nothing,
                                            Optional padding As DRAVOLIOLayoutThickness = Nothing) As DRAVOLIODockLayoutNode
            Return Dock(top:=top,
                        bottom:=bottom,
                        content:=content,
                        topHeight:=If(topHeight, DRAVOLIOSizePolicy.Fixed(DEFAULT_TOP_HEIGHT)),
                        bottomHeight:=If(bottomHeight, DRAVOLIOSizePolicy.Fixed(DEFAULT_BOTTOM_HEIGHT)),
                        padding:=padding)
        End Function

        ''' <summary>
        ''' Null controls are skipped, so unused slots add no item. The last two DockItem arguments
        ''' are always Nothing and an empty string here.
        ''' </summary>
        Private Shared Sub AddDockControl(items As List(Of DRAVOLIOLayoutItem),
                                          control As ControlsBase,
                                          dock As DRAVOLIOLayoutDock,
                                          width As DRAVOLIOSizePolicy,
                                          height As DRAVOLIOSizePolicy)
            If items Is Nothing OrElse control Is Nothing Then Return
            items.Add(DRAVOLIOComposition.DockItem(control, dock, width, height, Nothing, ""))
        End Sub

        ''' <summary>
        ''' Node counterpart of AddDockControl. It skips null nodes and passes the same fixed
        ''' trailing arguments.
        ''' </summary>
        Private Shared Sub AddDockNode(items As List(Of DRAVOLIOLayoutItem),
                                       node As IMASLayoutNode,
                                       dock As DRAVOLIOLayoutDock,
                                       width As DRAVOLIOSizePolicy,
                                       height As DRAVOLIOSizePolicy)
            If items Is Nothing OrElse node Is Nothing Then Return
            items.Add(DRAVOLIOComposition.DockNodeItem(node, dock, width, height, Nothing, ""))
        End Sub

    End Class

End Namespace
