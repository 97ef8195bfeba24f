' Keeps one toast float open on the root host and sends every toast to one content object, created
' on first use. Each show first queues the toast on the content, then makes sure the float exists.
' It reuses the stored handle while the runtime still reports it open, and otherwise requests a
' new float. The close callback clears the stored handle only for the float this service opened,
' so a late close cannot discard a newer handle. Dispose closes the float, disposes the content
' and makes later shows return Rejected.
Option Strict On
Option Explicit On

Imports ZenleNor.Diagnostics
Imports ZenleNor.FloatRuntime
Imports ZenleNor.Host

Namespace ZenleNor.Controls
Friend NotInheritable Class DRAVOLIOToastFloatService
    Implements IDisposable

    Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
    Private _content As DRAVOLIOToastFloatContent
    ''' <summary>
    ''' Handle of the current float, or Nothing when none is open; it is compared by Id and
    ''' Generation, never by reference.
    ''' </summary>
    Private _handle As DRAVOLIOFloatHandle
    Private _disposed As Boolean

    Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
        If rootHost Is Nothing Then
            Throw New ArgumentNullException(NameOf(rootHost))
        End If

        _rootHost = rootHost
    End Sub

    ''' <summary>
    ''' The show result is dropped here. The id comes from the content even when the float could not
    ''' be opened, and it is 0 only after disposal.
    ''' </summary>
    Friend Function Show(options As DRAVOLIOToastOptions) As Integer
        Dim toastId As Integer = 0
        ShowWithSurfaceResult(options, toastId)
        Return toastId
    End Function

    Friend Function ShowWithSurfaceResult(options As DRAVOLIOToastOptions,
                                          ByRef toastId As Integer) As DRAVOLIOFloatShowResult
        ' The disposed check runs before the null check, so a disposed service returns Rejected
        ' with toastId 0 even when options is Nothing.
        If _disposed Then
            toastId = 0
            Return DRAVOLIOFloatShowResult.Rejected("Toast service is disposed.")
        End If

        If options Is Nothing Then
            Throw New ArgumentNullException(NameOf(options))
        End If

        ' The content must exist before EnsureFloatOpen, because the float request passes _content
        ' as its content.
        EnsureContent()
        toastId = _content.ShowToast(options)

        Dim showResult As DRAVOLIOFloatShowResult = EnsureFloatOpen()
        _rootHost.RequestInvalidate()
        Return showResult
    End Function

    Friend Function Info(message As String, Optional title As String = "") As Integer
        Return Show(DRAVOLIOToastOptions.Info(message, title))
    End Function

    Friend Function Success(message As String, Optional title As String = "") As Integer
        Return Show(DRAVOLIOToastOptions.Success(message, title))
    End Function

    Friend Function Warning(message As String, Optional title As String = "") As Integer
        Return Show(DRAVOLIOToastOptions.Warning(message, title))
    End Function

    Friend Function Danger(message As String, Optional title As String = "") As Integer
        Return Show(DRAVOLIOToastOptions.Danger(message, title))
    End Function

    ''' <summary>
    ''' After Dispose, _content is Nothing, so this returns False without a separate disposed check.
    ''' </summary>
    Friend Function Dismiss(toastId As Integer) As Boolean
        If _content Is Nothing Then
            Return False
        End If

        Return _content.Dismiss(toastId)
    End Function

    Friend Sub ClearAll()
        If _content IsNot Nothing Then
            _content.ClearAll()
        End If
    End Sub

    Private Sub EnsureContent()
        If _content Is Nothing Then
            _content = New DRAVOLIOToastFloatContent(
                Sub()
                    _rootHost.RequestInvalidate()
                End Sub)
        End If
    End Sub

    Private Function EnsureFloatOpen() As DRAVOLIOFloatShowResult
        ' Reuse needs both a stored handle and a runtime that still reports it open; a handle the
        ' runtime has closed falls through to a new request.
        If _handle IsNot Nothing AndAlso _rootHost.FloatRuntimeCore.IsOpen(_handle) Then
            Return DRAVOLIOFloatShowResult.Reused(_handle)
        End If

        ' The OnClosed lambda captures this variable, not its value, so it sees the handle
        ' assigned after ShowEx returns. A close raised before that compares against Nothing and
        ' is never treated as its own.
        Dim openedHandle As DRAVOLIOFloatHandle = Nothing

        Dim request As New DRAVOLIOFloatRequest With {
            .FloatKey = "DRAVOLIO.Toast",
            .Content = _content,
            .OwnerKey = "DRAVOLIO.RootHost.Toast",
            .RequestedSlot = DRAVOLIOFloatSlot.System,
            .RequestedScope = DRAVOLIOFloatScope.Owner,
            .RequestedLayer = DRAVOLIOFloatLayerLevel.Passive,
            .RequestedPresentation = DRAVOLIOFloatPresentationProfiles.Toast(),
            .ShowPolicy = DRAVOLIOFloatShowPolicy.ReuseIfSameOwner,
            .AvailableBoundsPx = _rootHost.GetSurfaceViewportPx(0.0F),
            .InitialBoundsPx = _rootHost.GetSurfaceViewportPx(0.0F),
            .OnClosed = Sub(args As DRAVOLIOFloatClosedEventArgs)
                            Dim isOwnHandle As Boolean = False
                            If args IsNot Nothing Then
                                ' Example: a float opens as Id 4 Generation 1 and is reopened as
                                ' Id 4 Generation 2. A late close for Generation 1 fails this
                                ' match because the generations differ, so the newer handle stays
                                ' stored.
                                isOwnHandle = IsSameHandle(args.Handle, openedHandle)
                            Else
                                isOwnHandle = _handle Is Nothing OrElse IsSameHandle(_handle, openedHandle)
                            End If

                            If isOwnHandle Then
                                If _handle Is Nothing OrElse IsSameHandle(_handle, openedHandle) Then
                                    _handle = Nothing
                                End If
                            End If
                        End Sub
        }

        Dim result As DRAVOLIOFloatShowResult = _rootHost.FloatRuntimeCore.ShowEx(request)
        openedHandle = If(result Is Nothing, Nothing, result.Handle)
        _handle = openedHandle
        ' A missing result becomes a Rejected result, so ShowWithSurfaceResult never returns
        ' Nothing.
        Return If(result, DRAVOLIOFloatShowResult.Rejected("Toast Float show returned no result."))
    End Function

    Private Shared Function IsSameHandle(left As DRAVOLIOFloatHandle, right As DRAVOLIOFloatHandle) As Boolean
        If left Is Nothing OrElse right Is Nothing Then
            Return False
        End If

        ' Handles match only when both are present and agree on Id and Generation; Nothing on
        ' either side never matches.
        Return left.Id = right.Id AndAlso left.Generation = right.Generation
    End Function

    Friend ReadOnly Property HasAnyToast As Boolean
        Get
            Return _content IsNot Nothing AndAlso _content.HasAnyToast
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then
            Return
        End If

        ' Set first, so a repeated Dispose or a show made during teardown returns early.
        _disposed = True

        ' Closing the float and disposing the content are guarded separately. A failure in one
        ' still lets the other run, and both fields are cleared at the end.
        Try
            If _handle IsNot Nothing Then
                _rootHost.FloatRuntimeCore.Close(_handle, DRAVOLIOFloatCloseReason.Programmatic)
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                 Nothing,
                                                 DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                 "Dispose")
        End Try

        Try
            If _content IsNot Nothing Then
                _content.Dispose()
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                 Nothing,
                                                 DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                 "Dispose")
        End Try

        _handle = Nothing
        _content = Nothing
    End Sub
End Class
End Namespace
