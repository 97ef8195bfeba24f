' Wraps DRAVOLIOScreen's layout builders and a composition runtime behind one Friend object. The
' builders are called on the DRAVOLIOScreen type, not on an instance, and return IMASLayoutNode
' trees without touching any state here. Show and ShowFactory pass a finished tree, or a factory
' for one, to the runtime. The usual order is to build a node first and then show it. Builder
' results can be nested, because DockNodes accepts the nodes the other builders return.
Imports System.ComponentModel

Namespace ZenleNor.Composition
    ''' <summary>
    ''' Advanced screen/shell facade over <see cref="DRAVOLIOScreen"/>.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOHostScreenFacade
        ''' <summary>
        ''' The runtime is used only by Show and ShowFactory. The shell builders forward to
        ''' DRAVOLIOScreen without touching it.
        ''' </summary>
        Private ReadOnly _runtime As DRAVOLIOCompositionHostRuntime

        Friend Sub New(runtime As DRAVOLIOCompositionHostRuntime)
            ' Rejecting Nothing here means the field is never Nothing, so Show and ShowFactory can
            ' dereference it without a check of their own.
            If runtime Is Nothing Then Throw New ArgumentNullException(NameOf(runtime))
            _runtime = runtime
        End Sub

        ''' <summary>
        ''' Takes controls for the five regions. Use DockNodes when a region must hold an already
        ''' built layout node rather than a single control.
        ''' </summary>
        Friend Function Dock(Optional top As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                             Optional bottom As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                             Optional left As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                             Optional right As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                             Optional content As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                             Optional topHeight As DRAVOLIOSizePolicy = Nothing,
                             Optional bottomHeight As DRAVOLIOSizePolicy = Nothing,
                             Optional leftWidth As DRAVOLIOSizePolicy = Nothing,
                             Optional rightWidth As DRAVOLIOSizePolicy = Nothing,
                             Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            ' Arguments are passed by position, and many of them share a type. Swapping two here,
            ' such as leftWidth and rightWidth, would still compile but would size the wrong side.
            ' Each argument goes through exactly as received, omitted ones included, so
            ' DRAVOLIOScreen alone decides what an empty region or policy means.
            Return DRAVOLIOScreen.Dock(top,
                                  bottom,
                                  left,
                                  right,
                                  content,
                                  topHeight,
                                  bottomHeight,
                                  leftWidth,
                                  rightWidth,
                                  padding)
        End Function

        ''' <summary>
        ''' This goes to the DRAVOLIOScreen.Dock overload that takes items, not to a separate method.
        ''' </summary>
        Friend Function DockItems(children As IEnumerable(Of DRAVOLIOLayoutItem),
                                  Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            ' Overload resolution picks the item-based Dock because children is an IEnumerable of
            ' DRAVOLIOLayoutItem. Padding is forwarded even when omitted.
            Return DRAVOLIOScreen.Dock(children, padding)
        End Function

        ''' <summary>
        ''' Accepts IMASLayoutNode regions, so the result of AppShell or another DockNodes call can
        ''' fill any slot. For example, passing an AppShell node as content and a control's node as
        ''' bottom gives a shell with a footer.
        ''' </summary>
        Friend Function DockNodes(Optional top As IMASLayoutNode = Nothing,
                                  Optional bottom As IMASLayoutNode = Nothing,
                                  Optional left As IMASLayoutNode = Nothing,
                                  Optional right As IMASLayoutNode = Nothing,
                                  Optional content As IMASLayoutNode = Nothing,
                                  Optional topHeight As DRAVOLIOSizePolicy = Nothing,
                                  Optional bottomHeight As DRAVOLIOSizePolicy = Nothing,
                                  Optional leftWidth As DRAVOLIOSizePolicy = Nothing,
                                  Optional rightWidth As DRAVOLIOSizePolicy = Nothing,
                                  Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            ' The slot order matches Dock, but the target method is DockNodes, not the Dock
            ' overload.
            Return DRAVOLIOScreen.DockNodes(top,
                                       bottom,
                                       left,
                                       right,
                                       content,
                                       topHeight,
                                       bottomHeight,
                                       leftWidth,
                                       rightWidth,
                                       padding)
        End Function

        ''' <summary>
        ''' This forwards unchanged to DRAVOLIOScreen. This facade keeps no label cache, so shell
        ''' builders never create, reuse or record labels.
        ''' </summary>
        Friend Function AppShell(Optional topBar As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                 Optional sidebar As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                 Optional content As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                 Optional topBarHeight As DRAVOLIOSizePolicy = Nothing,
                                 Optional sidebarWidth As DRAVOLIOSizePolicy = Nothing,
                                 Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            Return DRAVOLIOScreen.AppShell(topBar,
                                      sidebar,
                                      content,
                                      topBarHeight,
                                      sidebarWidth,
                                      padding)
        End Function

        ''' <summary>
        ''' The parameter order is top, content, bottom, which differs from Dock's top, bottom
        ''' order. Callers that pass arguments by position must follow this order.
        ''' </summary>
        Friend Function ContentShell(Optional top As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                     Optional content As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                     Optional bottom As ZenleNor.Controls.DRAVOLIOControlBase = Nothing,
                                     Optional topHeight As DRAVOLIOSizePolicy = Nothing,
                                     Optional bottomHeight As DRAVOLIOSizePolicy = Nothing,
                                     Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            ' Forwarded in this method's own order. Reordering these lines would put content into
            ' the bottom slot without any compile error.
            Return DRAVOLIOScreen.ContentShell(top,
                                          content,
                                          bottom,
                                          topHeight,
                                          bottomHeight,
                                          padding)
        End Function

        ''' <summary>
        ''' Returns the Boolean from the runtime's SetLayout unchanged. The facade adds no meaning
        ''' to it and does not check screen for Nothing.
        ''' </summary>
        Friend Function Show(screen As IMASLayoutNode) As Boolean
            Return _runtime.SetLayout(screen)
        End Function

        ''' <summary>
        ''' The factory itself is forwarded, not a node built from it, so the runtime decides when
        ''' and how often to call it.
        ''' </summary>
        Friend Function ShowFactory(factory As Func(Of IMASLayoutNode),
                                    Optional applyImmediately As Boolean = True) As Boolean
            ' applyImmediately defaults to True here, so a caller that omits it always passes True
            ' to SetLayoutFactory.
            Return _runtime.SetLayoutFactory(factory, applyImmediately)
        End Function
    End Class
End Namespace
