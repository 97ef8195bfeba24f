' Opens one drop-down menu at a time as a popup float through a float runtime, keeping the current
' handle, content and an open flag as shared state. Show builds or accepts a menu model, checks
' the anchor, theme context and viewport, closes any earlier popup, then submits a request whose
' OnClosed callback clears that state and raises Closed only for its own handle. Close clears
' local state before asking the runtime to close, so the runtime's callback finds nothing left to
' reset. Context and viewport are read through delegates on each call, never cached.
Option Strict On
Option Explicit On
Imports ZenleNor.Diagnostics
Imports System
Imports SkiaSharp
Imports ZenleNor.FloatRuntime
Imports ZenleNor.Performance
Imports ZenleNor.Theming

Namespace ZenleNor.Components.DropDownMenu

Friend NotInheritable Class DropDownMenuPopupService

    Private Const DefaultOwnerKey As String = "DRAVOLIO.DropDownMenu.PopupService"

    Private ReadOnly _runtime As DRAVOLIOFloatRuntime
    Private ReadOnly _getContext As Func(Of JalriRexContext)
    Private ReadOnly _getViewportBoundsPx As Func(Of SKRect)
    Private ReadOnly _ownerKey As String
    Private ReadOnly _floatKey As String

    ''' <summary>
    ''' These three fields change together: set in Show, cleared by Close, by a failed show, or by
    ''' the OnClosed callback of the popup that owns them.
    ''' </summary>
    Private _handle As DRAVOLIOFloatHandle
    Private _content As DropDownMenuFloatContent
    Private _isOpen As Boolean

    Friend Sub New(runtime As DRAVOLIOFloatRuntime,
                   getContext As Func(Of JalriRexContext),
                   getViewportBoundsPx As Func(Of SKRect),
                   Optional ownerKey As String = Nothing,
                   Optional floatKey As String = Nothing)

        If runtime Is Nothing Then Throw New ArgumentNullException(NameOf(runtime))
        If getContext Is Nothing Then Throw New ArgumentNullException(NameOf(getContext))
        If getViewportBoundsPx Is Nothing Then Throw New ArgumentNullException(NameOf(getViewportBoundsPx))

        _runtime = runtime
        _getContext = getContext
        _getViewportBoundsPx = getViewportBoundsPx
        _ownerKey = NormalizeOwnerKey(ownerKey)
        _floatKey = NormalizeFloatKey(floatKey)

    End Sub

    Friend Event Closed As EventHandler

    ''' <summary>
    ''' Checks the local flag and handle first, then the runtime's own view, so a popup the runtime
    ''' already dismissed reads as closed; a runtime exception also reads as closed.
    ''' </summary>
    Friend ReadOnly Property IsOpen As Boolean
        Get
            If Not _isOpen Then Return False
            If _handle Is Nothing Then Return False

            Try

                Return _runtime.IsOpen(_handle)

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(
                    ex,
                    "DropDownMenuPopupService.IsOpen.RuntimeState",
                    NameOf(IsOpen)
                )

                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Uses local state only, without asking the runtime, which decides whether Show and
    ''' SetViewportBounds must call Close.
    ''' </summary>
    Friend ReadOnly Property HasActivePopupVisual As Boolean
        Get
            Return _isOpen AndAlso _handle IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Runs configure on a new builder, builds the model and a command executor with the optional
    ''' fallback, then hands off to the model overload, which may return without showing anything.
    ''' </summary>
    Friend Sub Show(anchorRectPx As SKRect,
                    configure As Action(Of DRAVOLIODropDownMenuBuilder),
                    Optional fallbackCommand As Action(Of String) = Nothing,
                    Optional presentation As DRAVOLIOFloatPresentation = Nothing)

        If configure Is Nothing Then Throw New ArgumentNullException(NameOf(configure))

        Dim builder As New DRAVOLIODropDownMenuBuilder()
        configure(builder)

        Dim model As DRAVOLIODropDownMenuModel = builder.Build()

        Show(anchorRectPx, model, builder.CreateCommandExecutor(fallbackCommand), presentation)

    End Sub

    Friend Sub Show(anchorRectPx As SKRect,
                    model As DRAVOLIODropDownMenuModel,
                    executeCommand As Action(Of String),
                    Optional presentation As DRAVOLIOFloatPresentation = Nothing)

        If model Is Nothing Then Throw New ArgumentNullException(NameOf(model))
        If executeCommand Is Nothing Then Throw New ArgumentNullException(NameOf(executeCommand))
        ' An empty model returns before the performance event is recorded; the invalid-input exits
        ' below happen after it.
        If model.IsEmpty Then Exit Sub

        DRAVOLIOPerformanceSystem.RecordConsumerStateRefresh(
            DRAVOLIOPerformanceConsumerKind.DropDownMenu,
            "DropDownMenuPopupService.ShowModel"
        )

        ' The anchor must be more than one pixel in both directions, so a 1 x 20 rect is rejected
        ' because its width of 1.0 fails the <= test.
        If anchorRectPx.IsEmpty OrElse anchorRectPx.Width <= 1.0F OrElse anchorRectPx.Height <= 1.0F Then
            Exit Sub
        End If

        ' Failing to get a context exits without touching state, so any popup already open stays
        ' open.
        Dim ctx As JalriRexContext = Nothing
        Try
            ctx = _getContext()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRecoverable(
                ex,
                "DropDownMenuPopupService.Show.ResolveThemeContext",
                NameOf(Show)
            )
            Exit Sub
        End Try

        If ctx Is Nothing Then Exit Sub

        Dim viewportBoundsPx As SKRect
        Try
            viewportBoundsPx = _getViewportBoundsPx()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRecoverable(
                ex,
                "DropDownMenuPopupService.Show.ResolveViewportBounds",
                NameOf(Show)
            )
            Exit Sub
        End Try

        If viewportBoundsPx.IsEmpty OrElse
           viewportBoundsPx.Width <= 1.0F OrElse
           viewportBoundsPx.Height <= 1.0F Then

            Exit Sub
        End If

        ' The earlier popup is closed here as well as through the CloseSameOwnerThenShow policy,
        ' so the local fields are cleared before the new content is stored.
        If HasActivePopupVisual Then
            Close()
        End If

        Dim content As New DropDownMenuFloatContent(
            ctx,
            model,
            anchorRectPx,
            executeCommand,
            _getContext
        )

        ' Declared before the request so the OnClosed lambda captures this variable; it gets its
        ' value only when _runtime.Show returns, so a callback that fires earlier sees Nothing and
        ' matches no handle.
        Dim handle As DRAVOLIOFloatHandle = Nothing

        Dim request As New DRAVOLIOFloatRequest() With {
            .FloatKey = _floatKey,
            .OwnerKey = _ownerKey,
            .Content = content,
            .RequestedSlot = DRAVOLIOFloatSlot.Popup,
            .RequestedScope = DRAVOLIOFloatScope.Owner,
            .RequestedLayer = DRAVOLIOFloatLayerLevel.Interactive,
            .RequestedPresentation = If(presentation, CreateMenuPresentation(_floatKey)),
            .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
            .AnchorRectPx = anchorRectPx,
            .AvailableBoundsPx = viewportBoundsPx,
            .InitialBoundsPx = viewportBoundsPx,
            .OnClosed = Sub(args As DRAVOLIOFloatClosedEventArgs)
                            ' Clears _content only if it still refers to this show's content, so a
                            ' late callback from an older popup cannot clear a newer one.
                            If ReferenceEquals(_content, content) Then
                                _content = Nothing
                            End If

                            Dim shouldRaise As Boolean = False

                            ' With arguments, only a matching Id and Generation raises Closed;
                            ' without them, Closed is raised when no handle is stored or the
                            ' stored handle is this one.
                            If args IsNot Nothing Then
                                shouldRaise = IsSameHandle(args.Handle, handle)
                            Else

                                shouldRaise = _handle Is Nothing OrElse
                                              IsSameHandle(_handle, handle)
                            End If

                            If shouldRaise Then
                                ' Local state is reset only if it still belongs to this popup, but
                                ' Closed is raised even when a newer handle has since been stored.
                                If _handle Is Nothing OrElse IsSameHandle(_handle, handle) Then
                                    _handle = Nothing
                                    _isOpen = False
                                End If

                                RaiseClosedSafe()
                            End If
                        End Sub
        }

        ' Bounds go to the runtime before the request is shown; the open flag and content are set
        ' before the runtime call.
        Try
            _runtime.SetAvailableBoundsPx(viewportBoundsPx)
            _content = content
            _isOpen = True

            handle = _runtime.Show(request)
            _handle = handle

            ' A null handle means the runtime showed nothing, so the flag and content set above
            ' are undone.
            If _handle Is Nothing Then
                _content = Nothing
                _isOpen = False
            End If

        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRecoverable(
                ex,
                "DropDownMenuPopupService.Show.RuntimeShow",
                NameOf(Show)
            )

            ' State is reset before rethrowing; this is the one runtime failure here that reaches
            ' the caller.
            _content = Nothing
            _handle = Nothing
            _isOpen = False

            Throw

        End Try

    End Sub


    ''' <summary>
    ''' Exceptions from Closed handlers are swallowed as diagnostic-only, so they never break the
    ''' close path that raised them.
    ''' </summary>
    Private Sub RaiseClosedSafe()

        Try

            RaiseEvent Closed(Me, EventArgs.Empty)

        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                "DropDownMenuPopupService.Closed",
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                NameOf(RaiseClosedSafe)
            )
        End Try

    End Sub

    ''' <summary>
    ''' Fields are cleared before the runtime call, so the callback from _runtime.Close sees _handle
    ''' as Nothing and only the handle in its arguments decides whether Closed is raised. Calling it
    ''' with nothing open just records the performance event.
    ''' </summary>
    Friend Sub Close()
        DRAVOLIOPerformanceSystem.RecordConsumerStateRefresh(
            DRAVOLIOPerformanceConsumerKind.DropDownMenu,
            "DropDownMenuPopupService.Close"
        )

        Dim handle As DRAVOLIOFloatHandle = _handle
        _content = Nothing
        _handle = Nothing
        _isOpen = False

        If handle Is Nothing Then Exit Sub

        Try
            _runtime.Close(handle, DRAVOLIOFloatCloseReason.Programmatic)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRecoverable(
                ex,
                "DropDownMenuPopupService.Close.RuntimeClose",
                NameOf(Close)
            )
        End Try
    End Sub

    ''' <summary>
    ''' Pushes the current viewport to the runtime; when the viewport cannot be read or is one pixel
    ''' or less in either direction, an open popup is closed.
    ''' </summary>
    Friend Sub SetViewportBounds()

        Dim bounds As SKRect
        Try
            bounds = _getViewportBoundsPx()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRecoverable(
                ex,
                "DropDownMenuPopupService.SetViewportBounds.ResolveViewport",
                NameOf(SetViewportBounds)
            )

            If HasActivePopupVisual Then
                Close()
            End If

            Exit Sub
        End Try

        If bounds.IsEmpty OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
            If HasActivePopupVisual Then
                Close()
            End If
            Exit Sub
        End If

        Try
            _runtime.SetAvailableBoundsPx(bounds)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRecoverable(
                ex,
                "DropDownMenuPopupService.SetViewportBounds.ApplyRuntimeBounds",
                NameOf(SetViewportBounds)
            )
        End Try
    End Sub

    ''' <summary>
    ''' Used only when Show gets no presentation, looking up a profile by the normalized float key.
    ''' </summary>
    Private Shared Function CreateMenuPresentation(floatKey As String) As DRAVOLIOFloatPresentation
        Return DRAVOLIOFloatPresentationProfiles.ForKey(floatKey)
    End Function

    ''' <summary>
    ''' Compares both Id and Generation, and a null on either side is never equal, so two nulls
    ''' compare False.
    ''' </summary>
    Private Shared Function IsSameHandle(left As DRAVOLIOFloatHandle, right As DRAVOLIOFloatHandle) As Boolean
        If left Is Nothing OrElse right Is Nothing Then
            Return False
        End If

        Return left.Id = right.Id AndAlso left.Generation = right.Generation
    End Function

    ''' <summary>
    ''' Null, empty or whitespace-only keys become DefaultOwnerKey; other keys are trimmed, so "
    ''' menuA " becomes "menuA".
    ''' </summary>
    Private Shared Function NormalizeOwnerKey(ownerKey As String) As String
        Dim value As String = If(ownerKey, String.Empty).Trim()

        If value.Length = 0 Then
            Return DefaultOwnerKey
        End If

        Return value
    End Function

    ''' <summary>
    ''' Follows the same trimming rule as NormalizeOwnerKey but falls back to its own fixed float
    ''' key.
    ''' </summary>
    Private Shared Function NormalizeFloatKey(floatKey As String) As String
        Dim value As String = If(floatKey, String.Empty).Trim()

        If value.Length = 0 Then
            Return "DRAVOLIO.DropDownMenu"
        End If

        Return value
    End Function

End Class

End Namespace
