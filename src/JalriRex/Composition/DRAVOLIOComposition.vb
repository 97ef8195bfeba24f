' Builds layout trees from short factory calls that forward to the item, size-policy and node
' constructors with fixed defaults filled in. Item and NodeItem create center-docked items.
' DockItem and DockNodeItem fix the alignment to Stretch and let the caller choose the dock. All
' four pass the HiddenDoesNotTakeSpace visibility policy. The size-policy helpers produce the
' width and height arguments for those items, and Vertical, Horizontal and Dock take the resulting
' item sequences as their children, while Spacer returns a plain node that enters a container
' through NodeItem or DockNodeItem.
Namespace JalriRex.Composition

    ''' <summary>
    ''' Convenience factory methods for common composition nodes.
    ''' Keeps layout composition code compact and readable.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOComposition

        ''' <summary>
        ''' The private constructor means the class is only used through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Wraps a control as an item docked at Center with alignment defaulting to Stretch; width,
        ''' height, margin and key are passed through unchanged for FromControl to handle, including
        ''' when left as Nothing.
        ''' </summary>
        Public Shared Function Item(control As JalriRex.Controls.ControlsBase,
                                    Optional width As DRAVOLIOSizePolicy = Nothing,
                                    Optional height As DRAVOLIOSizePolicy = Nothing,
                                    Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
                                    Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                    Optional key As String = "") As DRAVOLIOLayoutItem
            Return DRAVOLIOLayoutItem.FromControl(control,
                                             width,
                                             height,
                                             alignment,
                                             DRAVOLIOLayoutVisibilityPolicy.HiddenDoesNotTakeSpace,
                                             margin,
                                             DRAVOLIOLayoutDock.Center,
                                             key)
        End Function


        ''' <summary>
        ''' Places a control by dock instead of by alignment; alignment is fixed to Stretch here, so
        ''' only the dock, sizes, margin and key vary.
        ''' </summary>
        Public Shared Function DockItem(control As JalriRex.Controls.ControlsBase,
                                        dock As DRAVOLIOLayoutDock,
                                        Optional width As DRAVOLIOSizePolicy = Nothing,
                                        Optional height As DRAVOLIOSizePolicy = Nothing,
                                        Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                        Optional key As String = "") As DRAVOLIOLayoutItem
            Return DRAVOLIOLayoutItem.FromControl(control,
                                             width,
                                             height,
                                             DRAVOLIOLayoutAlignment.Stretch,
                                             DRAVOLIOLayoutVisibilityPolicy.HiddenDoesNotTakeSpace,
                                             margin,
                                             dock,
                                             key)
        End Function

        ''' <summary>
        ''' Same as Item but for any layout node, for example the node returned by Spacer.
        ''' </summary>
        Public Shared Function NodeItem(node As IMASLayoutNode,
                                        Optional width As DRAVOLIOSizePolicy = Nothing,
                                        Optional height As DRAVOLIOSizePolicy = Nothing,
                                        Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
                                        Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                        Optional key As String = "") As DRAVOLIOLayoutItem
            Return DRAVOLIOLayoutItem.FromNode(node,
                                          width,
                                          height,
                                          alignment,
                                          DRAVOLIOLayoutVisibilityPolicy.HiddenDoesNotTakeSpace,
                                          margin,
                                          DRAVOLIOLayoutDock.Center,
                                          key)
        End Function


        ''' <summary>
        ''' Node counterpart of DockItem, again with alignment fixed to Stretch.
        ''' </summary>
        Public Shared Function DockNodeItem(node As IMASLayoutNode,
                                            dock As DRAVOLIOLayoutDock,
                                            Optional width As DRAVOLIOSizePolicy = Nothing,
                                            Optional height As DRAVOLIOSizePolicy = Nothing,
                                            Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                            Optional key As String = "") As DRAVOLIOLayoutItem
            Return DRAVOLIOLayoutItem.FromNode(node,
                                          width,
                                          height,
                                          DRAVOLIOLayoutAlignment.Stretch,
                                          DRAVOLIOLayoutVisibilityPolicy.HiddenDoesNotTakeSpace,
                                          margin,
                                          dock,
                                          key)
        End Function

        Public Shared Function Auto() As DRAVOLIOSizePolicy
            Return DRAVOLIOSizePolicy.Auto()
        End Function

        ''' <summary>
        ''' The weight sets a child's share of leftover space in the stack nodes: with 300 left over
        ''' and weights 1 and 2, Arrange gives 100 and 200.
        ''' </summary>
        Public Shared Function Fill(Optional weight As Single = 1.0F) As DRAVOLIOSizePolicy
            Return DRAVOLIOSizePolicy.Fill(weight)
        End Function

        ''' <summary>
        ''' A fixed length is still capped by the available space when the stack nodes resolve it,
        ''' so Fixed(500) in a 320-wide area yields 320.
        ''' </summary>
        Public Shared Function Fixed(value As Single) As DRAVOLIOSizePolicy
            Return DRAVOLIOSizePolicy.Fixed(value)
        End Function

        ''' <summary>
        ''' The stack nodes clamp the child's preferred length into min..max and then cap it by the
        ''' available space; with the defaults this only stops lengths from going below zero.
        ''' </summary>
        Public Shared Function Range(Optional min As Single = 0.0F, Optional max As Single = Single.PositiveInfinity) As DRAVOLIOSizePolicy
            Return DRAVOLIOSizePolicy.Range(min, max)
        End Function

        ''' <summary>
        ''' The spacer stores NaN, infinite or negative sizes as zero, reports its stored size from
        ''' Measure and places nothing in Arrange, so it only reserves space.
        ''' </summary>
        Public Shared Function Spacer(Optional preferredWidth As Single = 0.0F, Optional preferredHeight As Single = 0.0F) As IMASLayoutNode
            Return New DRAVOLIOSpacerLayoutNode(preferredWidth, preferredHeight)
        End Function

        ''' <summary>
        ''' Spacing is added only between visible children, and alignment becomes the node's default
        ''' alignment handed to its base class.
        ''' </summary>
        Public Shared Function Vertical(children As IEnumerable(Of DRAVOLIOLayoutItem),
                                        Optional spacing As Single = 0.0F,
                                        Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                        Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch) As DRAVOLIOVerticalLayoutNode
            Return New DRAVOLIOVerticalLayoutNode(children, spacing, padding, alignment)
        End Function

        Public Shared Function Horizontal(children As IEnumerable(Of DRAVOLIOLayoutItem),
                                          Optional spacing As Single = 0.0F,
                                          Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                          Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch) As DRAVOLIOHorizontalLayoutNode
            Return New DRAVOLIOHorizontalLayoutNode(children, spacing, padding, alignment)
        End Function

        ''' <summary>
        ''' Dock containers take only children and padding; each child's dock comes from the item,
        ''' which DockItem or DockNodeItem sets and Item or NodeItem leaves at Center.
        ''' </summary>
        Public Shared Function Dock(children As IEnumerable(Of DRAVOLIOLayoutItem),
                                     Optional padding As DRAVOLIOLayoutThickness = Nothing) As DRAVOLIODockLayoutNode
            Return New DRAVOLIODockLayoutNode(children, padding)
        End Function

    End Class

End Namespace
