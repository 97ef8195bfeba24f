' Exposes toast notifications to the application as a thin layer over a toast float service that
' it owns. Each public Show-style call returns only a toast id, while its Friend Ex twin returns
' the id together with the surface show result. Every Ex method funnels into ShowEx, and
' DRAVOLIOToastOptions supplies the presets. After Dispose, the show methods throw
' ObjectDisposedException, whereas Dismiss, ClearAll and HasAnyToast quietly report False or do
' nothing.
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.FloatRuntime

Namespace ZenleNor.Application

    ''' <summary>
    ''' Application-level Toast facade.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowToasts
        Implements IDisposable

        ''' <summary>
        ''' Dispose also disposes this service, so the service's lifetime ends with this facade.
        ''' </summary>
        Private ReadOnly _service As DRAVOLIOToastFloatService
        Private _disposed As Boolean

        Friend Sub New(service As DRAVOLIOToastFloatService)
            If service Is Nothing Then Throw New ArgumentNullException(NameOf(service))
            _service = service
        End Sub

        Public Function Show(options As DRAVOLIOToastOptions) As Integer
            Return ShowEx(options).ToastId
        End Function

        Friend Function ShowEx(options As DRAVOLIOToastOptions) As DRAVOLIOApplicationToastShowResult
            ThrowIfDisposed()

            ' Starts at 0 and is handed to the service along with the options; the returned result
            ' carries whatever value the variable holds after the call.
            Dim toastId As Integer = 0
            Dim surfaceResult As DRAVOLIOFloatShowResult = _service.ShowWithSurfaceResult(options, toastId)
            ' Converts the float result to the application-level surface result; if the conversion
            ' yields Nothing, the result constructor substitutes a rejection.
            Return New DRAVOLIOApplicationToastShowResult(toastId, DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(surfaceResult))
        End Function

        Public Function Info(message As String, Optional title As String = "") As Integer
            Return InfoEx(message, title).ToastId
        End Function

        Friend Function InfoEx(message As String, Optional title As String = "") As DRAVOLIOApplicationToastShowResult
            ThrowIfDisposed()
            Return ShowEx(DRAVOLIOToastOptions.Info(message, title))
        End Function

        Public Function Success(message As String, Optional title As String = "") As Integer
            Return SuccessEx(message, title).ToastId
        End Function

        Friend Function SuccessEx(message As String, Optional title As String = "") As DRAVOLIOApplicationToastShowResult
            ThrowIfDisposed()
            Return ShowEx(DRAVOLIOToastOptions.Success(message, title))
        End Function

        Public Function Warning(message As String, Optional title As String = "") As Integer
            Return WarningEx(message, title).ToastId
        End Function

        Friend Function WarningEx(message As String, Optional title As String = "") As DRAVOLIOApplicationToastShowResult
            ThrowIfDisposed()
            Return ShowEx(DRAVOLIOToastOptions.Warning(message, title))
        End Function

        ''' <summary>
        ''' Failure, Error and Danger all build the same Danger options preset.
        ''' </summary>
        Public Function Failure(message As String, Optional title As String = "") As Integer
            Return FailureEx(message, title).ToastId
        End Function

        Friend Function FailureEx(message As String, Optional title As String = "") As DRAVOLIOApplicationToastShowResult
            ThrowIfDisposed()
            Return ShowEx(DRAVOLIOToastOptions.Danger(message, title))
        End Function

        Public Function [Error](message As String, Optional title As String = "") As Integer
            Return ErrorEx(message, title).ToastId
        End Function

        Friend Function ErrorEx(message As String, Optional title As String = "") As DRAVOLIOApplicationToastShowResult
            ThrowIfDisposed()
            Return ShowEx(DRAVOLIOToastOptions.Danger(message, title))
        End Function

        Public Function Danger(message As String, Optional title As String = "") As Integer
            ' Delegates through Failure, so the disposal check happens there.
            Return Failure(message, title)
        End Function

        Friend Function DangerEx(message As String, Optional title As String = "") As DRAVOLIOApplicationToastShowResult
            Return FailureEx(message, title)
        End Function

        Public Function Dismiss(toastId As Integer) As Boolean
            ' Returns False instead of throwing once disposed; otherwise the service's answer is
            ' returned as is.
            If _disposed Then Return False
            Return _service.Dismiss(toastId)
        End Function

        Public Sub ClearAll()
            If _disposed Then Return
            _service.ClearAll()
        End Sub

        Public ReadOnly Property HasAnyToast As Boolean
            Get
                Return Not _disposed AndAlso _service.HasAnyToast
            End Get
        End Property

        ''' <summary>
        ''' Only the show paths call this; Dismiss, ClearAll and HasAnyToast check the flag
        ''' themselves without throwing.
        ''' </summary>
        Private Sub ThrowIfDisposed()
            If _disposed Then Throw New ObjectDisposedException("DRAVOLIOApplicationWindowToasts")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' The flag is set before the service is disposed, so a second call returns early even
            ' if the first one threw inside the service.
            _disposed = True

            Try
                _service.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationWindowToasts.vb", 132)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Pairs a toast id with the outcome of showing its surface. Surface is never Nothing, because
    ''' the constructor substitutes a Rejected result.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationToastShowResult

        Friend Sub New(toastId As Integer, surface As DRAVOLIOApplicationSurfaceShowResult)
            _ToastId = toastId
            _Surface = If(surface, DRAVOLIOApplicationSurfaceShowResult.Rejected("Toast surface show did not return a result."))
        End Sub

        Friend ReadOnly Property ToastId As Integer

        Friend ReadOnly Property Surface As DRAVOLIOApplicationSurfaceShowResult

        ''' <summary>
        ''' Defers to the surface result's own IsAccepted.
        ''' </summary>
        Friend ReadOnly Property IsAccepted As Boolean
            Get
                Return Surface IsNot Nothing AndAlso Surface.IsAccepted
            End Get
        End Property

    End Class

End Namespace
