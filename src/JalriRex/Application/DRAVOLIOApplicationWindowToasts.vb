' Forwards toast calls to a DRAVOLIOToastFloatService that it takes ownership of, and disposes
' that service when it is disposed itself. After disposal, the calls that create toasts throw
' ObjectDisposedException. Dismiss, ClearAll and HasAnyToast instead return False or do nothing,
' so cleanup code can still call them without throwing.
Imports JalriRex.Controls
Imports JalriRex.Diagnostics

Namespace JalriRex.Application
    ''' <summary>
    ''' Unified toast access exposed as DRAVOLIOApplicationWindow.Toasts.
    ''' It delegates to the existing DRAVOLIOToastFloatService and does not know app semantics.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowToasts
        Implements IDisposable

        Private ReadOnly _service As DRAVOLIOToastFloatService
        Private _disposed As Boolean

        Friend Sub New(service As DRAVOLIOToastFloatService)
            If service Is Nothing Then Throw New ArgumentNullException(NameOf(service))
            _service = service
        End Sub

        ''' <summary>
        ''' Returns the service's integer result unchanged. The Info, Success, Warning and Danger
        ''' shortcuts below follow the same pattern, with an empty title by default.
        ''' </summary>
        Public Function Show(options As DRAVOLIOToastOptions) As Integer
            ThrowIfDisposed()
            Return _service.Show(options)
        End Function

        Public Function Info(message As String, Optional title As String = "") As Integer
            ThrowIfDisposed()
            Return _service.Info(message, title)
        End Function

        Public Function Success(message As String, Optional title As String = "") As Integer
            ThrowIfDisposed()
            Return _service.Success(message, title)
        End Function

        Public Function Warning(message As String, Optional title As String = "") As Integer
            ThrowIfDisposed()
            Return _service.Warning(message, title)
        End Function

        Public Function Danger(message As String, Optional title As String = "") As Integer
            ThrowIfDisposed()
            Return _service.Danger(message, title)
        End Function

        Public Function Dismiss(toastId As Integer) As Boolean
            ' Returns False instead of throwing once disposed.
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

        Private Sub ThrowIfDisposed()
            If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationWindowToasts))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' The flag is set before the service is disposed, so a failing service Dispose is not
            ' retried and its exception is passed to the silencer.
            _disposed = True
            Try
                _service.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub
    End Class
End Namespace
