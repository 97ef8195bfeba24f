' Exposes the file explorer service to application code as window-level calls that forward each
' argument unchanged to the one service instance given at construction. Showing explorers, open
' checks, closing by handle or owner, and default bounds queries all go to that service. The only
' logic here is the constructor's null check and the default owner key used when a caller omits
' one. Paired overloads differ in whether onClosed receives nothing or the close args, and in
' whether onOpened is offered.
Imports System
Imports SkiaSharp

Imports JalriRex.Components
Imports JalriRex.FloatRuntime

Namespace JalriRex.Application

    ''' <summary>
    ''' Thin pass-through to DRAVOLIOFileExplorerService. It adds no checks of its own and does not
    ''' normalize owner keys, so null keys, options and handles reach the service as given.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowFileExplorer

        ''' <summary>
        ''' Default owner for explorer floats opened through this class. It differs from the dialog
        ''' owner key, so explorers and message boxes shown with default owners do not share one. An
        ''' explicit Nothing bypasses this default, because no normalization happens here.
        ''' </summary>
        Private Const DefaultOwnerKey As String = "DRAVOLIO.FileExplorer.Service"

        ''' <summary>
        ''' The single service every member forwards to. AdvancedService returns this same instance.
        ''' </summary>
        Private ReadOnly _service As DRAVOLIOFileExplorerService

        Friend Sub New(ByVal service As DRAVOLIOFileExplorerService)
            ' Checked once so each member can forward without its own null check.
            If service Is Nothing Then
                Throw New ArgumentNullException(NameOf(service))
            End If

            _service = service
        End Sub

        ''' <summary>
        ''' Simple form: onClosed takes no arguments, so a caller that needs the close reason or
        ''' result uses the overload that takes options.
        ''' </summary>
        Public Function ShowComputer(Optional ByVal ownerKey As String = DefaultOwnerKey,
                                     Optional ByVal onClosed As Action = Nothing,
                                     Optional ByVal onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
                                     Optional ByVal onCancelled As Action = Nothing) As DRAVOLIOFloatHandle

            Return _service.ShowComputer(ownerKey,
                                         onClosed,
                                         onAccepted,
                                         onCancelled)
        End Function

        ''' <summary>
        ''' Full form with onOpened and typed close args. ownerKey has no default here, so it must
        ''' be passed, though Nothing is still forwarded as it is.
        ''' </summary>
        Public Function ShowComputer(ByVal ownerKey As String,
                                     ByVal options As DRAVOLIOFileExplorerFloatOptions,
                                     Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                     Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
                                     Optional ByVal onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
                                     Optional ByVal onCancelled As Action = Nothing) As DRAVOLIOFloatHandle

            Return _service.ShowComputer(ownerKey,
                                         options,
                                         onOpened,
                                         onClosed,
                                         onAccepted,
                                         onCancelled)
        End Function

        ''' <summary>
        ''' Options come first here and owner second. The other Show overload takes the owner first,
        ''' and the compiler picks between them by argument types.
        ''' </summary>
        Public Function Show(ByVal options As DRAVOLIOFileExplorerFloatOptions,
                             Optional ByVal ownerKey As String = DefaultOwnerKey,
                             Optional ByVal onClosed As Action = Nothing,
                             Optional ByVal onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
                             Optional ByVal onCancelled As Action = Nothing) As DRAVOLIOFloatHandle

            Return _service.Show(options,
                                 ownerKey,
                                 onClosed,
                                 onAccepted,
                                 onCancelled)
        End Function

        ' Supports the common call shape:
        ' app.Window.FileExplorer.Show("My.Owner", options).
        Public Function Show(ByVal ownerKey As String,
                             ByVal options As DRAVOLIOFileExplorerFloatOptions,
                             Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                             Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
                             Optional ByVal onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
                             Optional ByVal onCancelled As Action = Nothing) As DRAVOLIOFloatHandle

            Return _service.Show(ownerKey,
                                 options,
                                 onOpened,
                                 onClosed,
                                 onAccepted,
                                 onCancelled)
        End Function

        ''' <summary>
        ''' Shows an explorer view that already exists instead of building one from options, with
        ''' only the simple argument-less onClosed.
        ''' </summary>
        Public Function ShowExplorer(ByVal explorer As DRAVOLIOFileExplorerView,
                                     Optional ByVal ownerKey As String = DefaultOwnerKey,
                                     Optional ByVal onClosed As Action = Nothing) As DRAVOLIOFloatHandle

            Return _service.ShowExplorer(explorer,
                                         ownerKey,
                                         onClosed)
        End Function

        Public Function IsOpen(ByVal handle As DRAVOLIOFloatHandle) As Boolean
            Return _service.IsOpen(handle)
        End Function

        ''' <summary>
        ''' Programmatic is the default close reason when the caller gives none; the handle goes to
        ''' the service as passed.
        ''' </summary>
        Public Sub Close(ByVal handle As DRAVOLIOFloatHandle,
                         Optional ByVal reason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic)

            _service.Close(handle,
                           reason)
        End Sub

        ''' <summary>
        ''' Closes whatever the service holds under this exact owner key string, with Programmatic
        ''' as the default reason.
        ''' </summary>
        Public Sub CloseByOwner(ByVal ownerKey As String,
                                Optional ByVal reason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic)

            _service.CloseByOwner(ownerKey,
                                  reason)
        End Sub

        Public Function GetDefaultExplorerBoundsPx() As SKRect
            Return _service.GetDefaultExplorerBoundsPx()
        End Function

        ''' <summary>
        ''' Lets the caller supply the available area that the service sizes the default explorer
        ''' bounds against.
        ''' </summary>
        Public Function GetDefaultExplorerBoundsPx(ByVal availableBoundsPx As SKRect) As SKRect
            Return _service.GetDefaultExplorerBoundsPx(availableBoundsPx)
        End Function

        ''' <summary>
        ''' Friend-only access that returns the same service instance. The Obsolete attribute makes
        ''' the compiler warn wherever it is used.
        ''' </summary>
        <Obsolete("AdvancedService is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Services.FileExplorer intent-level methods for new SDK code.")>
        Friend ReadOnly Property AdvancedService As DRAVOLIOFileExplorerService
            Get
                Return _service
            End Get
        End Property

    End Class

End Namespace
