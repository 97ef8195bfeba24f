' Defines the objects a measure and arrange pass passes around: contexts carrying available space
' or target bounds, the item that wraps a control or nested node with its policies, and the result
' that collects placements and scroll requests. Both contexts always end up with a diagnostics
' bag, so warnings from any depth can be recorded without null checks. An arrange context spawns
' child contexts through WithBoundsLogical, which shares one bag and one scroll resolver down the
' whole tree. Results from children are merged upward with AddRange.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports JalriRex.Controls
Imports JalriRex.Theming

Namespace JalriRex.Composition

    Public NotInheritable Class DRAVOLIOLayoutArrangeResult
        ''' <summary>
        ''' Both lists only grow; Nothing entries are filtered out on the way in, so consumers can
        ''' iterate without null checks.
        ''' </summary>
        Private ReadOnly _placements As List(Of DRAVOLIOLayoutPlacement) = New List(Of DRAVOLIOLayoutPlacement)()
        Private ReadOnly _scrollRequests As List(Of DRAVOLIOLayoutScrollRequest) = New List(Of DRAVOLIOLayoutScrollRequest)()

        Public Sub Add(placement As DRAVOLIOLayoutPlacement)
            If placement IsNot Nothing Then
                _placements.Add(placement)
            End If
        End Sub

        ''' <summary>
        ''' Because Placements and ScrollRequests return array snapshots, merging a result into
        ''' itself appends a copy instead of failing with a modified-collection error.
        ''' </summary>
        Public Sub AddRange(other As DRAVOLIOLayoutArrangeResult)
            If other Is Nothing Then Return

            For Each placement In other.Placements
                Add(placement)
            Next

            For Each scrollRequest In other.ScrollRequests
                AddScrollRequest(scrollRequest)
            Next
        End Sub

        Friend Sub AddScrollRequest(request As DRAVOLIOLayoutScrollRequest)
            If request IsNot Nothing Then
                _scrollRequests.Add(request)
            End If
        End Sub

        ''' <summary>
        ''' Returns a fresh copy on every access, so callers cannot change the result, and repeated
        ''' reads inside loops pay for a new array each time.
        ''' </summary>
        Public ReadOnly Property Placements As DRAVOLIOLayoutPlacement()
            Get
                Return _placements.ToArray()
            End Get
        End Property

        Friend ReadOnly Property ScrollRequests As DRAVOLIOLayoutScrollRequest()
            Get
                Return _scrollRequests.ToArray()
            End Get
        End Property
    End Class

    Public NotInheritable Class DRAVOLIOLayoutMeasureContext
        Public ReadOnly Property AvailableSize As SKSize
        Public ReadOnly Property ThemeContext As ThemeContext
        Public ReadOnly Property Diagnostics As DRAVOLIOLayoutDiagnosticBag

        Public Sub New(
            availableSize As SKSize,
            Optional themeContext As ThemeContext = Nothing,
            Optional diagnostics As DRAVOLIOLayoutDiagnosticBag = Nothing
        )
            ' Positive infinity is kept on purpose to mean "unbounded" on that axis, while NaN and
            ' any negative value, including negative infinity, become 0.
            Me.AvailableSize = New SKSize(SafeSize(availableSize.Width), SafeSize(availableSize.Height))
            Me.ThemeContext = themeContext
            ' A fresh bag when none is given keeps Diagnostics non-Nothing for every consumer.
            Me.Diagnostics = If(diagnostics, New DRAVOLIOLayoutDiagnosticBag())
        End Sub

        Private Shared Function SafeSize(value As Single) As Single
            If Single.IsNaN(value) OrElse value < 0.0F Then Return 0.0F
            If Single.IsPositiveInfinity(value) Then Return Single.PositiveInfinity
            If Single.IsNegativeInfinity(value) Then Return 0.0F
            Return value
        End Function
    End Class

    Public NotInheritable Class DRAVOLIOLayoutArrangeContext
        Public ReadOnly Property BoundsLogical As SKRect
        Public ReadOnly Property ThemeContext As ThemeContext
        Public ReadOnly Property Diagnostics As DRAVOLIOLayoutDiagnosticBag

        Public Sub New(
            boundsLogical As SKRect,
            Optional themeContext As ThemeContext = Nothing,
            Optional diagnostics As DRAVOLIOLayoutDiagnosticBag = Nothing,
            Optional scrollOffsetResolver As Func(Of String, Single) = Nothing
        )
            Me.BoundsLogical = SafeRect(boundsLogical)
            Me.ThemeContext = themeContext
            Me.Diagnostics = If(diagnostics, New DRAVOLIOLayoutDiagnosticBag())
            Me._scrollOffsetResolver = scrollOffsetResolver
        End Sub


        ''' <summary>
        ''' Rejects NaN edges and inverted rectangles by returning Empty, but lets infinite edges
        ''' through, so downstream arithmetic must still cope with them.
        ''' </summary>
        Private Shared Function SafeRect(rect As SKRect) As SKRect
            If rect.IsEmpty Then Return SKRect.Empty

            If Single.IsNaN(rect.Left) OrElse
               Single.IsNaN(rect.Top) OrElse
               Single.IsNaN(rect.Right) OrElse
               Single.IsNaN(rect.Bottom) Then

                Return SKRect.Empty
            End If

            If rect.Width < 0.0F OrElse rect.Height < 0.0F Then
                Return SKRect.Empty
            End If

            Return rect
        End Function

        Private ReadOnly _scrollOffsetResolver As Func(Of String, Single)

        ''' <summary>
        ''' Degrades to 0 in every failure case: no resolver, a NaN, infinite or negative answer, or
        ''' an exception. Only the exception path leaves a diagnostic trace, so an out-of-range
        ''' answer silently resets the scroll to the top.
        ''' </summary>
        Friend Function ResolveScrollOffset(scrollKey As String) As Single
            If Me._scrollOffsetResolver Is Nothing Then
                Return 0.0F
            End If

            Try
                Dim offset As Single = Me._scrollOffsetResolver(scrollKey)

                If Single.IsNaN(offset) OrElse Single.IsInfinity(offset) OrElse offset < 0.0F Then
                    Return 0.0F
                End If

                Return offset

            Catch ex As Exception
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

        ''' <summary>
        ''' Child contexts share the same diagnostics bag and resolver, so warnings from nested
        ''' arranges accumulate in the root's bag. The new bounds are sanitized again by the
        ''' constructor.
        ''' </summary>
        Friend Function WithBoundsLogical(boundsLogical As SKRect) As DRAVOLIOLayoutArrangeContext
            Return New DRAVOLIOLayoutArrangeContext(
        boundsLogical,
        Me.ThemeContext,
        Me.Diagnostics,
        Me._scrollOffsetResolver
    )
        End Function
    End Class

    ''' <summary>
    ''' Exactly one of Control and Node is set, because the constructor is private and each factory
    ''' supplies only one. Missing policies default to Auto and a Nothing key becomes an empty
    ''' string.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOLayoutItem
        Public ReadOnly Property Control As ControlsBase
        Public ReadOnly Property Node As IMASLayoutNode
        Public ReadOnly Property WidthPolicy As DRAVOLIOSizePolicy
        Public ReadOnly Property HeightPolicy As DRAVOLIOSizePolicy
        Public ReadOnly Property Alignment As DRAVOLIOLayoutAlignment
        Public ReadOnly Property VisibilityPolicy As DRAVOLIOLayoutVisibilityPolicy
        Public ReadOnly Property Margin As DRAVOLIOLayoutThickness
        Public ReadOnly Property Dock As DRAVOLIOLayoutDock
        Public ReadOnly Property Key As String

        Private Sub New(
            control As ControlsBase,
            node As IMASLayoutNode,
            widthPolicy As DRAVOLIOSizePolicy,
            heightPolicy As DRAVOLIOSizePolicy,
            alignment As DRAVOLIOLayoutAlignment,
            visibilityPolicy As DRAVOLIOLayoutVisibilityPolicy,
            margin As DRAVOLIOLayoutThickness,
            dock As DRAVOLIOLayoutDock,
            key As String
        )
            Me.Control = control
            Me.Node = node
            Me.WidthPolicy = If(widthPolicy, DRAVOLIOSizePolicy.Auto())
            Me.HeightPolicy = If(heightPolicy, DRAVOLIOSizePolicy.Auto())
            Me.Alignment = alignment
            Me.VisibilityPolicy = visibilityPolicy
            Me.Margin = margin
            Me.Dock = dock
            Me.Key = If(key, "")
        End Sub

        Public Shared Function FromControl(
            control As ControlsBase,
            Optional width As DRAVOLIOSizePolicy = Nothing,
            Optional height As DRAVOLIOSizePolicy = Nothing,
            Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
            Optional visibility As DRAVOLIOLayoutVisibilityPolicy = DRAVOLIOLayoutVisibilityPolicy.HiddenDoesNotTakeSpace,
            Optional margin As DRAVOLIOLayoutThickness = Nothing,
            Optional dock As DRAVOLIOLayoutDock = DRAVOLIOLayoutDock.Center,
            Optional key As String = "") As DRAVOLIOLayoutItem

            If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
            Return New DRAVOLIOLayoutItem(control, Nothing, width, height, alignment, visibility, margin, dock, key)
        End Function

        Public Shared Function FromNode(
            node As IMASLayoutNode,
            Optional width As DRAVOLIOSizePolicy = Nothing,
            Optional height As DRAVOLIOSizePolicy = Nothing,
            Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
            Optional visibility As DRAVOLIOLayoutVisibilityPolicy = DRAVOLIOLayoutVisibilityPolicy.HiddenDoesNotTakeSpace,
            Optional margin As DRAVOLIOLayoutThickness = Nothing,
            Optional dock As DRAVOLIOLayoutDock = DRAVOLIOLayoutDock.Center,
            Optional key As String = "") As DRAVOLIOLayoutItem

            If node Is Nothing Then Throw New ArgumentNullException(NameOf(node))
            Return New DRAVOLIOLayoutItem(Nothing, node, width, height, alignment, visibility, margin, dock, key)
        End Function

        ''' <summary>
        ''' ReserveSpaceWhenHidden always counts as visible. A node item has no Visible flag to
        ''' consult, so it also counts as visible. Only a control item under the default policy
        ''' drops out of layout when hidden.
        ''' </summary>
        Friend ReadOnly Property IsVisibleForLayout As Boolean
            Get
                If VisibilityPolicy = DRAVOLIOLayoutVisibilityPolicy.ReserveSpaceWhenHidden Then Return True
                If Control Is Nothing Then Return True
                Return Control.Visible
            End Get
        End Property
    End Class

End Namespace
