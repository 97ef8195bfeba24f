Imports System.Collections.Generic
Imports System.Globalization
Imports ZenleNor.Components
Imports SkiaSharp
Imports ZenleNor.FloatRuntime

Namespace ZenleNor.Application

    ''' <summary>
    ''' Immutable result contract returned by Application surface operations.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationResult

        ''' <summary>
        ''' One instance serves every empty result. FromFloatResult returns it for a null Float
        ''' result, and the closed-event args use it when given no result, so callers may receive
        ''' the same object from many places.
        ''' </summary>
        Private Shared _None As New DRAVOLIOApplicationResult(DRAVOLIOApplicationResultStatus.None, Nothing, String.Empty)

        Friend Sub New(status As DRAVOLIOApplicationResultStatus, value As Object)
            Me.New(status, value, String.Empty)
        End Sub

        Friend Sub New(status As DRAVOLIOApplicationResultStatus, value As Object, errorMessage As String)
            _Status = status
            _Value = value
            ' A null message becomes String.Empty, so ErrorMessage is never Nothing and callers
            ' can test it with String.IsNullOrEmpty or compare it directly.
            _ErrorMessage = If(errorMessage, String.Empty)
        End Sub

        ''' <summary>
        ''' Shared empty result used when no value, no selected item, or no output is needed.
        ''' </summary>
        Public Shared ReadOnly Property None As DRAVOLIOApplicationResult
            Get
                Return _None
            End Get
        End Property

        ''' <summary>Final result status.</summary>
        Public ReadOnly Property Status As DRAVOLIOApplicationResultStatus

        ''' <summary>Raw value produced by the surface, such as selected items or user input.</summary>
        Public ReadOnly Property Value As Object

        ''' <summary>Optional error message explaining failure or rejection.</summary>
        Public ReadOnly Property ErrorMessage As String

        ''' <summary>
        ''' Creates an accepted result with an optional value.
        ''' </summary>
        Public Shared Function Accepted(value As Object) As DRAVOLIOApplicationResult
            Return New DRAVOLIOApplicationResult(DRAVOLIOApplicationResultStatus.Accepted, value, String.Empty)
        End Function

        ''' <summary>
        ''' Creates a cancelled result.
        ''' </summary>
        Public Shared Function Cancelled() As DRAVOLIOApplicationResult
            Return New DRAVOLIOApplicationResult(DRAVOLIOApplicationResultStatus.Cancelled, Nothing, String.Empty)
        End Function

        ''' <summary>
        ''' Creates a dismissed result.
        ''' </summary>
        Public Shared Function Dismissed() As DRAVOLIOApplicationResult
            Return New DRAVOLIOApplicationResult(DRAVOLIOApplicationResultStatus.Dismissed, Nothing, String.Empty)
        End Function

        ''' <summary>
        ''' Creates a failed result with a diagnostic message.
        ''' </summary>
        Public Shared Function Failed(errorMessage As String) As DRAVOLIOApplicationResult
            Return New DRAVOLIOApplicationResult(DRAVOLIOApplicationResultStatus.Failed, Nothing, errorMessage)
        End Function

        ''' <summary>
        ''' Converts a Float result to the Application-owned contract used by components.
        ''' </summary>
        Friend Shared Function FromFloatResult(result As DRAVOLIOFloatResult, Optional valueConverter As Func(Of Object, Object) = Nothing) As DRAVOLIOApplicationResult
            ' A missing Float result maps to status None rather than Failed. A null input never
            ' produces an error result here.
            If result Is Nothing Then Return None

            Dim value As Object = result.Value
            ' The converter runs only on non-null values. A null Value passes through unchanged,
            ' so converters need not handle Nothing.
            If valueConverter IsNot Nothing AndAlso value IsNot Nothing Then
                value = valueConverter(value)
            End If

            Return New DRAVOLIOApplicationResult(
                DRAVOLIOApplicationSurfaceContractMapper.ToApplicationResultStatus(result.Status),
                value,
                result.ErrorMessage)
        End Function

        ''' <summary>
        ''' Converts this Application result back to the Float layer when invoking lifecycle APIs.
        ''' </summary>
        Friend Function ToFloatResult() As DRAVOLIOFloatResult
            ' Value goes back unchanged, with no reverse converter. A value already transformed by
            ' FromFloatResult reaches the Float layer in its converted form.
            Return New DRAVOLIOFloatResult(
                DRAVOLIOApplicationSurfaceContractMapper.ToFloatResultStatus(Status),
                Value,
                ErrorMessage)
        End Function
    End Class

    ''' <summary>
    ''' Public handle returned to user code after a surface has been opened or reused.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationSurfaceHandle

        Private ReadOnly _handle As DRAVOLIOFloatHandle

        ''' <summary>
        ''' The constructor rejects Nothing, so every getter below can dereference _handle without a
        ''' null check.
        ''' </summary>
        Friend Sub New(handle As DRAVOLIOFloatHandle)
            If handle Is Nothing Then Throw New ArgumentNullException(NameOf(handle))
            _handle = handle
        End Sub

        ''' <summary>
        ''' Exposes the owned Float handle only inside the Application/ZenleNor boundary.
        ''' </summary>
        Friend ReadOnly Property FloatHandleCore As DRAVOLIOFloatHandle
            Get
                Return _handle
            End Get
        End Property

        ''' <summary>Runtime-local surface handle identifier.</summary>
        Public ReadOnly Property Id As Long
            Get
                ' These getters read the Float handle on each call, so they report its current
                ' values rather than a snapshot taken when the wrapper was created.
                Return _handle.Id
            End Get
        End Property

        ''' <summary>Surface identity used when opening or managing the surface.</summary>
        Public ReadOnly Property SurfaceKey As String
            Get
                Return _handle.FloatKey
            End Get
        End Property

        ''' <summary>Owner identity used for replacement, cleanup, and parent ownership.</summary>
        Public ReadOnly Property OwnerKey As String
            Get
                Return _handle.OwnerKey
            End Get
        End Property

        ''' <summary>Current Application-safe lifecycle state.</summary>
        Public ReadOnly Property State As DRAVOLIOApplicationSurfaceState
            Get
                ' Any Float state the mapper does not list is reported as Closed.
                Return DRAVOLIOApplicationSurfaceContractMapper.ToApplicationSurfaceState(_handle.State)
            End Get
        End Property

        ''' <summary>True while this handle represents an open surface.</summary>
        Public ReadOnly Property IsOpen As Boolean
            Get
                Return _handle.IsOpen
            End Get
        End Property

        ''' <summary>True while the surface is being closed asynchronously.</summary>
        Public ReadOnly Property IsClosing As Boolean
            Get
                Return _handle.IsClosing
            End Get
        End Property

        ''' <summary>True after the surface has fully closed or been disposed.</summary>
        Public ReadOnly Property IsClosed As Boolean
            Get
                Return _handle.IsClosed
            End Get
        End Property

        ''' <summary>
        ''' Requests the surface to close.
        ''' </summary>
        Public Function Close(Optional reason As DRAVOLIOApplicationCloseReason = DRAVOLIOApplicationCloseReason.Programmatic) As Boolean
            ' The Boolean is whatever the Float handle's Close returns. The default reason maps to
            ' the Float Programmatic reason.
            Return _handle.Close(DRAVOLIOApplicationSurfaceContractMapper.ToFloatCloseReason(reason))
        End Function

        ''' <summary>
        ''' Wraps an existing Float handle for Application-facing APIs.
        ''' </summary>
        Friend Shared Function FromFloatHandle(handle As DRAVOLIOFloatHandle) As DRAVOLIOApplicationSurfaceHandle
            ' Null returns Nothing instead of throwing, so callers of this factory must check the
            ' result. The constructor is the throwing path.
            If handle Is Nothing Then Return Nothing
            Return New DRAVOLIOApplicationSurfaceHandle(handle)
        End Function

        Public Overrides Function ToString() As String
            ' The invariant culture keeps the Id formatting independent of the current thread
            ' culture.
            Return String.Format(CultureInfo.InvariantCulture, "DRAVOLIOApplicationSurfaceHandle(Id={0}, SurfaceKey={1}, OwnerKey={2}, State={3})", Id, SurfaceKey, OwnerKey, State)
        End Function
    End Class

    ''' <summary>
    ''' Result returned when a caller asks the Application layer to show a surface.
    ''' This keeps Float show statuses from leaking directly to component API surfaces.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationSurfaceShowResult

        ''' <summary>
        ''' The constructor is private, so instances come only from the factories below. A null
        ''' reason is stored as String.Empty.
        ''' </summary>
        Private Sub New(status As DRAVOLIOApplicationSurfaceShowStatus, handle As DRAVOLIOApplicationSurfaceHandle, reason As String)
            _Status = status
            _Handle = handle
            _Reason = If(reason, String.Empty)
        End Sub

        ''' <summary>Status returned by Application surface display policy.</summary>
        Public ReadOnly Property Status As DRAVOLIOApplicationSurfaceShowStatus

        ''' <summary>Public handle for the shown, queued, or reused surface, when available.</summary>
        Public ReadOnly Property Handle As DRAVOLIOApplicationSurfaceHandle

        ''' <summary>Optional reason when the request was queued or rejected.</summary>
        Public ReadOnly Property Reason As String

        ''' <summary>True when a surface handle is available for this result.</summary>
        Public ReadOnly Property HasHandle As Boolean
            Get
                ' Queued and Rejected results never carry a handle. Opened and Reused carry
                ' whatever handle they were given, which can be Nothing.
                Return Handle IsNot Nothing
            End Get
        End Property

        ''' <summary>True for visible or accepted surface operations from the caller's perspective.</summary>
        Public ReadOnly Property IsAccepted As Boolean
            Get
                ' Queued counts as accepted even though it never has a handle. Callers that need
                ' the handle must also check HasHandle.
                Return Status = DRAVOLIOApplicationSurfaceShowStatus.Opened _
                    OrElse Status = DRAVOLIOApplicationSurfaceShowStatus.Queued _
                    OrElse Status = DRAVOLIOApplicationSurfaceShowStatus.Reused
            End Get
        End Property

        ''' <summary>
        ''' Creates a successful opened result.
        ''' </summary>
        Public Shared Function Opened(handle As DRAVOLIOApplicationSurfaceHandle) As DRAVOLIOApplicationSurfaceShowResult
            Return New DRAVOLIOApplicationSurfaceShowResult(
                DRAVOLIOApplicationSurfaceShowStatus.Opened,
                handle,
                String.Empty)
        End Function

        ''' <summary>
        ''' Creates a queued result.
        ''' </summary>
        Public Shared Function Queued(Optional reason As String = "Queued by surface policy.") As DRAVOLIOApplicationSurfaceShowResult
            Return New DRAVOLIOApplicationSurfaceShowResult(
                DRAVOLIOApplicationSurfaceShowStatus.Queued,
                CType(Nothing, DRAVOLIOApplicationSurfaceHandle),
                reason)
        End Function

        ''' <summary>
        ''' Creates a result representing reuse of an existing surface handle.
        ''' </summary>
        Public Shared Function Reused(handle As DRAVOLIOApplicationSurfaceHandle) As DRAVOLIOApplicationSurfaceShowResult
            Return New DRAVOLIOApplicationSurfaceShowResult(
                DRAVOLIOApplicationSurfaceShowStatus.Reused,
                handle,
                String.Empty)
        End Function

        ''' <summary>
        ''' Creates a rejected result.
        ''' </summary>
        Public Shared Function Rejected(reason As String) As DRAVOLIOApplicationSurfaceShowResult
            Return New DRAVOLIOApplicationSurfaceShowResult(
                DRAVOLIOApplicationSurfaceShowStatus.Rejected,
                CType(Nothing, DRAVOLIOApplicationSurfaceHandle),
                reason)
        End Function

        Friend Shared Function FromFloatShowResult(result As DRAVOLIOFloatShowResult) As DRAVOLIOApplicationSurfaceShowResult
            If result Is Nothing Then
                Return Rejected("FloatRuntime returned no show result.")
            End If

            ' The handle is converted before the status is known. Queued and Rejected discard it.
            Dim handle = DRAVOLIOApplicationSurfaceHandle.FromFloatHandle(result.Handle)
            Select Case result.Status
                Case DRAVOLIOFloatShowStatus.Opened
                    Return Opened(handle)

                ' If the Float reason is Nothing, that Nothing is passed in place of the optional
                ' default. The constructor then stores String.Empty, not "Queued by surface
                ' policy.".
                Case DRAVOLIOFloatShowStatus.Queued
                    Return Queued(result.Reason)

                Case DRAVOLIOFloatShowStatus.Reused
                    Return Reused(handle)

                Case DRAVOLIOFloatShowStatus.Rejected
                    Return Rejected(result.Reason)

                ' An unknown Float status becomes Rejected, so IsAccepted is False and the reason
                ' carries the status name, for example "Unsupported Float show status: 7".
                Case Else
                    Return Rejected("Unsupported Float show status: " & result.Status.ToString())
            End Select
        End Function

        ''' <summary>
        ''' A non-null handle always yields Opened, never Reused. Only a null handle produces
        ''' Rejected.
        ''' </summary>
        Friend Shared Function FromFloatHandle(handle As DRAVOLIOFloatHandle) As DRAVOLIOApplicationSurfaceShowResult
            If handle Is Nothing Then
                Return Rejected("No surface handle was returned.")
            End If

            Return Opened(DRAVOLIOApplicationSurfaceHandle.FromFloatHandle(handle))
        End Function

        Public Overrides Function ToString() As String
            ' Reason is omitted when empty. For example, a rejected result gives
            ' "DRAVOLIOApplicationSurfaceShowResult(Status=Rejected, HasHandle=False, Reason=No surface
            ' handle was returned.)".
            Return "DRAVOLIOApplicationSurfaceShowResult(Status=" & Status.ToString() & ", HasHandle=" & HasHandle.ToString(CultureInfo.InvariantCulture) & If(String.IsNullOrEmpty(Reason), String.Empty, ", Reason=" & Reason) & ")"
        End Function
    End Class

    ''' <summary>
    ''' Arguments raised after a surface has completed its lifecycle.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationClosedEventArgs
        Inherits EventArgs

        Friend Sub New(handle As DRAVOLIOApplicationSurfaceHandle, result As DRAVOLIOApplicationResult, closeReason As DRAVOLIOApplicationCloseReason)
            ' A closed event always has a handle. A Float event whose handle is Nothing makes
            ' FromFloatEventArgs throw ArgumentNullException here.
            If handle Is Nothing Then Throw New ArgumentNullException(NameOf(handle))
            _Handle = handle
            ' The keys are read once at construction, while Handle still reads live values from
            ' the Float handle.
            _SurfaceKey = handle.SurfaceKey
            _OwnerKey = handle.OwnerKey
            ' A null result becomes None, so all four Was/Failed flags below return False instead
            ' of throwing.
            _Result = If(result, DRAVOLIOApplicationResult.None)
            _CloseReason = closeReason
        End Sub

        ''' <summary>Public handle for the closed surface.</summary>
        Public ReadOnly Property Handle As DRAVOLIOApplicationSurfaceHandle

        ''' <summary>Surface identity at close time.</summary>
        Public ReadOnly Property SurfaceKey As String

        ''' <summary>Owner identity at close time.</summary>
        Public ReadOnly Property OwnerKey As String

        ''' <summary>Final Application result for this surface.</summary>
        Public ReadOnly Property Result As DRAVOLIOApplicationResult

        ''' <summary>Reason supplied by the lifecycle layer for closing the surface.</summary>
        Public ReadOnly Property CloseReason As DRAVOLIOApplicationCloseReason

        ''' <summary>True when the result was accepted.</summary>
        Public ReadOnly Property WasAccepted As Boolean
            Get
                ' These flags are mutually exclusive. A None status makes every one of them False.
                Return Result.Status = DRAVOLIOApplicationResultStatus.Accepted
            End Get
        End Property

        ''' <summary>True when the result was cancelled.</summary>
        Public ReadOnly Property WasCancelled As Boolean
            Get
                Return Result.Status = DRAVOLIOApplicationResultStatus.Cancelled
            End Get
        End Property

        ''' <summary>True when the result was dismissed.</summary>
        Public ReadOnly Property WasDismissed As Boolean
            Get
                Return Result.Status = DRAVOLIOApplicationResultStatus.Dismissed
            End Get
        End Property

        ''' <summary>True when the result failed.</summary>
        Public ReadOnly Property Failed As Boolean
            Get
                Return Result.Status = DRAVOLIOApplicationResultStatus.Failed
            End Get
        End Property

        Friend Shared Function FromFloatEventArgs(args As DRAVOLIOFloatClosedEventArgs, Optional valueConverter As Func(Of Object, Object) = Nothing) As DRAVOLIOApplicationClosedEventArgs
            ' Null args return Nothing. A non-null args object with a null Handle still throws in
            ' the constructor.
            If args Is Nothing Then Return Nothing

            Return New DRAVOLIOApplicationClosedEventArgs(
                DRAVOLIOApplicationSurfaceHandle.FromFloatHandle(args.Handle),
                DRAVOLIOApplicationResult.FromFloatResult(args.Result, valueConverter),
                DRAVOLIOApplicationSurfaceContractMapper.ToApplicationCloseReason(args.CloseReason))
        End Function
    End Class

    ''' <summary>
    ''' Arguments raised after a surface has entered the open state.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationOpenedEventArgs
        Inherits EventArgs

        Friend Sub New(handle As DRAVOLIOApplicationSurfaceHandle)
            ' The constructor requires a handle. FromFloatHandle is the null-tolerant path and
            ' returns Nothing instead.
            If handle Is Nothing Then Throw New ArgumentNullException(NameOf(handle))
            _Handle = handle
            _SurfaceKey = handle.SurfaceKey
            _OwnerKey = handle.OwnerKey
        End Sub

        ''' <summary>Public handle for the opened surface.</summary>
        Public ReadOnly Property Handle As DRAVOLIOApplicationSurfaceHandle

        ''' <summary>Surface identity at open time.</summary>
        Public ReadOnly Property SurfaceKey As String

        ''' <summary>Owner identity at open time.</summary>
        Public ReadOnly Property OwnerKey As String

        Friend Shared Function FromFloatHandle(handle As DRAVOLIOFloatHandle) As DRAVOLIOApplicationOpenedEventArgs
            Dim applicationHandle = DRAVOLIOApplicationSurfaceHandle.FromFloatHandle(handle)
            If applicationHandle Is Nothing Then Return Nothing
            Return New DRAVOLIOApplicationOpenedEventArgs(applicationHandle)
        End Function
    End Class

    ''' <summary>
    ''' Application-owned file explorer display options.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationFileExplorerOptions

        ''' <summary>Optional custom bounds in physical pixels. Empty uses default floating placement.</summary>
        Friend Property BoundsPx As SKRect = SKRect.Empty

        ''' <summary>True to show the close button in the file explorer toolbar.</summary>
        Public Property ShowCloseButton As Boolean = True

        ''' <summary>True to use the computer-root explorer view when Root is not supplied.</summary>
        Public Property UseDefaultComputerRoot As Boolean = True

        ''' <summary>Optional explorer root item.</summary>
        Public Property Root As DRAVOLIOFileExplorerItem

        ''' <summary>Optional initial folder to open.</summary>
        Public Property InitialFolder As DRAVOLIOFileExplorerItem

        ''' <summary>Initial item view mode.</summary>
        Public Property InitialViewMode As DRAVOLIOListViewMode = DRAVOLIOListViewMode.Details

        ''' <summary>Placeholder text displayed in the search box.</summary>
        Public Property SearchPlaceholder As String = "Search in current folder..."

        ''' <summary>True to complete the explorer result when a normal item is double-clicked or activated.</summary>
        Public Property AcceptOnItemActivated As Boolean = False

        ''' <summary>Optional callback to further configure the explorer before display.</summary>
        Public Property ConfigureExplorer As Action(Of DRAVOLIOFileExplorerView)

        ''' <summary>
        ''' Creates a shallow copy of these Application-owned options.
        ''' </summary>
        Public Function Clone() As DRAVOLIOApplicationFileExplorerOptions
            ' This is a shallow copy. SKRect is a value type and is copied, while Root,
            ' InitialFolder and the ConfigureExplorer delegate are shared with the source options.
            Return New DRAVOLIOApplicationFileExplorerOptions() With {
                .BoundsPx = Me.BoundsPx,
                .ShowCloseButton = Me.ShowCloseButton,
                .UseDefaultComputerRoot = Me.UseDefaultComputerRoot,
                .Root = Me.Root,
                .InitialFolder = Me.InitialFolder,
                .InitialViewMode = Me.InitialViewMode,
                .SearchPlaceholder = Me.SearchPlaceholder,
                .AcceptOnItemActivated = Me.AcceptOnItemActivated,
                .ConfigureExplorer = Me.ConfigureExplorer
            }
        End Function

        ''' <summary>
        ''' Creates default Application-owned file explorer options.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOApplicationFileExplorerOptions
            Return New DRAVOLIOApplicationFileExplorerOptions()
        End Function

        ''' <summary>
        ''' This copies the same fields as Clone. A new option must be added to both methods, or it
        ''' is silently lost when cloning or when passed to the Float layer.
        ''' </summary>
        Friend Function ToFloatOptions() As DRAVOLIOFileExplorerFloatOptions
            Return New DRAVOLIOFileExplorerFloatOptions() With {
                .BoundsPx = Me.BoundsPx,
                .ShowCloseButton = Me.ShowCloseButton,
                .UseDefaultComputerRoot = Me.UseDefaultComputerRoot,
                .Root = Me.Root,
                .InitialFolder = Me.InitialFolder,
                .InitialViewMode = Me.InitialViewMode,
                .SearchPlaceholder = Me.SearchPlaceholder,
                .AcceptOnItemActivated = Me.AcceptOnItemActivated,
                .ConfigureExplorer = Me.ConfigureExplorer
            }
        End Function
    End Class

    ''' <summary>
    ''' Application-owned result for file explorer surfaces.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationFileExplorerResult

        Friend Sub New(selectedItem As DRAVOLIOFileExplorerItem, selectedItems As IReadOnlyList(Of DRAVOLIOFileExplorerItem), currentFolder As DRAVOLIOFileExplorerItem, currentPath As String, currentDisplayPath As String)
            _SelectedItem = selectedItem
            ' A null list becomes an empty list, so SelectedItems is never Nothing. A non-null
            ' list is stored by reference, not copied.
            _SelectedItems = If(selectedItems, New List(Of DRAVOLIOFileExplorerItem)())
            _CurrentFolder = currentFolder
            ' Both path strings are never Nothing. A missing path reads as String.Empty.
            _CurrentPath = If(currentPath, String.Empty)
            _CurrentDisplayPath = If(currentDisplayPath, String.Empty)
        End Sub

        ''' <summary>Primary selected item.</summary>
        Public ReadOnly Property SelectedItem As DRAVOLIOFileExplorerItem

        ''' <summary>All selected items.</summary>
        Public ReadOnly Property SelectedItems As IReadOnlyList(Of DRAVOLIOFileExplorerItem)

        ''' <summary>Current folder at the time the result is built.</summary>
        Public ReadOnly Property CurrentFolder As DRAVOLIOFileExplorerItem

        ''' <summary>Current folder association path.</summary>
        Public ReadOnly Property CurrentPath As String

        ''' <summary>Current display path.</summary>
        Public ReadOnly Property CurrentDisplayPath As String

        Friend Shared Function FromFloatResult(result As DRAVOLIOFileExplorerFloatResult) As DRAVOLIOApplicationFileExplorerResult
            If result Is Nothing Then
                ' A missing Float result yields an empty result instead of Nothing: no selection,
                ' zero selected items and empty paths.
                Return New DRAVOLIOApplicationFileExplorerResult(Nothing, New List(Of DRAVOLIOFileExplorerItem)(), Nothing, String.Empty, String.Empty)
            End If

            Return New DRAVOLIOApplicationFileExplorerResult(
                result.SelectedItem,
                result.SelectedItems,
                result.CurrentFolder,
                result.CurrentPath,
                result.CurrentDisplayPath)
        End Function
    End Class

End Namespace
