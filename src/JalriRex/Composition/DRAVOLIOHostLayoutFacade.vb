' Gives host code a fluent entry point for building and showing composition layouts. The builder
' methods pass their arguments unchanged to the shared DRAVOLIOComposition builders and return
' what those builders return, so nodes can be built here or there with the same result. Show,
' ShowFactory, Rebuild and Clear delegate to the owning runtime, which does all applying, records
' the diagnostics and raises its Applied event. The facade keeps no state of its own beyond the
' runtime reference.
Option Strict On
Option Explicit On

Namespace JalriRex.Composition
''' <summary>
''' Stable host fluent facade for Composition scale-free layout.
''' Builder methods forward to DRAVOLIOComposition; the runtime owns application and rebuild.
''' </summary>
Public NotInheritable Class DRAVOLIOHostLayoutFacade

    ''' <summary>
    ''' The runtime that created this facade. All show and rebuild calls go through it.
    ''' </summary>
    Private ReadOnly _runtime As DRAVOLIOCompositionHostRuntime

    ''' <summary>
    ''' Friend, so only code in this assembly can create a facade. The runtime creates one in its
    ''' constructor.
    ''' </summary>
    Friend Sub New(ByVal runtime As DRAVOLIOCompositionHostRuntime)
        If runtime Is Nothing Then Throw New ArgumentNullException(NameOf(runtime))
        _runtime = runtime
    End Sub

    ''' <summary>
    ''' Wraps a control as a layout item. Width, height, margin and key go through as given,
    ''' including Nothing.
    ''' </summary>
    Public Function Item(ByVal control As Controls.ControlsBase,
                         Optional ByVal width As DRAVOLIOSizePolicy = Nothing,
                         Optional ByVal height As DRAVOLIOSizePolicy = Nothing,
                         Optional ByVal alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
                         Optional ByVal margin As DRAVOLIOLayoutThickness = Nothing,
                         Optional ByVal key As String = "") As DRAVOLIOLayoutItem
        Return DRAVOLIOComposition.Item(control, width, height, alignment, margin, key)
    End Function

    ''' <summary>
    ''' Wraps an existing node so that it can be nested inside another container.
    ''' </summary>
    Public Function NodeItem(ByVal node As IMASLayoutNode,
                             Optional ByVal width As DRAVOLIOSizePolicy = Nothing,
                             Optional ByVal height As DRAVOLIOSizePolicy = Nothing,
                             Optional ByVal alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
                             Optional ByVal margin As DRAVOLIOLayoutThickness = Nothing,
                             Optional ByVal key As String = "") As DRAVOLIOLayoutItem
        Return DRAVOLIOComposition.NodeItem(node, width, height, alignment, margin, key)
    End Function

    Public Function Spacer(Optional ByVal preferredWidth As Single = 0.0F,
                           Optional ByVal preferredHeight As Single = 0.0F) As IMASLayoutNode
        Return DRAVOLIOComposition.Spacer(preferredWidth, preferredHeight)
    End Function

    ''' <summary>
    ''' Returns the concrete vertical node type rather than the interface, so callers keep access to
    ''' its members.
    ''' </summary>
    Public Function Vertical(ByVal children As IEnumerable(Of DRAVOLIOLayoutItem),
                             Optional ByVal spacing As Single = 0.0F,
                             Optional ByVal padding As DRAVOLIOLayoutThickness = Nothing,
                             Optional ByVal alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch) As DRAVOLIOVerticalLayoutNode
        Return DRAVOLIOComposition.Vertical(children, spacing, padding, alignment)
    End Function

    Public Function Horizontal(ByVal children As IEnumerable(Of DRAVOLIOLayoutItem),
                               Optional ByVal spacing As Single = 0.0F,
                               Optional ByVal padding As DRAVOLIOLayoutThickness = Nothing,
                               Optional ByVal alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch) As DRAVOLIOHorizontalLayoutNode
        Return DRAVOLIOComposition.Horizontal(children, spacing, padding, alignment)
    End Function

    Public Function Dock(ByVal children As IEnumerable(Of DRAVOLIOLayoutItem),
                         Optional ByVal padding As DRAVOLIOLayoutThickness = Nothing) As DRAVOLIODockLayoutNode
        Return DRAVOLIOComposition.Dock(children, padding)
    End Function

    ''' <summary>
    ''' Passing Nothing records a NullLayout error and returns False instead of clearing the host.
    ''' Use Clear to empty the host.
    ''' </summary>
    Public Function Show(ByVal layout As IMASLayoutNode) As Boolean
        Return _runtime.SetLayout(layout)
    End Function

    ''' <summary>
    ''' With applyImmediately False the factory is only stored and True is returned; nothing is
    ''' shown until Rebuild. A Nothing factory clears the host.
    ''' </summary>
    Public Function ShowFactory(ByVal factory As Func(Of IMASLayoutNode), Optional ByVal applyImmediately As Boolean = True) As Boolean
        Return _runtime.SetLayoutFactory(factory, applyImmediately)
    End Function

    ''' <summary>
    ''' Calls the factory again and reapplies its result. Returns True without doing anything when
    ''' no factory is set.
    ''' </summary>
    Public Function Rebuild() As Boolean
        Return _runtime.RebuildCurrent()
    End Function

    ''' <summary>
    ''' Also forgets any stored factory, so a later Rebuild does nothing until a new layout or
    ''' factory is shown.
    ''' </summary>
    Public Function Clear() As Boolean
        Return _runtime.Clear()
    End Function

End Class
End Namespace
