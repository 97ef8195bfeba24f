#Region "Imports"

Imports System.ComponentModel
Imports SkiaSharp
Imports ZenleNor.Controls
Imports ZenleNor.Layout
Imports ZenleNor.Theming

#End Region

Namespace ZenleNor.Composition

#Region "DRAVOLIOLayoutArrangeResult"

    ' Represents the Layout output and proposes the final placements.
    ' A production algorithm may propose DRAVOLIOLayoutScrollRequest values
    ' during Arrange.
    ' The core remains responsible for clipping, DPI capture, event coordinates and
    ' repaint through the existing DRAVOLIOControlBase APIs.
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOLayoutArrangeResult

        ''' <summary>
        ''' Both lists hold only non-null entries, in the order they were added, because Add and
        ''' AddScrollRequest drop Nothing.
        ''' </summary>
        Private ReadOnly _placements As List(Of DRAVOLIOLayoutPlacement)
        Private ReadOnly _scrollRequests As List(Of DRAVOLIOLayoutScrollRequest)

        Public Sub New()

            _placements = New List(Of DRAVOLIOLayoutPlacement)()
            _scrollRequests = New List(Of DRAVOLIOLayoutScrollRequest)()

        End Sub

        Friend Sub Add(placement As DRAVOLIOLayoutPlacement)

            If placement IsNot Nothing Then

                _placements.Add(placement)

            End If

        End Sub

        ''' <summary>
        ''' The entries of other are appended after the existing ones and pass through the same null
        ''' filtering.
        ''' </summary>
        Friend Sub AddRange(other As DRAVOLIOLayoutArrangeResult)

            If other IsNot Nothing Then

                ' Placements returns a snapshot array. Passing this same result as other therefore
                ' duplicates its entries instead of failing with a collection-modified error.
                For Each placement As DRAVOLIOLayoutPlacement In other.Placements

                    Add(placement)

                Next

                For Each request As DRAVOLIOLayoutScrollRequest In other.ScrollRequests

                    AddScrollRequest(request)

                Next

            End If

        End Sub

        ''' <summary>
        ''' Adds a scroll request during the Layout Arrange phase.
        ''' Null values are ignored.
        ''' </summary>
        Friend Sub AddScrollRequest(request As DRAVOLIOLayoutScrollRequest)

            If request IsNot Nothing Then

                _scrollRequests.Add(request)

            End If

        End Sub

        ''' <summary>
        ''' Each read allocates a new array, and changes to that array do not affect this result.
        ''' </summary>
        Friend ReadOnly Property Placements() As DRAVOLIOLayoutPlacement()

            Get

                Return _placements.ToArray()

            End Get

        End Property

        ''' <summary>
        ''' Scroll requests registered by natural layouts during Arrange.
        ''' The array preserves the registration order and contains no null values.
        ''' </summary>
        Friend ReadOnly Property ScrollRequests() As DRAVOLIOLayoutScrollRequest()

            Get

                Return _scrollRequests.ToArray()

            End Get

        End Property

    End Class

#End Region

#Region "DRAVOLIOLayoutMeasureContext"

    ' Contains the information that the Layout algorithms must use during Measure.
    ' It holds the available size, theme and the diagnostics collected before transforming it into a DRAVOLIOSizeContext for DRAVOLIOControlBase controls.
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOLayoutMeasureContext

        ''' <summary>
        ''' After construction IntegrationContext and Diagnostics are never Nothing. ThemeContext is
        ''' always taken from the integration context.
        ''' </summary>
        Private _AvailableSize As SKSize
        Private _ThemeContext As JalriRexContext
        Private _Diagnostics As DRAVOLIOLayoutDiagnosticBag
        Private _IntegrationContext As DRAVOLIOSizeLayoutIntegrationContext

#Region "Properties"

        ' The dimension of the Measure action
        Friend ReadOnly Property AvailableSize() As SKSize

            Get

                Return _AvailableSize

            End Get

        End Property

        ' The theme information provided by ThemeContext
        Friend ReadOnly Property ThemeContext() As JalriRexContext

            Get

                Return _ThemeContext

            End Get

        End Property

        ' The diagnostics collected during Measure
        Friend ReadOnly Property Diagnostics() As DRAVOLIOLayoutDiagnosticBag

            Get

                Return _Diagnostics

            End Get

        End Property

        ' The explicit dependency context of the draw/measure integration of DRAVOLIO Layouts.
        ' It flows intact from the Arrange level to the Measure level.
        Friend ReadOnly Property IntegrationContext() As DRAVOLIOSizeLayoutIntegrationContext

            Get

                Return _IntegrationContext

            End Get

        End Property

#End Region

#Region "Constructors"

        ' The simple constructor only provides theming as an optional dependency.
        Friend Sub New(availableSize As SKSize,
                       Optional themeContext As JalriRexContext = Nothing,
                       Optional diagnostics As DRAVOLIOLayoutDiagnosticBag = Nothing)

            ' The theme reaches ThemeContext only through the integration context built here.
            ' Nothing assigns it directly from themeContext.
            Me.New(availableSize,
                   DRAVOLIOSizeLayoutIntegrationGateway.FromTheme(themeContext,
                                                             textMeasurer:=Nothing),
                   diagnostics)

        End Sub

        ' The explicit constructor accepts the dependencies already collected by the integration context.
        Friend Sub New(availableSize As SKSize,
                       integrationContext As DRAVOLIOSizeLayoutIntegrationContext,
                       Optional diagnostics As DRAVOLIOLayoutDiagnosticBag = Nothing)

            Dim safeIntegration As DRAVOLIOSizeLayoutIntegrationContext = integrationContext

            ' A Nothing integration context is replaced by Empty, so IntegrationContext can be
            ' read without a null check.
            If safeIntegration Is Nothing Then

                safeIntegration = DRAVOLIOSizeLayoutIntegrationContext.Empty

            End If

            ' Each dimension goes through SafeSize, so the stored size may be positive infinity
            ' but is never NaN or negative.
            _AvailableSize = New SKSize(
                SafeSize(availableSize.Width),
                SafeSize(availableSize.Height))
            _IntegrationContext = safeIntegration
            _ThemeContext = safeIntegration.ThemeContext

            ' Passing a shared bag lets several contexts report into one collector. Nothing gets a
            ' private bag owned by this context.
            If diagnostics Is Nothing Then

                _Diagnostics = New DRAVOLIOLayoutDiagnosticBag()

            Else

                _Diagnostics = diagnostics

            End If

        End Sub

#End Region

#Region "Context"

        ' Convert the Layout Measure context into a Size Context.
        Friend Function ToSizeContext() As DRAVOLIOSizeContext

            ' AvailableSize may be positive infinity here and is passed on unchanged.
            Return New DRAVOLIOSizeContext(
                AvailableSize,
                IntegrationContext,
                Nothing)

        End Function

        ' Convert the Layout Measure context into a Size Context with an explicit AvailableSize, preserving the IntegrationContext.
        Friend Function ToSizeContext(availableOverride As SKSize) As DRAVOLIOSizeContext

            ' The override is passed on without SafeSize, unlike the size given to the
            ' constructor.
            Return New DRAVOLIOSizeContext(
                availableOverride,
                IntegrationContext,
                Nothing)

        End Function

        ' Avoids propagating negative or NaN values in Layout algorithms; Measure will sanitize again as a last line of defense.
        Private Shared Function SafeSize(value As Single) As Single

            ' Examples: NaN, -5 and negative infinity all become 0, positive infinity stays
            ' positive infinity, and 240 stays 240. Measured results are later made finite by
            ' DRAVOLIOControlLayoutMeasurer.
            If Single.IsNaN(value) OrElse
               value < 0.0F Then

                Return 0.0F

            End If

            If Single.IsPositiveInfinity(value) Then

                Return Single.PositiveInfinity

            End If

            If Single.IsNegativeInfinity(value) Then

                Return 0.0F

            End If

            Return value

        End Function

#End Region

    End Class

#End Region

#Region "DRAVOLIOLayoutArrangeContext"

    ' Contains the information that the Layout algorithms must use during Arrange.
    ' In addition to dimensions, theme and diagnostics, it can expose scroll offsets
    ' resolved through the core. The Layout never owns host state, but it can read
    ' logical values during Arrange.
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOLayoutArrangeContext

        ''' <summary>
        ''' This resolver is optional and is shared with child contexts from WithBoundsLogical. When
        ''' it is Nothing, every scroll key resolves to 0.
        ''' </summary>
        Private ReadOnly _scrollOffsetResolver As Func(Of String, Single)
        Private _BoundsLogical As SKRect
        Private _ThemeContext As JalriRexContext
        Private _Diagnostics As DRAVOLIOLayoutDiagnosticBag
        Private _IntegrationContext As DRAVOLIOSizeLayoutIntegrationContext

#Region "Properties"

        ' The arrange bounds in logical pixels
        Friend ReadOnly Property BoundsLogical() As SKRect

            Get

                Return _BoundsLogical

            End Get

        End Property

        ' The theme information provided by ThemeContext
        Friend ReadOnly Property ThemeContext() As JalriRexContext

            Get

                Return _ThemeContext

            End Get

        End Property

        ' The diagnostics collected during Arrange
        Friend ReadOnly Property Diagnostics() As DRAVOLIOLayoutDiagnosticBag

            Get

                Return _Diagnostics

            End Get

        End Property

        ' The explicit dependency context of the DRAVOLIO Layouts draw / measure integration transported from Arrange to Measure
        Friend ReadOnly Property IntegrationContext() As DRAVOLIOSizeLayoutIntegrationContext

            Get

                Return _IntegrationContext

            End Get

        End Property

#End Region

#Region "Constructors"

        ' The simple constructor only provides theming as an optional dependency.
        Friend Sub New(boundsLogical As SKRect,
                       Optional themeContext As JalriRexContext = Nothing,
                       Optional diagnostics As DRAVOLIOLayoutDiagnosticBag = Nothing,
                       Optional scrollOffsetResolver As Func(Of String, Single) = Nothing)

            Me.New(boundsLogical,
                   DRAVOLIOSizeLayoutIntegrationGateway.FromTheme(themeContext,
                                                             textMeasurer:=Nothing),
                   diagnostics,
                   scrollOffsetResolver)

        End Sub

        ' The explicit constructor preserves the integrated dependency collected by the host and adds read-only Arrange services.
        Friend Sub New(boundsLogical As SKRect,
                       integrationContext As DRAVOLIOSizeLayoutIntegrationContext,
                       Optional diagnostics As DRAVOLIOLayoutDiagnosticBag = Nothing,
                       Optional scrollOffsetResolver As Func(Of String, Single) = Nothing)

            ' Same normalization as the measure context: IntegrationContext and Diagnostics are
            ' never Nothing after construction.
            Dim safeIntegration As DRAVOLIOSizeLayoutIntegrationContext = integrationContext

            If safeIntegration Is Nothing Then

                safeIntegration = DRAVOLIOSizeLayoutIntegrationContext.Empty

            End If

            ' Bounds with a NaN edge or inverted edges are stored as SKRect.Empty, so layouts
            ' never see a negative Width or Height.
            _BoundsLogical = SafeRect(boundsLogical)
            _IntegrationContext = safeIntegration
            _ThemeContext = safeIntegration.ThemeContext

            If diagnostics Is Nothing Then

                _Diagnostics = New DRAVOLIOLayoutDiagnosticBag()

            Else

                _Diagnostics = diagnostics

            End If

            _scrollOffsetResolver = scrollOffsetResolver

        End Sub

#End Region

#Region "Context"

        ' Convert the Layout Arrange context into a Size Context, using the BoundsLogical of the arrangement as available area.
        Friend Function ToSizeContext() As DRAVOLIOSizeContext

            ' Only the width and height of the bounds are carried over, not their position.
            Return New DRAVOLIOSizeContext(
                New SKSize(BoundsLogical.Width, BoundsLogical.Height),
                IntegrationContext,
                Nothing)

        End Function

        ' Convert the Layout Arrange context into a Size Context with explicit available area, retaining the integration state.
        Friend Function ToSizeContext(availableOverride As SKSize) As DRAVOLIOSizeContext

            Return New DRAVOLIOSizeContext(
                availableOverride,
                IntegrationContext,
                Nothing)

        End Function

        ''' <summary>
        ''' Resolves the logical offset of a scroll key through the resolver
        ''' configured in the arrange context. The method is defensive: if the
        ''' resolver fails, returns an invalid value or is not available, it returns
        ''' 0 and avoids propagating exceptions to the Layout tree.
        ''' </summary>
        Friend Function ResolveScrollOffset(scrollKey As String) As Single

            If _scrollOffsetResolver Is Nothing Then

                Return 0.0F

            End If

            Try

                ' The key is passed through unchanged, including Nothing. Its meaning is left to
                ' the resolver.
                Dim resolvedOffset As Single = _scrollOffsetResolver(scrollKey)

                ' A resolved -12, NaN or infinity all become 0. Only finite, non-negative offsets
                ' pass through.
                If Single.IsNaN(resolvedOffset) OrElse
                   Single.IsInfinity(resolvedOffset) OrElse
                   resolvedOffset < 0.0F Then

                    Return 0.0F

                End If

                Return resolvedOffset

            Catch ex As Exception

                ' Any exception is caught, so a failing resolver cannot abort Arrange for the
                ' whole tree. The exception type and message are kept in the warning.
                If Me.Diagnostics IsNot Nothing Then

                    Me.Diagnostics.AddWarning(
                        "DRAVOLIOLayout.ScrollOffsetResolverException",
                        "The scroll offset resolver failed during Arrange; offset 0 was used.",
                        ex.GetType().Name & ": " & ex.Message
                    )

                End If

                Return 0.0F

            End Try

        End Function

        ' Create a child Arrange context for a nested Layout, keeping the services and the same diagnostic collector.
        Friend Function WithBoundsLogical(boundsLogical As SKRect) As DRAVOLIOLayoutArrangeContext

            ' The child shares this context's diagnostics bag and resolver, so warnings from
            ' nested layouts land in the same collector. The new bounds are normalized again by
            ' SafeRect.
            Return New DRAVOLIOLayoutArrangeContext(
                boundsLogical,
                IntegrationContext,
                Me.Diagnostics,
                _scrollOffsetResolver)

        End Function

        ' Normalize the received bounds before delivering them to Layout algorithms.
        Private Shared Function SafeRect(rect As SKRect) As SKRect

            If rect.IsEmpty Then

                Return SKRect.Empty

            End If

            ' Any NaN edge discards the whole rect rather than repairing it.
            If Single.IsNaN(rect.Left) OrElse
               Single.IsNaN(rect.Top) OrElse
               Single.IsNaN(rect.Right) OrElse
               Single.IsNaN(rect.Bottom) Then

                Return SKRect.Empty

            End If

            ' Inverted rects are rejected, not normalized. Left 10 with Right 4 gives Width -6 and
            ' becomes Empty.
            If rect.Width < 0.0F OrElse
               rect.Height < 0.0F Then

                Return SKRect.Empty

            End If

            Return rect

        End Function

#End Region

    End Class

#End Region

#Region "DRAVOLIOLayoutItem"

    ' Represents in the Layout the wrapper of a control or a logical node.
    ' It associates the element with Width / Height policies, alignment, visibility, Margin and Dock.
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOLayoutItem

        ''' <summary>
        ''' Exactly one of Control and Node is set, because the constructor is private and both
        ''' factories reject Nothing.
        ''' </summary>
        Private _Control As DRAVOLIOControlBase
        Private _Node As IMASLayoutNode
        Private _WidthPolicy As DRAVOLIOSizePolicy
        Private _HeightPolicy As DRAVOLIOSizePolicy
        Private _Alignment As DRAVOLIOLayoutAlignment
        Private _VisibilityPolicy As DRAVOLIOLayoutVisibilityPolicy
        Private _Margin As DRAVOLIOLayoutThickness
        Private _Dock As DRAVOLIOLayoutDock
        Private _Key As String

#Region "Properties"

        ' Control associated with the element if the item comes from a classic control
        Friend ReadOnly Property Control() As DRAVOLIOControlBase

            Get

                Return _Control

            End Get

        End Property

        ' Logical node associated with the item
        Friend ReadOnly Property Node() As IMASLayoutNode

            Get

                Return _Node

            End Get

        End Property

        ' Width policy assigned for the Stack or Grid calculation; Auto when none is given.
        Friend ReadOnly Property WidthPolicy() As DRAVOLIOSizePolicy

            Get

                Return _WidthPolicy

            End Get

        End Property

        ' Height policy assigned for the Stack or Grid calculation; Auto when none is given.
        Friend ReadOnly Property HeightPolicy() As DRAVOLIOSizePolicy

            Get

                Return _HeightPolicy

            End Get

        End Property

        ' Alignment applied on the transverse axis
        Friend ReadOnly Property Alignment() As DRAVOLIOLayoutAlignment

            Get

                Return _Alignment

            End Get

        End Property

        ' Visibility policy applied during Layout.
        Friend ReadOnly Property VisibilityPolicy() As DRAVOLIOLayoutVisibilityPolicy

            Get

                Return _VisibilityPolicy

            End Get

        End Property

        ' Margin applied on the outside of the element.
        Friend ReadOnly Property Margin() As DRAVOLIOLayoutThickness

            Get

                Return _Margin

            End Get

        End Property

        ' Dock applied in the layouts that consume it.
        Friend ReadOnly Property Dock() As DRAVOLIOLayoutDock

            Get

                Return _Dock

            End Get

        End Property

        ' Stable key, useful for diagnostics and tests
        Friend ReadOnly Property Key() As String

            Get

                Return _Key

            End Get

        End Property

#End Region

#Region "Constructors"

        Private Sub New(control As DRAVOLIOControlBase,
                        node As IMASLayoutNode,
                        widthPolicy As DRAVOLIOSizePolicy,
                        heightPolicy As DRAVOLIOSizePolicy,
                        alignment As DRAVOLIOLayoutAlignment,
                        visibilityPolicy As DRAVOLIOLayoutVisibilityPolicy,
                        margin As DRAVOLIOLayoutThickness,
                        dock As DRAVOLIOLayoutDock,
                        key As String)

            _Control = control
            _Node = node
            ' Missing policies default to Auto, so WidthPolicy and HeightPolicy are never Nothing.
            _WidthPolicy = If(widthPolicy, DRAVOLIOSizePolicy.Auto())
            _HeightPolicy = If(heightPolicy, DRAVOLIOSizePolicy.Auto())
            _Alignment = alignment
            _VisibilityPolicy = visibilityPolicy
            _Margin = margin
            _Dock = dock
            ' Key is never Nothing.
            _Key = If(key, "")

        End Sub

        ''' <summary>
        ''' Creates a Layout item from a standard control.
        ''' Null control is rejected at the source.
        ''' </summary>
        Friend Shared Function FromControl(control As DRAVOLIOControlBase,
                                           Optional width As DRAVOLIOSizePolicy = Nothing,
                                           Optional height As DRAVOLIOSizePolicy = Nothing,
                                           Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
                                           Optional visibility As DRAVOLIOLayoutVisibilityPolicy = DRAVOLIOLayoutVisibilityPolicy.HiddenDoesNotTakeSpace,
                                           Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                           Optional dock As DRAVOLIOLayoutDock = DRAVOLIOLayoutDock.Center,
                                           Optional key As String = "") As DRAVOLIOLayoutItem

            If control Is Nothing Then

                Throw New ArgumentNullException("control")

            End If

            Return New DRAVOLIOLayoutItem(control,
                                     Nothing,
                                     width,
                                     height,
                                     alignment,
                                     visibility,
                                     margin,
                                     dock,
                                     key)

        End Function

        ''' <summary>
        ''' Creates a Layout item from a logical node.
        ''' Null node is rejected at the source.
        ''' </summary>
        Friend Shared Function FromNode(node As IMASLayoutNode,
                                        Optional width As DRAVOLIOSizePolicy = Nothing,
                                        Optional height As DRAVOLIOSizePolicy = Nothing,
                                        Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
                                        Optional visibility As DRAVOLIOLayoutVisibilityPolicy = DRAVOLIOLayoutVisibilityPolicy.HiddenDoesNotTakeSpace,
                                        Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                        Optional dock As DRAVOLIOLayoutDock = DRAVOLIOLayoutDock.Center,
                                        Optional key As String = "") As DRAVOLIOLayoutItem

            If node Is Nothing Then

                Throw New ArgumentNullException("node")

            End If

            Return New DRAVOLIOLayoutItem(Nothing,
                                     node,
                                     width,
                                     height,
                                     alignment,
                                     visibility,
                                     margin,
                                     dock,
                                     key)

        End Function

#End Region

#Region "Properties Member"

        Friend ReadOnly Property IsVisibleForLayout() As Boolean

            Get

                ' ReserveSpaceWhenHidden keeps the item in layout even when its control is hidden.
                If VisibilityPolicy = DRAVOLIOLayoutVisibilityPolicy.ReserveSpaceWhenHidden Then

                    Return True

                End If

                ' Node items have no Visible flag here, so they always take part in layout.
                If Control Is Nothing Then

                    Return True

                End If

                ' Under any other policy, the control's Visible flag decides.
                Return Control.Visible

            End Get

        End Property

#End Region

    End Class

#End Region

End Namespace
