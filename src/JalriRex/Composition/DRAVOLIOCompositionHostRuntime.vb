' Builds a composition layout and pushes it onto a Skia root host. The layout is either a fixed
' node or a factory that is called again on every rebuild. Each apply measures the node tree
' against the root host's logical viewport, then arranges it with offsets from the shared
' DRAVOLIOCompositionScrollState, and finally hands the placements to a DRAVOLIOLayoutApplier.
' Every outcome, including success, null layout, a thrown exception or a call after dispose, ends
' in SetLastResult, which stores a diagnostics snapshot and raises Applied. Pointer input goes to
' the scroll state under this instance's key prefix, and the layout is rebuilt whenever the scroll
' state accepts the input. The three facades all wrap this one instance.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports SkiaSharp
Imports JalriRex.Host
Imports JalriRex.Theming
Imports JalriRex.Diagnostics

Namespace JalriRex.Composition
Friend NotInheritable Class DRAVOLIOCompositionHostRuntime
    Implements IDisposable

    Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
    Private ReadOnly _applier As DRAVOLIOLayoutApplier
    Private ReadOnly _layout As DRAVOLIOHostLayoutFacade
    Private ReadOnly _page As DRAVOLIOHostPageFacade
    Private ReadOnly _screen As DRAVOLIOHostScreenFacade
    ''' <summary>
    ''' Passed as the owner key to every DRAVOLIOCompositionScrollState call, so this host's scroll
    ''' entries are addressed apart from those of other hosts.
    ''' </summary>
    Private ReadOnly _scrollKeyPrefix As String
    ''' <summary>
    ''' Nothing means there is no current layout, and RebuildCurrent then returns True without
    ''' applying anything.
    ''' </summary>
    Private _layoutFactory As Func(Of IMASLayoutNode)
    ''' <summary>
    ''' Starts as an empty array, and SetLastResult always replaces it with a non-null array, so
    ''' LastDiagnostics never returns Nothing.
    ''' </summary>
    Private _lastDiagnostics As DRAVOLIOLayoutDiagnostic() = {}
    Private _lastApplySucceeded As Boolean = True
    Private _disposed As Boolean

    Public Event Applied As EventHandler(Of DRAVOLIOCompositionAppliedEventArgs)

    Public Sub New(ByVal rootHost As DRAVOLIOSkiaRootHost)
        If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
        _rootHost = rootHost
        ' Derived from this object's hash code with invariant digits, so a hash of 12345 gives
        ' "Host.12345.".
        _scrollKeyPrefix = "Host." & GetHashCode().ToString(CultureInfo.InvariantCulture) & "."
        _applier = New DRAVOLIOLayoutApplier()
        _layout = New DRAVOLIOHostLayoutFacade(Me)
        _page = New DRAVOLIOHostPageFacade(Me)
        _screen = New DRAVOLIOHostScreenFacade(Me)
    End Sub

    Public ReadOnly Property Layout As DRAVOLIOHostLayoutFacade
        Get
            Return _layout
        End Get
    End Property

    Public ReadOnly Property Page As DRAVOLIOHostPageFacade
        Get
            Return _page
        End Get
    End Property

    Public ReadOnly Property Screen As DRAVOLIOHostScreenFacade
        Get
            Return _screen
        End Get
    End Property

    Public ReadOnly Property LastDiagnostics As DRAVOLIOLayoutDiagnostic()
        Get
            ' Returns a copy so that callers cannot change the stored array. The diagnostic
            ' objects in it are immutable.
            Return CType(_lastDiagnostics.Clone(), DRAVOLIOLayoutDiagnostic())
        End Get
    End Property

    Public ReadOnly Property LastApplySucceeded As Boolean
        Get
            Return _lastApplySucceeded
        End Get
    End Property

    Friend ReadOnly Property ScrollKeyPrefix As String
        Get
            Return _scrollKeyPrefix
        End Get
    End Property

    ''' <summary>
    ''' Trims the key and turns a Nothing or blank key into "Page.Form" before adding the prefix, so
    ''' " List " becomes "Host.12345.List" with the prefix above.
    ''' </summary>
    Friend Function BuildScrollKey(ByVal scrollKey As String) As String
        Dim key As String = If(scrollKey, String.Empty).Trim()
        If key.Length = 0 Then key = "Page.Form"
        Return _scrollKeyPrefix & key
    End Function

    Public ReadOnly Property HasLayoutFactory As Boolean
        Get
            Return _layoutFactory IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Passing Nothing drops the factory and then goes through Apply, which records a NullLayout
    ''' error and returns False. This differs from SetLayoutFactory(Nothing), which calls Clear.
    ''' </summary>
    Public Function SetLayout(ByVal layout As IMASLayoutNode) As Boolean
        If layout Is Nothing Then
            _layoutFactory = Nothing
            Return Apply(Nothing)
        End If

        ' The lambda returns the same node instance each time, so every rebuild measures and
        ' arranges that node again.
        _layoutFactory = Function() layout
        Return RebuildCurrent()
    End Function

    Public Function SetLayoutFactory(ByVal factory As Func(Of IMASLayoutNode), Optional ByVal applyImmediately As Boolean = True) As Boolean
        _layoutFactory = factory
        If factory Is Nothing Then
            Return Clear()
        End If
        ' In the deferred case nothing is applied, no result is recorded and Applied is not
        ' raised.
        If Not applyImmediately Then
            Return True
        End If
        Return RebuildCurrent()
    End Function

    ''' <summary>
    ''' Returns False after dispose and True when there is no factory, and neither case raises
    ''' Applied. A factory that throws is recorded as a LayoutFactoryException error.
    ''' </summary>
    Public Function RebuildCurrent() As Boolean
        If _disposed Then Return False
        If _layoutFactory Is Nothing Then Return True

        Dim layoutNode As IMASLayoutNode = Nothing
        Dim diagnostics As New DRAVOLIOLayoutDiagnosticBag()

        Try
            layoutNode = _layoutFactory.Invoke()
        Catch ex As Exception
            diagnostics.AddError(
                "DRAVOLIOComposition.LayoutFactoryException",
                "The Composition layout factory threw an exception.",
                ex.GetType().Name & ": " & ex.Message)
            SetLastResult(False, diagnostics)
            Return False
        End Try

        Return Apply(layoutNode)
    End Function

    ''' <summary>
    ''' Leaves _layoutFactory unchanged, so the next RebuildCurrent replaces this layout with the
    ''' factory's output.
    ''' </summary>
    Public Function Apply(ByVal layout As IMASLayoutNode) As Boolean
        Dim diagnostics As New DRAVOLIOLayoutDiagnosticBag()
        Return ApplyInternal(layout, diagnostics)
    End Function

    ''' <summary>
    ''' Drops the factory, removes this owner's scroll state and applies an empty arrange result to
    ''' the host. The result is recorded and Applied is raised, the same as for a normal apply.
    ''' </summary>
    Public Function Clear() As Boolean
        If _disposed Then Return False

        _layoutFactory = Nothing
        Dim diagnostics As New DRAVOLIOLayoutDiagnosticBag()
        Try
            _rootHost.EnsureThemeContextForComposition()
            Dim target As DRAVOLIOLayoutApplyTarget = DRAVOLIOLayoutApplyTarget.FromRootHost(_rootHost, 0.0F)
            Dim emptyArrange As New DRAVOLIOLayoutArrangeResult()
            DRAVOLIOCompositionScrollState.ClearOwner(_scrollKeyPrefix)
            Dim ok As Boolean = _applier.Apply(target, emptyArrange, diagnostics)
            SetLastResult(ok, diagnostics)
            Return ok
        Catch ex As Exception
            diagnostics.AddError(
                "DRAVOLIOComposition.ClearException",
                "Composition clear failed.",
                ex.GetType().Name & ": " & ex.Message)
            SetLastResult(False, diagnostics)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The order of steps matters: the theme context is made ready before the target is read,
    ''' Measure runs before Arrange, and scroll requests are applied before the placements are
    ''' handed to the applier.
    ''' </summary>
    Private Function ApplyInternal(ByVal layoutNode As IMASLayoutNode,
                                   ByVal diagnostics As DRAVOLIOLayoutDiagnosticBag) As Boolean
        If _disposed Then
            diagnostics.AddError("DRAVOLIOComposition.ApplyAfterDispose", "Composition apply was called after dispose.", "")
            SetLastResult(False, diagnostics)
            Return False
        End If

        If layoutNode Is Nothing Then
            diagnostics.AddError("DRAVOLIOComposition.NullLayout", "Composition apply failed because the layout node is Nothing.", "")
            SetLastResult(False, diagnostics)
            Return False
        End If

        Try
            _rootHost.EnsureThemeContextForComposition()
            Dim target As DRAVOLIOLayoutApplyTarget = DRAVOLIOLayoutApplyTarget.FromRootHost(_rootHost, 0.0F)
            Dim measureContext As New DRAVOLIOLayoutMeasureContext(
                New SKSize(target.ViewportLogical.Width, target.ViewportLogical.Height),
                target.ThemeContext,
                diagnostics)

            ' Validation errors that nodes add to the bag during measuring, such as
            ' InvalidSpacing, make the apply report failure below even though the placements are
            ' still applied.
            layoutNode.Measure(measureContext)

            Dim arrangeContext As New DRAVOLIOLayoutArrangeContext(
                target.ViewportLogical,
                target.ThemeContext,
                diagnostics,
                AddressOf DRAVOLIOCompositionScrollState.GetOffset)
            Dim arrange As DRAVOLIOLayoutArrangeResult = layoutNode.Arrange(arrangeContext)
            ' When ApplyRequests returns True, the tree is arranged once more so the placements
            ' use the updated offsets. The second call's return value is ignored, so there are at
            ' most two arrange passes per apply.
            If DRAVOLIOCompositionScrollState.ApplyRequests(arrange?.ScrollRequests, _scrollKeyPrefix, target.ThemeContext) Then
                arrange = layoutNode.Arrange(arrangeContext)
                DRAVOLIOCompositionScrollState.ApplyRequests(arrange?.ScrollRequests, _scrollKeyPrefix, target.ThemeContext)
            End If
            Dim applyOk As Boolean = _applier.Apply(target, arrange, diagnostics)

            ' Success needs both the applier's result and an error-free diagnostics bag. Warnings
            ' do not count as errors.
            Dim succeeded As Boolean = applyOk AndAlso Not diagnostics.HasErrors
            SetLastResult(succeeded, diagnostics)
            Return _lastApplySucceeded
        Catch ex As Exception
            diagnostics.AddError(
                "DRAVOLIOComposition.ApplyException",
                "Composition apply failed with an exception.",
                ex.GetType().Name & ": " & ex.Message)
            SetLastResult(False, diagnostics)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Raises Applied synchronously. If a handler throws during the success path of ApplyInternal,
    ''' that Try catches it and records ApplyException, which raises Applied a second time.
    ''' </summary>
    Private Sub SetLastResult(ByVal succeeded As Boolean,
                              ByVal diagnostics As DRAVOLIOLayoutDiagnosticBag)
        _lastApplySucceeded = succeeded
        _lastDiagnostics = If(diagnostics, New DRAVOLIOLayoutDiagnosticBag()).ToArray()
        RaiseEvent Applied(Me, New DRAVOLIOCompositionAppliedEventArgs(_lastApplySucceeded, LastDiagnostics))
    End Sub

    ''' <summary>
    ''' Returns True when the scroll state handled the wheel. The rebuild's own result does not
    ''' change the return value.
    ''' </summary>
    Friend Function RoutePointerWheel(ByVal pointLogical As SKPoint, ByVal delta As Integer) As Boolean
        If _disposed Then Return False
        If Not DRAVOLIOCompositionScrollState.TryWheelAt(_scrollKeyPrefix, pointLogical, delta) Then Return False
        RebuildCurrent()
        Return True
    End Function

    ''' <summary>
    ''' Same pattern as the wheel: the layout is rebuilt only when the scroll state accepts the
    ''' press.
    ''' </summary>
    Friend Function RoutePointerDown(ByVal pointLogical As SKPoint) As Boolean
        If _disposed Then Return False
        If Not DRAVOLIOCompositionScrollState.TryPointerDownAt(_scrollKeyPrefix, pointLogical) Then Return False
        RebuildCurrent()
        Return True
    End Function

    Friend Function RoutePointerMove(ByVal pointLogical As SKPoint) As Boolean
        If _disposed Then Return False
        If Not DRAVOLIOCompositionScrollState.TryPointerMoveAt(_scrollKeyPrefix, pointLogical) Then Return False
        RebuildCurrent()
        Return True
    End Function

    Friend Function RoutePointerUp(ByVal pointLogical As SKPoint) As Boolean
        If _disposed Then Return False
        If Not DRAVOLIOCompositionScrollState.TryPointerUpAt(_scrollKeyPrefix, pointLogical) Then Return False
        RebuildCurrent()
        Return True
    End Function


    ''' <summary>
    ''' Needs no point, because only this owner's pointer state is reset.
    ''' </summary>
    Friend Function RoutePointerLeave() As Boolean
        If _disposed Then Return False
        If Not DRAVOLIOCompositionScrollState.PointerLeave(_scrollKeyPrefix) Then Return False
        RebuildCurrent()
        Return True
    End Function

    ''' <summary>
    ''' Draws only this owner's indicators, and draws nothing once disposed.
    ''' </summary>
    Friend Sub RenderScrollIndicators(ByVal canvas As SKCanvas, ByVal ctx As ThemeContext)
        If _disposed Then Return
        DRAVOLIOCompositionScrollState.RenderIndicators(_scrollKeyPrefix, canvas, ctx)
    End Sub

    ''' <summary>
    ''' Clear must run before _disposed is set, because Clear returns False at once after dispose.
    ''' Each later step swallows its own exceptions, so the steps after it still run.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return

        Try
            Clear()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose))
        End Try

        _disposed = True

        Try
            ' Runs again in case Clear failed before reaching its own ClearOwner call.
            DRAVOLIOCompositionScrollState.ClearOwner(_scrollKeyPrefix)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose))
        End Try

        Try
            _applier.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose))
        End Try
    End Sub

End Class
End Namespace
