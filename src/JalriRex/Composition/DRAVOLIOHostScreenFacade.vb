' The facade forwards shell-building calls to the static DRAVOLIOScreen builders, which return a
' DRAVOLIODockLayoutNode. It also hands finished layouts or layout factories to the host runtime
' it was built with. The dock node works in two passes. Measure estimates a desired size by
' summing edge slices along one axis and taking maxima along the other. Arrange carves a shrinking
' remaining rectangle in item order for Top, Bottom, Left and Right items, then gives Center items
' whatever rectangle is left. ResolveLength turns each edge item's size policy into its slice
' thickness, capped by the space still remaining.
Namespace JalriRex.Composition

    ''' <summary>
    ''' Screen/window shell helper facade owned by a composition host.
    ''' This keeps DRAVOLIOScreen-backed authoring on the cleaner composition path instead
    ''' of pushing every desktop shell into low-level layout node wiring.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOHostScreenFacade

        ''' <summary>
        ''' Only Show and ShowFactory use the runtime; the builder methods never touch it.
        ''' </summary>
        Private ReadOnly _runtime As DRAVOLIOCompositionHostRuntime

        ''' <summary>
        ''' Friend limits creation to this assembly, and rejecting a null runtime here means Show
        ''' and ShowFactory can rely on _runtime without a later null check.
        ''' </summary>
        Friend Sub New(runtime As DRAVOLIOCompositionHostRuntime)
            If runtime Is Nothing Then Throw New ArgumentNullException(NameOf(runtime))
            _runtime = runtime
        End Sub

        ''' <summary>
        ''' Arguments pass unchanged to DRAVOLIOScreen.Dock; the returned node is only a description
        ''' until it is passed to Show or produced by a factory given to ShowFactory.
        ''' </summary>
        Public Function Dock(Optional top As Controls.ControlsBase = Nothing,
                             Optional bottom As Controls.ControlsBase = Nothing,
                             Optional left As Controls.ControlsBase = Nothing,
                             Optional right As Controls.ControlsBase = Nothing,
                             Optional content As Controls.ControlsBase = Nothing,
                             Optional topHeight As DRAVOLIOSizePolicy = Nothing,
                             Optional bottomHeight As DRAVOLIOSizePolicy = Nothing,
                             Optional leftWidth As DRAVOLIOSizePolicy = Nothing,
                             Optional rightWidth As DRAVOLIOSizePolicy = Nothing,
                             Optional padding As DRAVOLIOLayoutThickness = Nothing) As DRAVOLIODockLayoutNode
            Return DRAVOLIOScreen.Dock(top, bottom, left, right, content, topHeight, bottomHeight, leftWidth, rightWidth, padding)
        End Function

        ''' <summary>
        ''' Item order in children matters, because Arrange hands out edge slices in that order and
        ''' each slice shrinks the space left for later items.
        ''' </summary>
        Public Function DockItems(children As IEnumerable(Of DRAVOLIOLayoutItem),
                                  Optional padding As DRAVOLIOLayoutThickness = Nothing) As DRAVOLIODockLayoutNode
            Return DRAVOLIOScreen.Dock(children, padding)
        End Function

        ''' <summary>
        ''' Forwards to DRAVOLIOScreen.AppShell with the arguments in the same order; nothing is
        ''' shown until the result reaches Show.
        ''' </summary>
        Public Function AppShell(Optional topBar As Controls.ControlsBase = Nothing,
                                 Optional sidebar As Controls.ControlsBase = Nothing,
                                 Optional content As Controls.ControlsBase = Nothing,
                                 Optional topBarHeight As DRAVOLIOSizePolicy = Nothing,
                                 Optional sidebarWidth As DRAVOLIOSizePolicy = Nothing,
                                 Optional padding As DRAVOLIOLayoutThickness = Nothing) As DRAVOLIODockLayoutNode
            Return DRAVOLIOScreen.AppShell(topBar, sidebar, content, topBarHeight, sidebarWidth, padding)
        End Function

        ''' <summary>
        ''' Parameter order here is top, content, bottom, matching the order
        ''' DRAVOLIOScreen.ContentShell receives them.
        ''' </summary>
        Public Function ContentShell(Optional top As Controls.ControlsBase = Nothing,
                                     Optional content As Controls.ControlsBase = Nothing,
                                     Optional bottom As Controls.ControlsBase = Nothing,
                                     Optional topHeight As DRAVOLIOSizePolicy = Nothing,
                                     Optional bottomHeight As DRAVOLIOSizePolicy = Nothing,
                                     Optional padding As DRAVOLIOLayoutThickness = Nothing) As DRAVOLIODockLayoutNode
            Return DRAVOLIOScreen.ContentShell(top, content, bottom, topHeight, bottomHeight, padding)
        End Function

        ''' <summary>
        ''' Returns the runtime's Boolean result as is; the facade adds no handling of its own.
        ''' </summary>
        Public Function Show(screen As IMASLayoutNode) As Boolean
            Return _runtime.SetLayout(screen)
        End Function

        ''' <summary>
        ''' The factory and the applyImmediately flag, True by default, go straight to the runtime.
        ''' </summary>
        Public Function ShowFactory(factory As Func(Of IMASLayoutNode),
                                    Optional applyImmediately As Boolean = True) As Boolean
            Return _runtime.SetLayoutFactory(factory, applyImmediately)
        End Function

    End Class

    ''' <summary>
    ''' Minimal dock-layout container used by the desktop shell composition facade.
    ''' Top/Bottom consume full width, Left/Right consume the remaining middle band,
    ''' and Center receives the final remaining rect.
    ''' </summary>
    Public NotInheritable Class DRAVOLIODockLayoutNode
        Inherits DRAVOLIOLayoutNodeBase

        Public Sub New(children As IEnumerable(Of DRAVOLIOLayoutItem),
                       Optional padding As DRAVOLIOLayoutThickness = Nothing)
            ' Spacing is fixed at zero and alignment at Stretch, so docked items sit flush against
            ' each other apart from their own margins.
            MyBase.New(children, 0.0F, padding, DRAVOLIOLayoutAlignment.Stretch)
        End Sub

        ''' <summary>
        ''' Measure mirrors the docking rules. Edge items take their slices in item order: Top and
        ''' Bottom sit beside the width that earlier Left and Right items used, and Left and Right
        ''' below the height that earlier Top and Bottom items used. Center items get what is left.
        ''' </summary>
        Public Overrides Function Measure(context As DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize
            ' A null context becomes one with an empty available size, so validation and measuring
            ' still run rather than failing.
            If context Is Nothing Then
                context = New DRAVOLIOLayoutMeasureContext(SkiaSharp.SKSize.Empty, Nothing, Nothing)
            End If

            ValidateCommon(context, "DRAVOLIODockLayoutNode")

            ' Non-finite sizes count as zero, and the result is floored at zero, e.g. width 300
            ' with horizontal padding 20 gives 280, and width 10 gives 0.
            Dim available As New SkiaSharp.SKSize(
                Math.Max(0.0F, FiniteOrZero(context.AvailableSize.Width) - Padding.Horizontal),
                Math.Max(0.0F, FiniteOrZero(context.AvailableSize.Height) - Padding.Vertical))
            Dim width As Single = 0.0F
            Dim height As Single = 0.0F
            ' usedWidth and usedHeight accumulate the thickness already taken by Left/Right and
            ' Top/Bottom items, while width and height track the largest extent seen so far.
            Dim usedWidth As Single = 0.0F
            Dim usedHeight As Single = 0.0F
            Dim centerWidth As Single = 0.0F
            Dim centerHeight As Single = 0.0F

            For Each item In Items
                If item Is Nothing OrElse Not item.IsVisibleForLayout Then Continue For
                Dim preferred = ChildPreferredSize(item, available, context)
                Select Case item.Dock
                    Case DRAVOLIOLayoutDock.Top, DRAVOLIOLayoutDock.Bottom
                        ' Example: a Left item 50 wide followed by a Top item 200 wide gives width
                        ' 250, because the Top item sits beside the earlier Left slice.
                        width = Math.Max(width, usedWidth + preferred.Width + item.Margin.Horizontal)
                        usedHeight += preferred.Height + item.Margin.Vertical
                    Case DRAVOLIOLayoutDock.Left, DRAVOLIOLayoutDock.Right
                        height = Math.Max(height, usedHeight + preferred.Height + item.Margin.Vertical)
                        usedWidth += preferred.Width + item.Margin.Horizontal
                    Case Else
                        centerWidth = Math.Max(centerWidth, preferred.Width + item.Margin.Horizontal)
                        centerHeight = Math.Max(centerHeight, preferred.Height + item.Margin.Vertical)
                End Select
            Next
            ' Center content sits inside all edge slices, e.g. usedWidth 50 plus a 150-wide center
            ' gives 200, which a wider edge row of 250 still overrides.
            width = Math.Max(width, usedWidth + centerWidth)
            height = Math.Max(height, usedHeight + centerHeight)

            ' Padding removed from the available size is added back, so the result is an outer
            ' size comparable to the context's available size.
            Return New SkiaSharp.SKSize(width + Padding.Horizontal, height + Padding.Vertical)
        End Function

        Public Overrides Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult
            Dim result As New DRAVOLIOLayoutArrangeResult()
            ' With no context or empty bounds, an empty result is returned and no child is
            ' arranged.
            If context Is Nothing OrElse context.BoundsLogical.IsEmpty Then Return result

            Dim remaining As New SkiaSharp.SKRect(
                context.BoundsLogical.Left + SafeLeft(Padding),
                context.BoundsLogical.Top + SafeTop(Padding),
                context.BoundsLogical.Right - SafeRight(Padding),
                context.BoundsLogical.Bottom - SafeBottom(Padding))
            ' If padding consumes all of the bounds, no child is arranged at all.
            If remaining.Width <= 0.0F OrElse remaining.Height <= 0.0F Then Return result

            ' Center items are held back so they always receive the final leftover rectangle,
            ' wherever they appear in the item list.
            Dim centerItems As New List(Of DRAVOLIOLayoutItem)()
            For Each item In Items
                If item Is Nothing OrElse Not item.IsVisibleForLayout Then Continue For

                If item.Dock = DRAVOLIOLayoutDock.Center Then
                    centerItems.Add(item)
                    Continue For
                End If

                ' Each edge item is measured against the current remaining rectangle, so later
                ' items see only the space earlier slices left.
                Dim preferred = ChildPreferredSize(item, New SkiaSharp.SKSize(remaining.Width, remaining.Height), New DRAVOLIOLayoutMeasureContext(New SkiaSharp.SKSize(remaining.Width, remaining.Height), context.ThemeContext, context.Diagnostics))
                Dim bounds As SkiaSharp.SKRect = SkiaSharp.SKRect.Empty

                Select Case item.Dock
                    Case DRAVOLIOLayoutDock.Top
                        ' Example: takeHeight 60 with margins 5 top and 5 bottom places the item
                        ' from Top+5 to Top+65, and the next line moves remaining.Top down by 70.
                        Dim takeHeight = ResolveLength(item.HeightPolicy, preferred.Height, remaining.Height)
                        bounds = New SkiaSharp.SKRect(
                            remaining.Left + item.Margin.Left,
                            remaining.Top + item.Margin.Top,
                            remaining.Right - item.Margin.Right,
                            remaining.Top + item.Margin.Top + takeHeight)
                        ' Clamping to Bottom keeps the remaining rectangle from inverting when
                        ' slices exceed the space; later items then get zero height. The other
                        ' three edges clamp the same way.
                        remaining.Top = Math.Min(remaining.Bottom, remaining.Top + takeHeight + item.Margin.Vertical)

                    Case DRAVOLIOLayoutDock.Bottom
                        Dim takeHeight = ResolveLength(item.HeightPolicy, preferred.Height, remaining.Height)
                        bounds = New SkiaSharp.SKRect(
                            remaining.Left + item.Margin.Left,
                            remaining.Bottom - item.Margin.Bottom - takeHeight,
                            remaining.Right - item.Margin.Right,
                            remaining.Bottom - item.Margin.Bottom)
                        ' Bottom slices are measured up from the current bottom edge, so
                        ' successive Bottom items stack upward in item order.
                        remaining.Bottom = Math.Max(remaining.Top, remaining.Bottom - takeHeight - item.Margin.Vertical)

                    Case DRAVOLIOLayoutDock.Left
                        Dim takeWidth = ResolveLength(item.WidthPolicy, preferred.Width, remaining.Width)
                        bounds = New SkiaSharp.SKRect(
                            remaining.Left + item.Margin.Left,
                            remaining.Top + item.Margin.Top,
                            remaining.Left + item.Margin.Left + takeWidth,
                            remaining.Bottom - item.Margin.Bottom)
                        ' Left slices take the full remaining height, which by now excludes any
                        ' earlier Top or Bottom slices.
                        remaining.Left = Math.Min(remaining.Right, remaining.Left + takeWidth + item.Margin.Horizontal)

                    Case DRAVOLIOLayoutDock.Right
                        Dim takeWidth = ResolveLength(item.WidthPolicy, preferred.Width, remaining.Width)
                        bounds = New SkiaSharp.SKRect(
                            remaining.Right - item.Margin.Right - takeWidth,
                            remaining.Top + item.Margin.Top,
                            remaining.Right - item.Margin.Right,
                            remaining.Bottom - item.Margin.Bottom)
                        remaining.Right = Math.Max(remaining.Left, remaining.Right - takeWidth - item.Margin.Horizontal)
                End Select

                ArrangeChild(item, bounds, context, result)
            Next

            ' Every Center item receives the same rectangle, inset only by its own margin, so
            ' several Center items overlap.
            For Each item In centerItems
                Dim bounds As New SkiaSharp.SKRect(
                    remaining.Left + item.Margin.Left,
                    remaining.Top + item.Margin.Top,
                    remaining.Right - item.Margin.Right,
                    remaining.Bottom - item.Margin.Bottom)
                ArrangeChild(item, bounds, context, result)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Converts a size policy into a slice thickness that never exceeds the available space and
        ''' is never negative.
        ''' </summary>
        Private Shared Function ResolveLength(policy As DRAVOLIOSizePolicy,
                                              preferred As Single,
                                              available As Single) As Single
            ' A null policy is treated as Auto, which falls through to the preferred-size case
            ' below.
            If policy Is Nothing Then policy = DRAVOLIOSizePolicy.Auto()

            Select Case policy.Kind
                Case DRAVOLIOSizePolicyKind.Fixed
                    ' Example: Fixed 120 with only 80 available yields 80.
                    Return Math.Min(DRAVOLIOSizePolicy.SanitizeNonNegative(policy.Value), Math.Max(0.0F, available))
                Case DRAVOLIOSizePolicyKind.Range
                    ' The preferred size is clamped into the policy's Min/Max range first, then
                    ' capped by the available space.
                    Return Math.Min(DRAVOLIOSizePolicy.Clamp(preferred, policy.Min, policy.Max), Math.Max(0.0F, available))
                Case DRAVOLIOSizePolicyKind.Fill, DRAVOLIOSizePolicyKind.Stretch
                    ' Fill and Stretch take everything remaining, so a Fill edge item leaves zero
                    ' thickness for any edge item after it on that axis.
                    Return Math.Max(0.0F, available)
                Case Else
                    ' Auto and any other kind use the sanitized preferred size, capped by the
                    ' available space.
                    Return Math.Min(DRAVOLIOSizePolicy.SanitizeNonNegative(preferred), Math.Max(0.0F, available))
            End Select
        End Function

    End Class

End Namespace
