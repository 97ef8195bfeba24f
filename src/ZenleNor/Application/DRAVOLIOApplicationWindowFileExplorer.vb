' Adapts the file explorer service to the application surface API by converting application
' options and callbacks into their float-level forms before each call. Every Show path follows the
' same route: the public overload calls its Friend twin, the twin forwards to the service and
' wraps the float show result, and the public overload turns that result into a handle. Close and
' IsOpen take the float handle out of an application handle and pass it on. The service is the
' only state, and it is fixed at construction.
Option Strict On
Option Explicit On

Imports ZenleNor.Components
Imports ZenleNor.FileSystem
Imports ZenleNor.FloatRuntime
Imports SkiaSharp

Namespace ZenleNor.Application
    ''' <summary>
    ''' Window-level facade over DRAVOLIOFileExplorerService. Each public Show method returns a handle
    ''' and throws when the show is rejected. Its Friend ...Ex twin returns the status result
    ''' instead, so internal callers can check for a rejection without catching an exception.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowFileExplorer
        ''' <summary>
        ''' The overloads with an optional ownerKey fall back to this key, so any show made without
        ''' an explicit owner uses this one owner value.
        ''' </summary>
        Private Const DefaultOwnerKey As String = "DRAVOLIO.FileExplorer.Service"

        ''' <summary>
        ''' This field is assigned once in the constructor and is never Nothing after it, so every
        ''' member below delegates to it without a null check.
        ''' </summary>
        Private ReadOnly _service As DRAVOLIOFileExplorerService

        ''' <summary>
        ''' The constructor is Friend, so only code in this assembly can create the facade.
        ''' Rejecting Nothing here keeps the later delegation from failing at a call site far from
        ''' the cause.
        ''' </summary>
        Friend Sub New(service As DRAVOLIOFileExplorerService)
            If service Is Nothing Then Throw New ArgumentNullException(NameOf(service))
            _service = service
        End Sub

        ''' <summary>
        ''' The True argument turns any reference from non-obsolete code into a compile error, so
        ''' this property only compiles where the caller is itself marked obsolete.
        ''' </summary>
        <Obsolete("AdvancedService is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Services.FileExplorer intent-level methods for new SDK code.", True)>
        Friend ReadOnly Property AdvancedService As DRAVOLIOFileExplorerService
            Get
                Return _service
            End Get
        End Property

        ''' <summary>
        ''' In this short overload, onClosed is a plain Action that goes to the service unchanged,
        ''' and onAccepted is the only callback that is converted.
        ''' </summary>
        Public Function ShowComputer(Optional ownerKey As String = DefaultOwnerKey,
                                     Optional onClosed As Action = Nothing,
                                     Optional onAccepted As Action(Of DRAVOLIOApplicationFileExplorerResult) = Nothing,
                                     Optional onCancelled As Action = Nothing) As DRAVOLIOApplicationSurfaceHandle
            Return ToCompatibilitySurfaceHandle(ShowComputerEx(ownerKey, onClosed, onAccepted, onCancelled))
        End Function

        Friend Function ShowComputerEx(Optional ownerKey As String = DefaultOwnerKey,
                                       Optional onClosed As Action = Nothing,
                                       Optional onAccepted As Action(Of DRAVOLIOApplicationFileExplorerResult) = Nothing,
                                       Optional onCancelled As Action = Nothing) As DRAVOLIOApplicationSurfaceShowResult
            Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(_service.ShowComputerEx(ownerKey, onClosed, ToApplicationAcceptedCallback(onAccepted), onCancelled))
        End Function

        ''' <summary>
        ''' This overload differs from the short one in parameter order, with ownerKey before
        ''' options, and in its typed opened and closed callbacks. Passing Nothing for options falls
        ''' back to default float options.
        ''' </summary>
        Public Function ShowComputer(ownerKey As String,
                                     options As DRAVOLIOApplicationFileExplorerOptions,
                                     Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
                                     Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
                                     Optional onAccepted As Action(Of DRAVOLIOApplicationFileExplorerResult) = Nothing,
                                     Optional onCancelled As Action = Nothing) As DRAVOLIOApplicationSurfaceHandle
            Return ToCompatibilitySurfaceHandle(ShowComputerEx(ownerKey, options, onOpened, onClosed, onAccepted, onCancelled))
        End Function

        Friend Function ShowComputerEx(ownerKey As String,
                                       options As DRAVOLIOApplicationFileExplorerOptions,
                                       Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
                                       Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
                                       Optional onAccepted As Action(Of DRAVOLIOApplicationFileExplorerResult) = Nothing,
                                       Optional onCancelled As Action = Nothing) As DRAVOLIOApplicationSurfaceShowResult
            ' The closed callback gets ConvertExplorerValue so that a float result carried in the
            ' closed arguments reaches onClosed as an application result.
            Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(_service.ShowComputerEx(
                ownerKey,
                ToFloatOptions(options),
                ToApplicationOpenedCallback(onOpened),
                ToApplicationClosedCallback(onClosed, AddressOf ConvertExplorerValue),
                ToApplicationAcceptedCallback(onAccepted),
                onCancelled))
        End Function

        ''' <summary>
        ''' Here options comes first and ownerKey is optional, which is what separates this overload
        ''' from the ownerKey-first Show below.
        ''' </summary>
        Public Function Show(options As DRAVOLIOApplicationFileExplorerOptions,
                             Optional ownerKey As String = DefaultOwnerKey,
                             Optional onClosed As Action = Nothing,
                             Optional onAccepted As Action(Of DRAVOLIOApplicationFileExplorerResult) = Nothing,
                             Optional onCancelled As Action = Nothing) As DRAVOLIOApplicationSurfaceHandle
            Return ToCompatibilitySurfaceHandle(ShowEx(options, ownerKey, onClosed, onAccepted, onCancelled))
        End Function

        Friend Function ShowEx(options As DRAVOLIOApplicationFileExplorerOptions,
                               Optional ownerKey As String = DefaultOwnerKey,
                               Optional onClosed As Action = Nothing,
                               Optional onAccepted As Action(Of DRAVOLIOApplicationFileExplorerResult) = Nothing,
                               Optional onCancelled As Action = Nothing) As DRAVOLIOApplicationSurfaceShowResult
            ' The service's ShowEx overload used here takes options before ownerKey, the reverse
            ' of the ownerKey-first call further down.
            Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(_service.ShowEx(
                ToFloatOptions(options),
                ownerKey,
                onClosed,
                ToApplicationAcceptedCallback(onAccepted),
                onCancelled))
        End Function

        ''' <summary>
        ''' This overload has the same callback shape as the ownerKey-first ShowComputer but opens
        ''' the explorer from the supplied options rather than the computer view.
        ''' </summary>
        Public Function Show(ownerKey As String,
                             options As DRAVOLIOApplicationFileExplorerOptions,
                             Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
                             Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
                             Optional onAccepted As Action(Of DRAVOLIOApplicationFileExplorerResult) = Nothing,
                             Optional onCancelled As Action = Nothing) As DRAVOLIOApplicationSurfaceHandle
            Return ToCompatibilitySurfaceHandle(ShowEx(ownerKey, options, onOpened, onClosed, onAccepted, onCancelled))
        End Function

        Friend Function ShowEx(ownerKey As String,
                               options As DRAVOLIOApplicationFileExplorerOptions,
                               Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
                               Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
                               Optional onAccepted As Action(Of DRAVOLIOApplicationFileExplorerResult) = Nothing,
                               Optional onCancelled As Action = Nothing) As DRAVOLIOApplicationSurfaceShowResult
            Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(_service.ShowEx(
                ownerKey,
                ToFloatOptions(options),
                ToApplicationOpenedCallback(onOpened),
                ToApplicationClosedCallback(onClosed, AddressOf ConvertExplorerValue),
                ToApplicationAcceptedCallback(onAccepted),
                onCancelled))
        End Function

        ''' <summary>
        ''' Shows an explorer view that has already been built, so there are no options to convert
        ''' and no accepted or cancelled callbacks to wrap.
        ''' </summary>
        Public Function ShowExplorer(explorer As DRAVOLIOFileExplorerView,
                                     Optional ownerKey As String = DefaultOwnerKey,
                                     Optional onClosed As Action = Nothing) As DRAVOLIOApplicationSurfaceHandle
            Return ToCompatibilitySurfaceHandle(ShowExplorerEx(explorer, ownerKey, onClosed))
        End Function

        Friend Function ShowExplorerEx(explorer As DRAVOLIOFileExplorerView,
                                       Optional ownerKey As String = DefaultOwnerKey,
                                       Optional onClosed As Action = Nothing) As DRAVOLIOApplicationSurfaceShowResult
            Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(_service.ShowExplorerEx(explorer, ownerKey, onClosed))
        End Function

        ''' <summary>
        ''' A Nothing handle reports False without calling the service.
        ''' </summary>
        Public Function IsOpen(handle As DRAVOLIOApplicationSurfaceHandle) As Boolean
            If handle Is Nothing Then Return False
            Return _service.IsOpen(handle.FloatHandleCore)
        End Function

        ''' <summary>
        ''' A Nothing handle is ignored. The application close reason, Programmatic by default, is
        ''' mapped to the float close reason before the service is called.
        ''' </summary>
        Public Sub Close(handle As DRAVOLIOApplicationSurfaceHandle,
                         Optional reason As DRAVOLIOApplicationCloseReason = DRAVOLIOApplicationCloseReason.Programmatic)
            If handle Is Nothing Then Return
            _service.Close(handle.FloatHandleCore, DRAVOLIOApplicationSurfaceContractMapper.ToFloatCloseReason(reason))
        End Sub

        ''' <summary>
        ''' ownerKey is passed to the service as given, with no null check here, so handling of a
        ''' Nothing key is left to the service.
        ''' </summary>
        Public Sub CloseByOwner(ownerKey As String,
                                Optional reason As DRAVOLIOApplicationCloseReason = DRAVOLIOApplicationCloseReason.Programmatic)
            _service.CloseByOwner(ownerKey, DRAVOLIOApplicationSurfaceContractMapper.ToFloatCloseReason(reason))
        End Sub

        Friend Function GetDefaultExplorerBoundsPx() As SKRect
            Return _service.GetDefaultExplorerBoundsPx()
        End Function

        ''' <summary>
        ''' This overload lets the caller supply the area to fit the default bounds into, where the
        ''' parameterless version leaves that choice to the service.
        ''' </summary>
        Friend Function GetDefaultExplorerBoundsPx(availableBoundsPx As SKRect) As SKRect
            Return _service.GetDefaultExplorerBoundsPx(availableBoundsPx)
        End Function

        ''' <summary>
        ''' Callers may pass Nothing for options, and the service then receives the default float
        ''' options instead of a null.
        ''' </summary>
        Private Shared Function ToFloatOptions(options As DRAVOLIOApplicationFileExplorerOptions) As DRAVOLIOFileExplorerFloatOptions
            If options Is Nothing Then
                Return DRAVOLIOFileExplorerFloatOptions.CreateDefault()
            End If
            Return options.ToFloatOptions()
        End Function

        ''' <summary>
        ''' When no callback is given, the service receives Nothing rather than an empty lambda.
        ''' </summary>
        Private Shared Function ToApplicationOpenedCallback(onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs)) As Action(Of DRAVOLIOFloatHandle)
            If onOpened Is Nothing Then Return Nothing
            Return Sub(handle)
                       ' If no event arguments can be built from the float handle, onOpened is
                       ' skipped for that event rather than called with Nothing.
                       Dim args = DRAVOLIOApplicationOpenedEventArgs.FromFloatHandle(handle)
                       If args IsNot Nothing Then onOpened(args)
                   End Sub
        End Function

        ''' <summary>
        ''' Unlike the opened wrapper, this one always calls onClosed. valueConverter goes to
        ''' FromFloatEventArgs, where it can rewrite the closed value, so ShowComputerEx and ShowEx
        ''' pass ConvertExplorerValue.
        ''' </summary>
        Private Shared Function ToApplicationClosedCallback(onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs),
                                                            Optional valueConverter As Func(Of Object, Object) = Nothing) As Action(Of DRAVOLIOFloatClosedEventArgs)
            If onClosed Is Nothing Then Return Nothing
            Return Sub(args)
                       onClosed(DRAVOLIOApplicationClosedEventArgs.FromFloatEventArgs(args, valueConverter))
                   End Sub
        End Function

        ''' <summary>
        ''' Each accepted float result is converted again on every call, so the caller always
        ''' receives an application result type.
        ''' </summary>
        Private Shared Function ToApplicationAcceptedCallback(onAccepted As Action(Of DRAVOLIOApplicationFileExplorerResult)) As Action(Of DRAVOLIOFileExplorerFloatResult)
            If onAccepted Is Nothing Then Return Nothing
            Return Sub(result)
                       onAccepted(DRAVOLIOApplicationFileExplorerResult.FromFloatResult(result))
                   End Sub
        End Function

        ''' <summary>
        ''' Converts only float explorer results. For example, a DRAVOLIOFileExplorerFloatResult
        ''' comes back as a DRAVOLIOApplicationFileExplorerResult, while a String or Nothing fails
        ''' the TryCast and is returned unchanged.
        ''' </summary>
        Private Shared Function ConvertExplorerValue(value As Object) As Object
            Dim floatResult = TryCast(value, DRAVOLIOFileExplorerFloatResult)
            If floatResult Is Nothing Then Return value
            Return DRAVOLIOApplicationFileExplorerResult.FromFloatResult(floatResult)
        End Function

        ''' <summary>
        ''' A Nothing result yields a Nothing handle without throwing. A Rejected status throws with
        ''' the result's Reason in the message, for example "Application surface show rejected: "
        ''' followed by that reason. Any other status returns result.Handle as it is.
        ''' </summary>
        Private Shared Function ToCompatibilitySurfaceHandle(result As DRAVOLIOApplicationSurfaceShowResult) As DRAVOLIOApplicationSurfaceHandle
            If result Is Nothing Then Return Nothing
            If result.Status = DRAVOLIOApplicationSurfaceShowStatus.Rejected Then
                Throw New InvalidOperationException("Application surface show rejected: " & result.Reason)
            End If
            Return result.Handle
        End Function
    End Class
End Namespace
