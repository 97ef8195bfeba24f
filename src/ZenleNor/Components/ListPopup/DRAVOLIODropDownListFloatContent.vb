' Holds the state of the drop-down list popup content and the constructor that seeds it. The owner
' supplies the items, initial selection, callbacks and a layout builder. The instance owns its
' painters, scroll adapter and virtualization coordinator, and releases the adapter and painters
' in Dispose. The owner can later replace the selection through SyncSelectedIndexFromOwner, with
' the matching scroll applied at the next render.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports ZenleNor.Rendering
Imports ZenleNor.SkiaScroll
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components.ListPopup

    Partial Friend NotInheritable Class DRAVOLIODropDownListFloatContent

        ' Partial files:
        '   DRAVOLIODropDownListFloatContent.FloatContract.vb
        '   DRAVOLIODropDownListFloatContent.Rendering.vb
        '   DRAVOLIODropDownListFloatContent.Input.vb
        '   DRAVOLIODropDownListFloatContent.Lifecycle.vb
        '   DRAVOLIODropDownListFloatContent.Virtualization.vb
        '   DRAVOLIODropDownListFloatContent.Helpers.vb

        Friend Delegate Function MetricsBuilder(
        contract As ZenleNor.Architecture.DRAVOLIOResolvedComponentContract,
        surfaceW As Integer,
        surfaceH As Integer,
        dpi As Single,
        totalItems As Integer) As ListPopupLayout.Metrics


        Private ReadOnly _contract As ZenleNor.Architecture.DRAVOLIOResolvedComponentContract

        ''' <summary>
        ''' The list is read on every use through ItemCount and GetItemTextSafe, so each render and
        ''' press sees its current count.
        ''' </summary>
        Private ReadOnly _items As IList(Of String)
        Private ReadOnly _onChoose As Action(Of Integer, String)
        Private ReadOnly _onOpened As Action
        Private ReadOnly _onClosed As Action
        Private ReadOnly _layoutBuilder As MetricsBuilder
        Private ReadOnly _contextProvider As Func(Of JalriRexContext)

        Private ReadOnly _fallbackCtx As JalriRexContext
        Private ReadOnly _rowPainter As ListRowPainter
        Private ReadOnly _frameSurface As DRAVOLIOSurfaceFramePainter
        Private _scroll As SkiaScrollAdapter
        Private ReadOnly _shadowPainter As New DRAVOLIOShadowPainter()
        Private ReadOnly _virtualization As New ZenleNor.Virtualization.DRAVOLIOLinearVirtualizationConsumerCoordinator()

        Private _session As ZenleNor.FloatRuntime.IMASFloatSession
        Private _isOverScrollbar As Boolean
        ''' <summary>
        ''' -1 means no row is hovered. _selectedIndex uses the same convention for no selection.
        ''' </summary>
        Private _hoverIndex As Integer = -1
        Private _selectedIndex As Integer
        ''' <summary>
        ''' Empty until the first render, so the pointer routes reject input before then.
        ''' </summary>
        Private _lastBounds As SKRect
        Private _metrics As ListPopupLayout.Metrics
        Private _rowsHost As SKRect = SKRect.Empty
        Private _itemsArea As SKRect = SKRect.Empty
        Private _scrollTrack As SKRect = SKRect.Empty
        Private _disposed As Boolean
        Private _scrollDragging As Boolean
        Private _scrollCtx As JalriRexContext
        ''' <summary>
        ''' NaN marks that no scroll offset is waiting to be applied at the next render.
        ''' </summary>
        Private _pendingScrollOffset As Single = Single.NaN
        Private _pendingEnsureSelectedVisible As Boolean
        Private _lastVirtualizationPlan As ZenleNor.Virtualization.DRAVOLIOVirtualizationRealizationPlan = Nothing
        ''' <summary>
        ''' The revision starts at 1 and _knownItemCount starts at the initial count, so the first
        ''' render does not bump the revision.
        ''' </summary>
        Private _itemCollectionRevision As Integer
        Private _knownItemCount As Integer
        Private _openedRaised As Boolean
        Private _closedRaised As Boolean

        Friend Sub New(
        items As IList(Of String),
        selectedIndex As Integer,
        onChoose As Action(Of Integer, String),
        onOpened As Action,
        onClosed As Action,
        layoutBuilder As MetricsBuilder,
        ctx As JalriRexContext,
        Optional contextProvider As Func(Of JalriRexContext) = Nothing)

            ' The context is required because it becomes the fallback and is used immediately to
            ' build the scroll adapter. The callbacks and the provider may be Nothing, since every
            ' use of them checks for Nothing first.
            If items Is Nothing Then Throw New ArgumentNullException(NameOf(items))
            If layoutBuilder Is Nothing Then Throw New ArgumentNullException(NameOf(layoutBuilder))
            If ctx Is Nothing Then Throw New ArgumentNullException(NameOf(ctx))

            _items = items
            ' _items must be assigned before this call, because NormalizeSelectedIndex reads
            ' ItemCount.
            _selectedIndex = NormalizeSelectedIndex(selectedIndex)
            ' Only a valid selection asks the first render to scroll it into view.
            _pendingEnsureSelectedVisible = (_selectedIndex >= 0)
            _lastVirtualizationPlan = Nothing
            _knownItemCount = Math.Max(0, items.Count)
            _itemCollectionRevision = 1
            _onChoose = onChoose
            _onOpened = onOpened
            _onClosed = onClosed
            _layoutBuilder = layoutBuilder
            _fallbackCtx = ctx
            _contextProvider = contextProvider
            _rowPainter = New ListRowPainter()
            _frameSurface = New DRAVOLIOSurfaceFramePainter()
            ' May produce Nothing. Rendering then retries through EnsureScrollForContext.
            _scroll = CreateScroll(ctx)
            _contract = ZenleNor.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIODropDownListFloatContract))
        End Sub

        ''' <summary>
        ''' Updates the selection without scrolling immediately. Hover is cleared, and the selected
        ''' row is brought into view at the next render.
        ''' </summary>
        Friend Sub SyncSelectedIndexFromOwner(selectedIndex As Integer)
            If _disposed Then Return

            _selectedIndex = NormalizeSelectedIndex(selectedIndex)
            _hoverIndex = -1
            _pendingEnsureSelectedVisible = (_selectedIndex >= 0)
        End Sub


    End Class

End Namespace
