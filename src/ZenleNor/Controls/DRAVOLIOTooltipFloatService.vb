' Shows one tooltip float on the root host, creating the tooltip content on first show and opening
' or reusing a float handle before each show. Show and pointer calls are dropped when the service
' or root host is disposed, or when a coordinate is NaN or infinite. Pointer updates and the soft
' hide only act on existing content. The immediate hide and clear also close the float, so the
' next show opens a new one. The stored handle is cleared only when it still names the float being
' closed, matched on Id and Generation.
Option Strict On
Option Explicit On

Imports ZenleNor.Diagnostics
Imports ZenleNor.FloatRuntime
Imports ZenleNor.Host
Imports ZenleNor.Rendering

Namespace ZenleNor.Controls
Friend NotInheritable Class DRAVOLIOTooltipFloatService
    Implements IDisposable

    ''' <summary>
    ''' Fallback owner key, used when the constructor receives Nothing, an empty string or only
    ''' whitespace.
    ''' </summary>
    Private Const DefaultOwnerKey As String = "DRAVOLIO.RootHost.Tooltip"

    Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
    Private ReadOnly _ownerKey As String
    Private _content As DRAVOLIOTooltipFloatContent
    Private _handle As DRAVOLIOFloatHandle
    Private _disposed As Boolean
    ''' <summary>
    ''' Kept even before any content exists, so EnsureContent can apply it to content created later.
    ''' </summary>
    Private _surfaceMaterialKey As String = "auto"

    Friend Sub New(rootHost As DRAVOLIOSkiaRootHost, Optional ownerKey As String = DefaultOwnerKey)
        If rootHost Is Nothing Then
            Throw New ArgumentNullException(NameOf(rootHost))
        End If

        _rootHost = rootHost
        _ownerKey = If(String.IsNullOrWhiteSpace(ownerKey), DefaultOwnerKey, ownerKey)
    End Sub

    Friend Property SurfaceMaterial As String
        Get
            Return _surfaceMaterialKey
        End Get
        Set(value As String)
            Dim normalized As String = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
            ' Keys that are equal after normalization, ignoring case, return early with no
            ' repaint. Otherwise the new key reaches the content only if the content already
            ' exists.
            If String.Equals(_surfaceMaterialKey, normalized, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If

            _surfaceMaterialKey = normalized
            If _content IsNot Nothing Then
                _content.SurfaceMaterial = normalized
            End If

            If _rootHost IsNot Nothing Then
                _rootHost.RequestInvalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Any exception from the runtime check is logged as diagnostic-only and read as closed, so a
    ''' failing check leads EnsureFloatOpen to request a new float.
    ''' </summary>
    Friend ReadOnly Property IsOpen As Boolean
        Get
            If _disposed OrElse
               _rootHost.IsDisposed OrElse
               _handle Is Nothing Then
                Return False
            End If

            Try
                Return _rootHost.FloatRuntimeCore.IsOpen(_handle)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                                                           "DRAVOLIOTooltipFloatService.IsOpen",
                                                           "IsOpen")
                Return False
            End Try
        End Get
    End Property

    Friend Sub ShowAt(clientX As Single, clientY As Single, Optional text As String = Nothing)
        ' Example: ShowAt(Single.NaN, 40) returns here before any content is created or any float
        ' is opened.
        If _disposed OrElse
           _rootHost.IsDisposed OrElse
           Not IsFinite(clientX) OrElse
           Not IsFinite(clientY) Then
            Return
        End If

        EnsureContent()
        ' When no float can be opened, the content is left untouched and nothing is shown.
        If Not EnsureFloatOpen() Then
            Return
        End If

        _content.ShowAt(clientX, clientY, text)
        _rootHost.RequestInvalidate()
    End Sub

    Friend Sub ShowForRect(hoverRectClientPx As SkiaSharp.SKRect,
                            clientX As Single,
                            clientY As Single,
                            Optional text As String = Nothing)
        If _disposed OrElse
           _rootHost.IsDisposed OrElse
           Not IsFinite(clientX) OrElse
           Not IsFinite(clientY) Then
            Return
        End If

        EnsureContent()
        If Not EnsureFloatOpen() Then
            Return
        End If

        _content.ShowForRect(hoverRectClientPx, clientX, clientY, text)
        _rootHost.RequestInvalidate()
    End Sub

    ''' <summary>
    ''' Never creates content or opens a float, so before the first show it does nothing.
    ''' </summary>
    Friend Sub UpdatePointer(clientX As Single, clientY As Single)
        If _disposed OrElse
           _rootHost.IsDisposed OrElse
           Not IsFinite(clientX) OrElse
           Not IsFinite(clientY) OrElse
           _content Is Nothing Then
            Return
        End If

        _content.UpdatePointer(clientX, clientY)
        _rootHost.RequestInvalidate()
    End Sub

    ''' <summary>
    ''' Leaves the float handle open, so a later show reuses the same float through EnsureFloatOpen.
    ''' </summary>
    Friend Sub HideTooltip()
        If _disposed OrElse
           _rootHost.IsDisposed OrElse
           _content Is Nothing Then
            Return
        End If

        _content.HideTooltip()
        _rootHost.RequestInvalidate()
    End Sub

    Friend Sub HideTooltipImmediate()
        If _disposed OrElse
           _rootHost.IsDisposed OrElse
           _content Is Nothing Then
            Return
        End If

        ' The content hides first and then the float is closed, so the next ShowAt or ShowForRect
        ' opens a new float.
        _content.HideTooltipImmediate()
        CloseCurrentHandle("DRAVOLIOTooltipFloatService.HideTooltipImmediate")
        _rootHost.RequestInvalidate()
    End Sub

    Friend Sub ClearTooltip()
        If _disposed OrElse
           _rootHost.IsDisposed OrElse
           _content Is Nothing Then
            Return
        End If

        _content.ClearTooltip()
        CloseCurrentHandle("DRAVOLIOTooltipFloatService.ClearTooltip")
        _rootHost.RequestInvalidate()
    End Sub

    Private Sub EnsureContent()
        If _content Is Nothing Then
            _content = New DRAVOLIOTooltipFloatContent(
                Sub()
                    _rootHost.RequestInvalidate()
                End Sub)
            _content.SurfaceMaterial = _surfaceMaterialKey
        End If
    End Sub

    Private Function EnsureFloatOpen() As Boolean
        ' A handle that the runtime no longer reports open leads to a new request, just as a
        ' missing handle does.
        If _handle IsNot Nothing AndAlso IsOpen Then
            Return True
        End If

        ' Read once and used for both the available and the initial bounds, so both describe the
        ' same viewport.
        Dim availableBoundsPx As SkiaSharp.SKRect =
            _rootHost.GetSurfaceViewportPx(0.0F)

        ' The OnClosed lambda captures this variable, so it compares against the handle assigned
        ' after ShowEx returns. A close raised before that finds Nothing and leaves _handle alone.
        Dim openedHandle As DRAVOLIOFloatHandle = Nothing

        Dim request As New DRAVOLIOFloatRequest With {
            .FloatKey = "DRAVOLIO.Tooltip",
            .Content = _content,
            .OwnerKey = _ownerKey,
            .RequestedSlot = DRAVOLIOFloatSlot.Tooltip,
            .RequestedScope = DRAVOLIOFloatScope.Owner,
            .RequestedLayer = DRAVOLIOFloatLayerLevel.Passive,
            .RequestedPresentation = DRAVOLIOFloatPresentationProfiles.Tooltip(),
            .ShowPolicy = DRAVOLIOFloatShowPolicy.ReuseIfSameOwner,
            .AvailableBoundsPx = availableBoundsPx,
            .InitialBoundsPx = availableBoundsPx,
            .OnClosed = Sub(args As DRAVOLIOFloatClosedEventArgs)
                            Dim isOwnHandle As Boolean = False
                            If args IsNot Nothing Then
                                isOwnHandle = IsSameHandle(args.Handle, openedHandle)
                            Else
                                isOwnHandle = _handle Is Nothing OrElse IsSameHandle(_handle, openedHandle)
                            End If

                            If isOwnHandle Then
                                ' Example: after a float with Id 7 Generation 1 is replaced by Id
                                ' 7 Generation 2, a late close for Generation 1 fails this check
                                ' and the newer handle stays.
                                If _handle Is Nothing OrElse IsSameHandle(_handle, openedHandle) Then
                                    _handle = Nothing
                                End If
                            End If
                        End Sub
        }

        Dim result As DRAVOLIOFloatShowResult = Nothing
        Try
            result =
                _rootHost.FloatRuntimeCore.ShowEx(request)
        Catch ex As Exception
            ' An exception from ShowEx is logged as diagnostic-only and turned into a False return
            ' with no stored handle.
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                 "DRAVOLIOTooltipFloatService.EnsureFloatOpen.ShowEx",
                                                 DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            _handle = Nothing
            Return False
        End Try

        ' A rejection is logged as a recoverable InvalidOperationException carrying the runtime's
        ' reason, and the caller gets False.
        If result IsNot Nothing AndAlso result.Status = DRAVOLIOFloatShowStatus.Rejected Then
            DRAVOLIOExceptionSilencer.SwallowRecoverable(
                New System.InvalidOperationException("Tooltip Float show rejected: " & result.Reason),
                "DRAVOLIOTooltipFloatService.EnsureFloatOpen.Rejected")
            _handle = Nothing
            Return False
        End If

        openedHandle = If(result Is Nothing, Nothing, result.Handle)
        _handle = openedHandle
        ' A missing result, or a result without a handle, also returns False.
        Return _handle IsNot Nothing
    End Function

    Private Sub CloseCurrentHandle(context As String)
        If _handle Is Nothing Then
            Return
        End If

        ' The local copy lets Finally tell whether _handle still names the closed float. If the
        ' close callback already cleared it, or a new handle replaced it, the field is left as it
        ' is.
        Dim handle As DRAVOLIOFloatHandle = _handle
        Try
            _rootHost.FloatRuntimeCore.Close(handle, DRAVOLIOFloatCloseReason.Programmatic)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                 context,
                                                 DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        Finally
            If IsSameHandle(_handle, handle) Then
                _handle = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Example: 12.5 passes, while Single.NaN, PositiveInfinity and NegativeInfinity all fail.
    ''' </summary>
    Private Shared Function IsFinite(value As Single) As Boolean
        Return Not Single.IsNaN(value) AndAlso
               Not Single.IsInfinity(value)
    End Function

    Private Shared Function IsSameHandle(left As DRAVOLIOFloatHandle,
                                          right As DRAVOLIOFloatHandle) As Boolean
        ' Nothing on either side never matches, even when both sides are Nothing.
        If left Is Nothing OrElse
           right Is Nothing Then
            Return False
        End If

        Return left.Id = right.Id AndAlso
               left.Generation = right.Generation
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then
            Return
        End If

        ' Set before closing, so show calls made during teardown return early.
        _disposed = True

        ' The float is closed before its content is disposed. Each step swallows its own failure,
        ' so the other still runs and both fields are cleared.
        CloseCurrentHandle("DRAVOLIOTooltipFloatService.Dispose.CloseHandle")

        Try
            If _content IsNot Nothing Then
                _content.Dispose()
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                 "DRAVOLIOTooltipFloatService.Dispose.Content",
                                                 DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try

        _handle = Nothing
        _content = Nothing
    End Sub
End Class
End Namespace
