' Splits a padded rectangle among child items by edge, in two layout nodes. The dock node reads
' each item's Dock value: edge items cut slices off a shrinking remaining rect in item order, and
' Center items fill what is left. The screen-region node groups regions by role. It stacks Header
' and Command at the top and Footer at the bottom, gives Navigation and Inspector side widths
' capped by share tokens, and fills the rest with Content. In each node Measure derives a size
' from the children's desired sizes plus padding, and Arrange passes each child its rect through
' ArrangeChild into a fresh result.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.Composition
      ''' <summary>
      ''' Docks visible items against the edges of the padded content rect. Edge slices are taken in
      ''' item order, so an earlier Top item spans the full width and a later Left item starts below
      ''' it. Center items are deferred, and each one gets the whole final rect, so several Center
      ''' items overlap.
      ''' </summary>
      <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
      Friend NotInheritable Class DRAVOLIODockLayoutNode
            Inherits DRAVOLIOLayoutNodeBase

            ''' <summary>
            ''' Children go to the base node with Stretch alignment; a padding argument left out
            ''' arrives as Nothing and is handed on unchanged.
            ''' </summary>
            Friend Sub New(children As System.Collections.Generic.IEnumerable(Of DRAVOLIOLayoutItem), Optional padding As DRAVOLIOLayoutThickness = Nothing)
                  MyBase.New(children, 0.0F, padding, DRAVOLIOLayoutAlignment.Stretch)
            End Sub

            ''' <summary>
            ''' Returns the smallest size, padding included, that holds every visible item at its
            ''' desired size. It keeps running totals of the width already taken by Left and Right
            ''' items and the height taken by Top and Bottom items.
            ''' </summary>
            Public Overrides Function Measure(context As DRAVOLIOLayoutMeasureContext) As SKSize
                  ' A null context is replaced by one with an empty available size and no
                  ' integration context, so children are measured against zero space.
                  If context Is Nothing Then
                        context = New DRAVOLIOLayoutMeasureContext(SKSize.Empty, integrationContext:=Nothing)
                  End If

                  ValidateCommon(context, NameOf(DRAVOLIODockLayoutNode))
                  ' Children are measured against the available size less padding, clamped so
                  ' neither dimension drops below zero.
                  Dim innerAvailable As New SKSize(
                      Math.Max(0.0F, DRAVOLIOLayoutNodeBase.FiniteOrZero(context.AvailableSize.Width) - Padding.Horizontal),
                      Math.Max(0.0F, DRAVOLIOLayoutNodeBase.FiniteOrZero(context.AvailableSize.Height) - Padding.Vertical))

                  ' Trace with zero margins and padding: a Top item of 100x50 sets requiredWidth
                  ' to 100 and usedHeight to 50. A later Left item of 200x80 sets requiredHeight
                  ' to 50+80=130 and usedWidth to 200. The final step gives width max(100,
                  ' 200+0)=200 and height max(130, 50+0)=130.
                  Dim requiredWidth As Single = 0.0F
                  Dim requiredHeight As Single = 0.0F
                  Dim usedWidth As Single = 0.0F
                  Dim usedHeight As Single = 0.0F
                  Dim centerWidth As Single = 0.0F
                  Dim centerHeight As Single = 0.0F

                  For Each item As DRAVOLIOLayoutItem In Items
                        If item Is Nothing OrElse Not item.IsVisibleForLayout Then Continue For
                        Dim desired As SKSize = DRAVOLIOLayoutNodeBase.ChildPreferredSize(item, innerAvailable, context)
                        ' Edge items take their slices in item order, as Arrange does: Top and Bottom
                        ' sit beside the width that earlier Left and Right items used, and Left and
                        ' Right below the height that earlier Top and Bottom items used. Example: Left
                        ' 200 and Center 300 give 500 in either order.
                        Select Case item.Dock
                              Case DRAVOLIOLayoutDock.Top, DRAVOLIOLayoutDock.Bottom
                                    requiredWidth = Math.Max(requiredWidth, usedWidth + desired.Width + item.Margin.Horizontal)
                                    usedHeight += desired.Height + item.Margin.Vertical
                              Case DRAVOLIOLayoutDock.Left, DRAVOLIOLayoutDock.Right
                                    requiredHeight = Math.Max(requiredHeight, usedHeight + desired.Height + item.Margin.Vertical)
                                    usedWidth += desired.Width + item.Margin.Horizontal
                              ' Any Dock value other than the four edges is measured here as a
                              ' Center item.
                              Case Else
                                    centerWidth = Math.Max(centerWidth, desired.Width + item.Margin.Horizontal)
                                    centerHeight = Math.Max(centerHeight, desired.Height + item.Margin.Vertical)
                        End Select
                  Next
                  ' Center items get the rect left after every edge item.
                  requiredWidth = Math.Max(requiredWidth, usedWidth + centerWidth)
                  requiredHeight = Math.Max(requiredHeight, usedHeight + centerHeight)

                  ' Padding is added back so the result is the outer size of the node.
                  Return New SKSize(requiredWidth + Padding.Horizontal, requiredHeight + Padding.Vertical)
            End Function

            ''' <summary>
            ''' Slices the padded bounds in item order and passes each child its rect through
            ''' ArrangeChild. A null context, empty bounds, or padding that leaves no positive width
            ''' or height returns an empty result.
            ''' </summary>
            Public Overrides Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult
                  Dim result As New DRAVOLIOLayoutArrangeResult()
                  If context Is Nothing OrElse context.BoundsLogical.IsEmpty Then Return result

                  Dim remaining As New SKRect(
                      context.BoundsLogical.Left + DRAVOLIOLayoutNodeBase.SafeLeft(Padding),
                      context.BoundsLogical.Top + DRAVOLIOLayoutNodeBase.SafeTop(Padding),
                      context.BoundsLogical.Right - DRAVOLIOLayoutNodeBase.SafeRight(Padding),
                      context.BoundsLogical.Bottom - DRAVOLIOLayoutNodeBase.SafeBottom(Padding))
                  If remaining.Width <= 0.0F OrElse remaining.Height <= 0.0F Then Return result

                  ' Center items are held back so they receive only what the edge items leave,
                  ' wherever they sit in the list.
                  Dim fillItems As New System.Collections.Generic.List(Of DRAVOLIOLayoutItem)()
                  For Each item As DRAVOLIOLayoutItem In Items
                        If item Is Nothing OrElse Not item.IsVisibleForLayout Then Continue For
                        If item.Dock = DRAVOLIOLayoutDock.Center Then
                              fillItems.Add(item)
                              Continue For
                        End If

                        ' Each edge item is measured again against the rect left at that point, so
                        ' a later item sees less space here than it did in Measure.
                        Dim desired As SKSize = DRAVOLIOLayoutNodeBase.ChildPreferredSize(item, New SKSize(remaining.Width, remaining.Height), New DRAVOLIOLayoutMeasureContext(New SKSize(remaining.Width, remaining.Height), context.IntegrationContext, context.Diagnostics))
                        ' Dock values outside the four edges leave this as SKRect.Empty, and
                        ' ArrangeChild is still called with it.
                        Dim bounds As SKRect = SKRect.Empty
                        Select Case item.Dock
                              Case DRAVOLIOLayoutDock.Top
                                    ' The height comes from the item's HeightPolicy, its desired
                                    ' height and the remaining height; the margin surrounds that
                                    ' length rather than being taken out of it.
                                    Dim height = DRAVOLIOLayoutNodeBase.ResolveLayoutLength(item.HeightPolicy, desired.Height, remaining.Height)
                                    bounds = New SKRect(remaining.Left + item.Margin.Left, remaining.Top + item.Margin.Top, remaining.Right - item.Margin.Right, remaining.Top + item.Margin.Top + height)
                                    ' Moving Top past the slice and clamping it to Bottom keeps
                                    ' the rect from inverting. Example: with remaining 0..100,
                                    ' height 30 and vertical margin 10, Top moves to 40. A second
                                    ' such item moves it to 80, and a third is clamped to 100.
                                    remaining.Top = Math.Min(remaining.Bottom, remaining.Top + height + item.Margin.Vertical)
                              Case DRAVOLIOLayoutDock.Bottom
                                    Dim height = DRAVOLIOLayoutNodeBase.ResolveLayoutLength(item.HeightPolicy, desired.Height, remaining.Height)
                                    bounds = New SKRect(remaining.Left + item.Margin.Left, remaining.Bottom - item.Margin.Bottom - height, remaining.Right - item.Margin.Right, remaining.Bottom - item.Margin.Bottom)
                                    ' Mirrors the Top case: Bottom moves up by the height plus the
                                    ' margin and never passes Top.
                                    remaining.Bottom = Math.Max(remaining.Top, remaining.Bottom - height - item.Margin.Vertical)
                              Case DRAVOLIOLayoutDock.Left
                                    Dim width = DRAVOLIOLayoutNodeBase.ResolveLayoutLength(item.WidthPolicy, desired.Width, remaining.Width)
                                    bounds = New SKRect(remaining.Left + item.Margin.Left, remaining.Top + item.Margin.Top, remaining.Left + item.Margin.Left + width, remaining.Bottom - item.Margin.Bottom)
                                    ' Left moves right by the width plus the horizontal margin,
                                    ' clamped at Right, so later items start after this one.
                                    remaining.Left = Math.Min(remaining.Right, remaining.Left + width + item.Margin.Horizontal)
                              Case DRAVOLIOLayoutDock.Right
                                    Dim width = DRAVOLIOLayoutNodeBase.ResolveLayoutLength(item.WidthPolicy, desired.Width, remaining.Width)
                                    bounds = New SKRect(remaining.Right - item.Margin.Right - width, remaining.Top + item.Margin.Top, remaining.Right - item.Margin.Right, remaining.Bottom - item.Margin.Bottom)
                                    ' Right moves left by the width plus the margin and never
                                    ' passes Left.
                                    remaining.Right = Math.Max(remaining.Left, remaining.Right - width - item.Margin.Horizontal)
                        End Select
                        DRAVOLIOLayoutNodeBase.ArrangeChild(item, bounds, context, result)
                  Next

                  ' Every Center item gets the same rect, inset only by its own margin, so several
                  ' Center items are laid over each other.
                  For Each item As DRAVOLIOLayoutItem In fillItems
                        Dim bounds As New SKRect(remaining.Left + item.Margin.Left, remaining.Top + item.Margin.Top, remaining.Right - item.Margin.Right, remaining.Bottom - item.Margin.Bottom)
                        DRAVOLIOLayoutNodeBase.ArrangeChild(item, bounds, context, result)
                  Next

                  Return result
            End Function
      End Class

      ''' <summary>
      ''' Lays out screen regions by semantic role rather than by a Dock value. Header and Command
      ''' go to the top, Footer to the bottom, Navigation to the left, Inspector to the right and
      ''' Content to the center. Within a group the regions keep their original order, and side
      ''' widths are limited by share tokens whenever a Content region is present.
      ''' </summary>
      <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
      Friend NotInheritable Class DRAVOLIOScreenRegionLayoutNode
            Inherits DRAVOLIOLayoutNodeBase

            ''' <summary>
            ''' Holds the non-null regions in caller order; Measure and Arrange read roles and items
            ''' from here rather than from the base Items list.
            ''' </summary>
            Private ReadOnly _regions As DRAVOLIOScreenRegion()

            ''' <summary>
            ''' Null regions are dropped before the private constructor runs, so _regions holds no
            ''' Nothing entries.
            ''' </summary>
            Friend Sub New(regions As System.Collections.Generic.IEnumerable(Of DRAVOLIOScreenRegion), Optional padding As DRAVOLIOLayoutThickness = Nothing)
                  Me.New(CollectRegions(regions), padding)
            End Sub

            ''' <summary>
            ''' The same list feeds both the base items, converted through ToLayoutItem, and the
            ''' _regions array.
            ''' </summary>
            Private Sub New(regions As System.Collections.Generic.List(Of DRAVOLIOScreenRegion), padding As DRAVOLIOLayoutThickness)
                  MyBase.New(ToLayoutItems(regions), 0.0F, padding, DRAVOLIOLayoutAlignment.Stretch)
                  Me._regions = regions.ToArray()
            End Sub

            ''' <summary>
            ''' Stacks top and bottom roles vertically and puts the sides beside the content.
            ''' Header, Command and Footer heights add up, as do Navigation and Inspector widths.
            ''' The width is the summed side widths plus the widest edge or content item. Example
            ''' with zero margins and padding: Header 800x40, Navigation 200x500 and Content 600x300
            ''' give width 200+800=1000 and height 40+max(500,300)=540.
            ''' </summary>
            Public Overrides Function Measure(context As DRAVOLIOLayoutMeasureContext) As SKSize
                  If context Is Nothing Then
                        context = New DRAVOLIOLayoutMeasureContext(SKSize.Empty, integrationContext:=Nothing)
                  End If

                  ValidateCommon(context, NameOf(DRAVOLIOScreenRegionLayoutNode))
                  Dim innerAvailable As New SKSize(
                      Math.Max(0.0F, DRAVOLIOLayoutNodeBase.FiniteOrZero(context.AvailableSize.Width) - Padding.Horizontal),
                      Math.Max(0.0F, DRAVOLIOLayoutNodeBase.FiniteOrZero(context.AvailableSize.Height) - Padding.Vertical))

                  Dim requiredWidth As Single = 0.0F
                  Dim requiredHeight As Single = 0.0F
                  Dim centerHeight As Single = 0.0F
                  Dim sideWidth As Single = 0.0F
                  Dim sideHeight As Single = 0.0F

                  For Each region As DRAVOLIOScreenRegion In _regions
                        If region Is Nothing Then Continue For
                        ' ToLayoutItem is called again on every pass; a region whose item is
                        ' missing or not visible adds nothing.
                        Dim item As DRAVOLIOLayoutItem = region.ToLayoutItem()
                        If item Is Nothing OrElse Not item.IsVisibleForLayout Then Continue For

                        Dim desired As SKSize = DRAVOLIOLayoutNodeBase.ChildPreferredSize(item, innerAvailable, context)
                        Select Case region.Role
                              Case DRAVOLIOScreenRegionRole.Header, DRAVOLIOScreenRegionRole.Command, DRAVOLIOScreenRegionRole.Footer
                                    ' For a Command region without a HeightPolicy, this adds at
                                    ' least the profile's command height, the same height
                                    ' ArrangeTopRegions gives it.
                                    requiredHeight += ResolveSemanticEdgeHeight(region, desired.Height, context) + item.Margin.Vertical
                                    requiredWidth = Math.Max(requiredWidth, desired.Width + item.Margin.Horizontal)
                              Case DRAVOLIOScreenRegionRole.Navigation, DRAVOLIOScreenRegionRole.Inspector
                                    sideWidth += desired.Width + item.Margin.Horizontal
                                    sideHeight = Math.Max(sideHeight, desired.Height + item.Margin.Vertical)
                              ' Content, and any role not listed above, share the center row: the
                              ' width joins the edge widths and the height joins the side heights.
                              Case Else
                                    requiredWidth = Math.Max(requiredWidth, desired.Width + item.Margin.Horizontal)
                                    centerHeight = Math.Max(centerHeight, desired.Height + item.Margin.Vertical)
                        End Select
                  Next

                  ' The middle band is as tall as the taller of the side column and the content.
                  Dim middleHeight = Math.Max(sideHeight, centerHeight)
                  Return New SKSize(sideWidth + requiredWidth + Padding.Horizontal, requiredHeight + middleHeight + Padding.Vertical)
            End Function

            ''' <summary>
            ''' Top and bottom regions are cut first, so they span the full width. Side allocations
            ''' are then computed from the width that remains, and Content gets the rect left after
            ''' both sides. A region is placed only if its role is one of the five requested below.
            ''' </summary>
            Public Overrides Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult
                  Dim result As New DRAVOLIOLayoutArrangeResult()
                  If context Is Nothing OrElse context.BoundsLogical.IsEmpty Then Return result

                  ' Padding is applied through ResolveContentRect here; an empty or non-positive
                  ' content rect ends arrangement with an empty result.
                  Dim remaining As SKRect = DRAVOLIOLayoutNodeBase.ResolveContentRect(context.BoundsLogical, Padding)
                  If remaining.IsEmpty OrElse remaining.Width <= 0.0F OrElse remaining.Height <= 0.0F Then Return result

                  ' RegionsFor keeps _regions order, so a Command listed before a Header is placed
                  ' above it.
                  Dim topRegions = RegionsFor(DRAVOLIOScreenRegionRole.Header, DRAVOLIOScreenRegionRole.Command)
                  Dim bottomRegions = RegionsFor(DRAVOLIOScreenRegionRole.Footer)
                  Dim leftRegions = RegionsFor(DRAVOLIOScreenRegionRole.Navigation)
                  Dim rightRegions = RegionsFor(DRAVOLIOScreenRegionRole.Inspector)
                  Dim centerRegions = RegionsFor(DRAVOLIOScreenRegionRole.Content)

                  ArrangeTopRegions(topRegions, remaining, context, result)
                  ArrangeBottomRegions(bottomRegions, remaining, context, result)

                  ' Whether any Content region exists decides if side widths are capped by share
                  ' tokens. A Content region counts here even if it is not visible.
                  Dim hasContent As Boolean = centerRegions.Count > 0
                  Dim availableWidth = Math.Max(0.0F, remaining.Width)
                  ' Desired side widths include margins and are measured against the rect left
                  ' after the top and bottom regions.
                  Dim navigationDesired = TotalDesiredSideWidth(leftRegions, remaining, context)
                  Dim inspectorDesired = TotalDesiredSideWidth(rightRegions, remaining, context)
                  Dim navigationAllocated = ResolveSideAllocation(navigationDesired, availableWidth, DRAVOLIOScreenRegionRole.Navigation, hasContent)
                  Dim inspectorAllocated = ResolveSideAllocation(inspectorDesired, availableWidth, DRAVOLIOScreenRegionRole.Inspector, hasContent)
                  ' After each side is capped on its own, the pair is capped together so the two
                  ' sides cannot exceed their combined share.
                  ProtectContentWidth(navigationAllocated, inspectorAllocated, availableWidth, hasContent)

                  ' Left regions are placed first and shrink remaining, so the right regions are
                  ' measured against the narrower rect.
                  ArrangeLeftRegions(leftRegions, remaining, navigationAllocated, context, result)
                  ArrangeRightRegions(rightRegions, remaining, inspectorAllocated, context, result)
                  ArrangeCenterRegions(centerRegions, remaining, context, result)
                  Return result
            End Function

            ''' <summary>
            ''' Places top regions in order, each taking a full-width slice from the top of
            ''' remaining, which is passed ByRef so the caller sees the shrunk rect. A region that
            ''' resolves to zero height is skipped without consuming space, and the loop stops once
            ''' no height is left.
            ''' </summary>
            Private Sub ArrangeTopRegions(regions As System.Collections.Generic.IEnumerable(Of DRAVOLIOScreenRegion), ByRef remaining As SKRect, context As DRAVOLIOLayoutArrangeContext, result As DRAVOLIOLayoutArrangeResult)
                  If regions Is Nothing Then Return
                  For Each region As DRAVOLIOScreenRegion In regions
                        Dim item As DRAVOLIOLayoutItem = ToVisibleItem(region)
                        If item Is Nothing Then Continue For
                        Dim measureContext As New DRAVOLIOLayoutMeasureContext(New SKSize(remaining.Width, remaining.Height), context.IntegrationContext, context.Diagnostics)
                        Dim desired As SKSize = DRAVOLIOLayoutNodeBase.ChildPreferredSize(item, New SKSize(remaining.Width, remaining.Height), measureContext)
                        ' For Command regions the frame height may exceed the measured height;
                        ' ResolveSemanticEdgeChildBounds then centers the child inside that frame.
                        Dim frameHeight = ResolveSemanticEdgeHeight(region, desired.Height, measureContext)
                        Dim height = DRAVOLIOLayoutNodeBase.ResolveLayoutLength(item.HeightPolicy, frameHeight, remaining.Height)
                        If height <= 0.0F Then Continue For
                        Dim allocatedBounds As New SKRect(remaining.Left + item.Margin.Left, remaining.Top + item.Margin.Top, remaining.Right - item.Margin.Right, remaining.Top + item.Margin.Top + height)
                        Dim bounds = ResolveSemanticEdgeChildBounds(region, allocatedBounds, desired, height)
                        DRAVOLIOLayoutNodeBase.ArrangeChild(item, bounds, context, result)
                        remaining.Top = Math.Min(remaining.Bottom, remaining.Top + height + item.Margin.Vertical)
                        If remaining.Height <= 0.0F Then Exit For
                  Next
            End Sub

            ''' <summary>
            ''' Mirrors ArrangeTopRegions, working upward from the bottom edge; it uses the resolved
            ''' height directly, with no command minimum.
            ''' </summary>
            Private Sub ArrangeBottomRegions(regions As System.Collections.Generic.IEnumerable(Of DRAVOLIOScreenRegion), ByRef remaining As SKRect, context As DRAVOLIOLayoutArrangeContext, result As DRAVOLIOLayoutArrangeResult)
                  If regions Is Nothing Then Return
                  For Each region As DRAVOLIOScreenRegion In regions
                        Dim item As DRAVOLIOLayoutItem = ToVisibleItem(region)
                        If item Is Nothing Then Continue For
                        Dim desired As SKSize = DRAVOLIOLayoutNodeBase.ChildPreferredSize(item, New SKSize(remaining.Width, remaining.Height), New DRAVOLIOLayoutMeasureContext(New SKSize(remaining.Width, remaining.Height), context.IntegrationContext, context.Diagnostics))
                        Dim height = DRAVOLIOLayoutNodeBase.ResolveLayoutLength(item.HeightPolicy, desired.Height, remaining.Height)
                        If height <= 0.0F Then Continue For
                        Dim bounds As New SKRect(remaining.Left + item.Margin.Left, remaining.Bottom - item.Margin.Bottom - height, remaining.Right - item.Margin.Right, remaining.Bottom - item.Margin.Bottom)
                        DRAVOLIOLayoutNodeBase.ArrangeChild(item, bounds, context, result)
                        remaining.Bottom = Math.Max(remaining.Top, remaining.Bottom - height - item.Margin.Vertical)
                        If remaining.Height <= 0.0F Then Exit For
                  Next
            End Sub

            Private Sub ArrangeLeftRegions(regions As System.Collections.Generic.IEnumerable(Of DRAVOLIOScreenRegion), ByRef remaining As SKRect, allocatedTotal As Single, context As DRAVOLIOLayoutArrangeContext, result As DRAVOLIOLayoutArrangeResult)
                  ArrangeSideRegions(regions, remaining, allocatedTotal, context, result, True)
            End Sub

            Private Sub ArrangeRightRegions(regions As System.Collections.Generic.IEnumerable(Of DRAVOLIOScreenRegion), ByRef remaining As SKRect, allocatedTotal As Single, context As DRAVOLIOLayoutArrangeContext, result As DRAVOLIOLayoutArrangeResult)
                  ArrangeSideRegions(regions, remaining, allocatedTotal, context, result, False)
            End Sub

            ''' <summary>
            ''' Shrinks every side region by one common factor so the group fits allocatedTotal.
            ''' Example: allocatedTotal 240 against a desired total of 300 gives compression 0.8, so
            ''' an item wanting 200 gets 160. Margins are not scaled, and each width is also clipped
            ''' to the width still remaining.
            ''' </summary>
            Private Sub ArrangeSideRegions(regions As System.Collections.Generic.IEnumerable(Of DRAVOLIOScreenRegion), ByRef remaining As SKRect, allocatedTotal As Single, context As DRAVOLIOLayoutArrangeContext, result As DRAVOLIOLayoutArrangeResult, isLeft As Boolean)
                  If regions Is Nothing OrElse allocatedTotal <= 0.0F Then Return
                  ' The desired total is recomputed against the current remaining rect, which for
                  ' the right side is already narrowed by the left regions.
                  Dim desiredTotal = TotalDesiredSideWidth(regions, remaining, context)
                  If desiredTotal <= 0.0F Then Return
                  ' Capped at 1 so regions never grow past their desired width when more space is
                  ' allocated.
                  Dim compression = Math.Min(1.0F, allocatedTotal / desiredTotal)

                  For Each region As DRAVOLIOScreenRegion In regions
                        Dim item As DRAVOLIOLayoutItem = ToVisibleItem(region)
                        If item Is Nothing Then Continue For
                        Dim desired As SKSize = DRAVOLIOLayoutNodeBase.ChildPreferredSize(item, New SKSize(remaining.Width, remaining.Height), New DRAVOLIOLayoutMeasureContext(New SKSize(remaining.Width, remaining.Height), context.IntegrationContext, context.Diagnostics))
                        Dim desiredWidth = DRAVOLIOLayoutNodeBase.ResolveLayoutLength(item.WidthPolicy, desired.Width, remaining.Width)
                        Dim width = Math.Max(0.0F, Math.Min(desiredWidth * compression, remaining.Width))
                        If width <= 0.0F Then Continue For
                        Dim bounds As SKRect
                        If isLeft Then
                              bounds = New SKRect(remaining.Left + item.Margin.Left, remaining.Top + item.Margin.Top, remaining.Left + item.Margin.Left + width, remaining.Bottom - item.Margin.Bottom)
                              DRAVOLIOLayoutNodeBase.ArrangeChild(item, bounds, context, result)
                              remaining.Left = Math.Min(remaining.Right, remaining.Left + width + item.Margin.Horizontal)
                        Else
                              bounds = New SKRect(remaining.Right - item.Margin.Right - width, remaining.Top + item.Margin.Top, remaining.Right - item.Margin.Right, remaining.Bottom - item.Margin.Bottom)
                              DRAVOLIOLayoutNodeBase.ArrangeChild(item, bounds, context, result)
                              remaining.Right = Math.Max(remaining.Left, remaining.Right - width - item.Margin.Horizontal)
                        End If
                        ' Once the side regions use up the width, later ones in the group are not
                        ' arranged.
                        If remaining.Width <= 0.0F Then Exit For
                  Next
            End Sub

            ''' <summary>
            ''' remaining is passed by value here, and every Content region gets the same rect inset
            ''' by its own margin, so several Content regions overlap.
            ''' </summary>
            Private Sub ArrangeCenterRegions(regions As System.Collections.Generic.IEnumerable(Of DRAVOLIOScreenRegion), remaining As SKRect, context As DRAVOLIOLayoutArrangeContext, result As DRAVOLIOLayoutArrangeResult)
                  If regions Is Nothing Then Return
                  For Each region As DRAVOLIOScreenRegion In regions
                        Dim item As DRAVOLIOLayoutItem = ToVisibleItem(region)
                        If item Is Nothing Then Continue For
                        Dim bounds As New SKRect(remaining.Left + item.Margin.Left, remaining.Top + item.Margin.Top, remaining.Right - item.Margin.Right, remaining.Bottom - item.Margin.Bottom)
                        DRAVOLIOLayoutNodeBase.ArrangeChild(item, bounds, context, result)
                  Next
            End Sub

            ''' <summary>
            ''' Raises a Command region that has no HeightPolicy to the command height the size
            ''' profile gives; every other region gets its measured height, clamped at zero. The
            ''' profile comes from the integration context when there is one and from Default
            ''' otherwise.
            ''' </summary>
            Private Shared Function ResolveSemanticEdgeHeight(region As DRAVOLIOScreenRegion, measuredHeight As Single, context As DRAVOLIOLayoutMeasureContext) As Single
                  Dim height = Math.Max(0.0F, DRAVOLIOLayoutNodeBase.FiniteOrZero(measuredHeight))
                  If region Is Nothing OrElse region.Role <> DRAVOLIOScreenRegionRole.Command OrElse region.HeightPolicy IsNot Nothing Then
                        Return height
                  End If

                  Dim profile As ZenleNor.Layout.DRAVOLIOSizeProfile = ZenleNor.Layout.DRAVOLIOSizeProfile.Default
                  If context IsNot Nothing AndAlso context.IntegrationContext IsNot Nothing Then
                        profile = context.IntegrationContext.SizeProfile
                  End If

                  Return Math.Max(height, DRAVOLIOScreenRegionLayoutTokens.ResolveCommandRegionHeight(profile))
            End Function

            ''' <summary>
            ''' Applies to the same Command regions. When the allocated frame is taller than the
            ''' child wants, it returns a rect of the desired height centered vertically in the
            ''' frame. Example: frame top 0, allocated 48 and desired 32 give top 8 and bottom 40;
            ''' otherwise the frame is returned unchanged.
            ''' </summary>
            Private Shared Function ResolveSemanticEdgeChildBounds(region As DRAVOLIOScreenRegion, allocatedBounds As SKRect, desired As SKSize, allocatedHeight As Single) As SKRect
                  If region Is Nothing OrElse region.Role <> DRAVOLIOScreenRegionRole.Command OrElse region.HeightPolicy IsNot Nothing Then
                        Return allocatedBounds
                  End If
                  If allocatedBounds.IsEmpty Then Return allocatedBounds

                  Dim desiredHeight = Math.Max(0.0F, DRAVOLIOLayoutNodeBase.FiniteOrZero(desired.Height))
                  Dim allocated = Math.Max(0.0F, DRAVOLIOLayoutNodeBase.FiniteOrZero(allocatedHeight))
                  If desiredHeight <= 0.0F OrElse allocated <= desiredHeight Then Return allocatedBounds

                  Dim top = allocatedBounds.Top + ((allocated - desiredHeight) / 2.0F)
                  Return New SKRect(allocatedBounds.Left, top, allocatedBounds.Right, top + desiredHeight)
            End Function

            ''' <summary>
            ''' Returns the regions whose role is any of roles, in _regions order; Exit For keeps a
            ''' region from being added twice when a role is listed twice. No roles gives an empty
            ''' list.
            ''' </summary>
            Private Function RegionsFor(ParamArray roles As DRAVOLIOScreenRegionRole()) As System.Collections.Generic.List(Of DRAVOLIOScreenRegion)
                  Dim result As New System.Collections.Generic.List(Of DRAVOLIOScreenRegion)()
                  If roles Is Nothing OrElse roles.Length = 0 Then Return result

                  For Each region As DRAVOLIOScreenRegion In _regions
                        If region Is Nothing Then Continue For
                        For Each role As DRAVOLIOScreenRegionRole In roles
                              If region.Role = role Then
                                    result.Add(region)
                                    Exit For
                              End If
                        Next
                  Next
                  Return result
            End Function

            ''' <summary>
            ''' Sums the desired widths of the visible regions, resolved through each WidthPolicy,
            ''' plus their horizontal margins. A null context yields zero, so that side gets no
            ''' allocation.
            ''' </summary>
            Private Shared Function TotalDesiredSideWidth(regions As System.Collections.Generic.IEnumerable(Of DRAVOLIOScreenRegion), remaining As SKRect, context As DRAVOLIOLayoutArrangeContext) As Single
                  Dim totalWidth As Single = 0.0F
                  If regions Is Nothing OrElse context Is Nothing Then Return totalWidth

                  For Each region As DRAVOLIOScreenRegion In regions
                        If region Is Nothing Then Continue For
                        Dim item As DRAVOLIOLayoutItem = region.ToLayoutItem()
                        If item Is Nothing OrElse Not item.IsVisibleForLayout Then Continue For
                        Dim desired As SKSize = DRAVOLIOLayoutNodeBase.ChildPreferredSize(item, New SKSize(remaining.Width, remaining.Height), New DRAVOLIOLayoutMeasureContext(New SKSize(remaining.Width, remaining.Height), context.IntegrationContext, context.Diagnostics))
                        totalWidth += DRAVOLIOLayoutNodeBase.ResolveLayoutLength(item.WidthPolicy, desired.Width, remaining.Width) + item.Margin.Horizontal
                  Next
                  Return Math.Max(0.0F, totalWidth)
            End Function

            ''' <summary>
            ''' Caps one side's desired width. Zero desired or available width yields zero, and
            ''' without Content a side may take up to the whole available width. With Content the
            ''' cap is the role's share token times the available width; Inspector uses its own
            ''' token and every other role uses the Navigation one.
            ''' </summary>
            Private Shared Function ResolveSideAllocation(desired As Single, availableWidth As Single, role As DRAVOLIOScreenRegionRole, hasContent As Boolean) As Single
                  Dim available = Math.Max(0.0F, DRAVOLIOLayoutNodeBase.FiniteOrZero(availableWidth))
                  Dim desiredWidth = Math.Max(0.0F, DRAVOLIOLayoutNodeBase.FiniteOrZero(desired))
                  If desiredWidth <= 0.0F OrElse available <= 0.0F Then Return 0.0F
                  If Not hasContent Then Return Math.Min(desiredWidth, available)

                  Dim maxRatio As Single = If(role = DRAVOLIOScreenRegionRole.Inspector, DRAVOLIOScreenRegionLayoutTokens.InspectorMaxShareWithContent, DRAVOLIOScreenRegionLayoutTokens.NavigationMaxShareWithContent)
                  Return Math.Min(desiredWidth, available * maxRatio)
            End Function

            ''' <summary>
            ''' Scales both sides down by one ratio when together they exceed the combined share.
            ''' Example: available 1000 with a combined limit of 400, navigation 300 and inspector
            ''' 200 give ratio 0.8, so 240 and 160. Nothing changes without Content, and zero
            ''' available width zeroes both.
            ''' </summary>
            Private Shared Sub ProtectContentWidth(ByRef navigationAllocated As Single, ByRef inspectorAllocated As Single, availableWidth As Single, hasContent As Boolean)
                  If Not hasContent Then Return

                  Dim available = Math.Max(0.0F, DRAVOLIOLayoutNodeBase.FiniteOrZero(availableWidth))
                  If available <= 0.0F Then
                        navigationAllocated = 0.0F
                        inspectorAllocated = 0.0F
                        Return
                  End If

                  Dim maxTotal = available * DRAVOLIOScreenRegionLayoutTokens.SideCombinedMaxShareWithContent
                  Dim total = Math.Max(0.0F, navigationAllocated) + Math.Max(0.0F, inspectorAllocated)
                  If total <= maxTotal OrElse total <= 0.0F Then Return

                  Dim ratio = maxTotal / total
                  navigationAllocated *= ratio
                  inspectorAllocated *= ratio
            End Sub

            ''' <summary>
            ''' Filter shared by the Arrange helpers: returns Nothing for a null region, a missing
            ''' item, or an item not visible for layout.
            ''' </summary>
            Private Shared Function ToVisibleItem(region As DRAVOLIOScreenRegion) As DRAVOLIOLayoutItem
                  If region Is Nothing Then Return Nothing
                  Dim item As DRAVOLIOLayoutItem = region.ToLayoutItem()
                  If item Is Nothing OrElse Not item.IsVisibleForLayout Then Return Nothing
                  Return item
            End Function

            Private Shared Function CollectRegions(regions As System.Collections.Generic.IEnumerable(Of DRAVOLIOScreenRegion)) As System.Collections.Generic.List(Of DRAVOLIOScreenRegion)
                  Dim result As New System.Collections.Generic.List(Of DRAVOLIOScreenRegion)()
                  If regions Is Nothing Then Return result
                  For Each region As DRAVOLIOScreenRegion In regions
                        If region IsNot Nothing Then result.Add(region)
                  Next
                  Return result
            End Function

            ''' <summary>
            ''' Builds the base node's item list, adding each ToLayoutItem result as returned.
            ''' </summary>
            Private Shared Function ToLayoutItems(regions As System.Collections.Generic.IEnumerable(Of DRAVOLIOScreenRegion)) As System.Collections.Generic.IEnumerable(Of DRAVOLIOLayoutItem)
                  Dim result As New System.Collections.Generic.List(Of DRAVOLIOLayoutItem)()
                  If regions Is Nothing Then Return result
                  For Each region As DRAVOLIOScreenRegion In regions
                        If region IsNot Nothing Then result.Add(region.ToLayoutItem())
                  Next
                  Return result
            End Function
      End Class
End Namespace
