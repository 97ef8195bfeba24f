' Hosts a file picker inside an interactive overlay. It turns logical available bounds into two
' pixel rectangles, one for the overlay and one for the picker, using the theme DPI and a
' placement arrangement. Show closes any open picker, builds new content from the given options
' and wires its events. It then posts the actual overlay display to the current synchronization
' context, guarded by a serial counter so that a stale post does nothing. The content's Accepted,
' Cancelled and Closed events are raised again as service events together with StateChanged, and
' Close, Dispose and the content Closed handler each detach handlers and clear the current
' content.
Imports SkiaSharp
Imports JalriRex.FileSystem
Imports JalriRex.Overlay
Imports JalriRex.Theming
Imports JalriRex.General

Namespace JalriRex.Components

Public NotInheritable Class DRAVOLIOFilePickerOverlayService
    Implements IDisposable

    Private ReadOnly _overlay As OverlayService
    ''' <summary>
    ''' Invoked on every bounds calculation to read the DPI; if it throws or returns Nothing, a
    ''' scale of 1 is used.
    ''' </summary>
    Private ReadOnly _contextProvider As Func(Of ThemeContext)

    ''' <summary>
    ''' The single open picker; Nothing means closed, and both IsOpen and CurrentPicker are derived
    ''' from this field alone.
    ''' </summary>
    Private _content As DRAVOLIOFilePickerOverlayContent
    Private _placement As DRAVOLIOFilePickerOverlayPlacement
    ''' <summary>
    ''' Kept even while closed so a later Placement change can re-arrange from the most recent
    ''' bounds; UpdateAvailableBounds stores it before checking it.
    ''' </summary>
    Private _lastAvailableBoundsLogical As SKRect = SKRect.Empty
    ''' <summary>
    ''' These are the overlay bounds last applied to the open picker, read by a posted show when it runs.
    ''' </summary>
    Private _overlayBoundsPx As SKRect = SKRect.Empty

    ''' <summary>
    ''' Incremented by each Show, Close and Dispose; a posted show compares the value it captured
    ''' against this and does nothing if any of those calls happened in between.
    ''' </summary>
    Private _openSerial As Integer
    Private _disposed As Boolean

    Public Event PickerOpened As EventHandler
    Public Event PickerClosed As EventHandler
    Public Event Accepted As EventHandler(Of FilePickerOverlayResultEventArgs)
    Public Event Cancelled As EventHandler
    Public Event StateChanged As EventHandler

    Public Sub New(overlay As OverlayService, contextProvider As Func(Of ThemeContext))
        If overlay Is Nothing Then Throw New ArgumentNullException(NameOf(overlay))
        If contextProvider Is Nothing Then Throw New ArgumentNullException(NameOf(contextProvider))

        _overlay = overlay
        _contextProvider = contextProvider
        _placement = New DRAVOLIOFilePickerOverlayPlacement()
    End Sub

    Public ReadOnly Property CurrentPicker As DRAVOLIOFilePickerControl
        Get
            Return If(_content Is Nothing, Nothing, _content.Picker)
        End Get
    End Property

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return _content IsNot Nothing
        End Get
    End Property

    Public Property Placement As DRAVOLIOFilePickerOverlayPlacement
        Get
            Return _placement
        End Get
        Set(value As DRAVOLIOFilePickerOverlayPlacement)
            ' Assigning Nothing restores a default placement, so _placement is never Nothing when
            ' CalculatePickerBoundsPx calls Arrange on it.
            _placement = If(value, New DRAVOLIOFilePickerOverlayPlacement())
            RepositionIfOpen()
        End Set
    End Property

    Public Function Show(options As FilePickerOptions, availableBoundsLogical As SKRect) As DRAVOLIOFilePickerControl
        ThrowIfDisposed()
        If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))
        ValidateAvailableBounds(availableBoundsLogical, NameOf(availableBoundsLogical))

        ' Closing first detaches the previous picker's handlers and closes its overlay, and the
        ' serial bump inside Close invalidates any earlier show that is still queued.
        Close()

        _lastAvailableBoundsLogical = availableBoundsLogical

        ' Both rectangles come from the same logical bounds: the picker rectangle is the
        ' placement's arrangement scaled by DPI, the overlay rectangle is the whole available area
        ' scaled by DPI. The input was already checked, so a failure here comes from placement or
        ' DPI and throws InvalidOperationException instead of ArgumentException.
        Dim pickerBoundsPx As SKRect = CalculatePickerBoundsPx(availableBoundsLogical)
        ValidateOverlayBounds(pickerBoundsPx)

        Dim overlayBoundsPx As SKRect = CalculateOverlayBoundsPx(availableBoundsLogical)
        ValidateOverlayBounds(overlayBoundsPx)

        Dim safeOptions As FilePickerOptions = FilePickerOptions.SafeClone(options)
        _content = New DRAVOLIOFilePickerOverlayContent(safeOptions)
        ' Handlers are attached before the overlay is shown, so content events reach the service
        ' from the start.
        WireContent(_content)

        _content.SetPickerBoundsPx(pickerBoundsPx)
        _overlayBoundsPx = overlayBoundsPx

        ' Captured in locals so the posted callback can check that this content is still current,
        ' and so the returned control stays this one even if _content changes before the post
        ' runs.
        Dim pickerContent As DRAVOLIOFilePickerOverlayContent = _content
        Dim pickerControl As DRAVOLIOFilePickerControl = pickerContent.Picker

        Dim showSerial As Integer = System.Threading.Interlocked.Increment(_openSerial)

        ' With a SynchronizationContext the display is queued, and Show returns the control before
        ' the overlay is visible; without one it runs inline before returning.
        PostToUi(
            Sub()
                ' Exits if the service was disposed, if another Show or Close ran (serial
                ' differs), or if the content was cleared or replaced. Example: Show takes serial
                ' 1, Close runs before the post and makes it 2, so 1 <> 2 and nothing is shown.
                If _disposed OrElse showSerial <> _openSerial OrElse Not ReferenceEquals(_content, pickerContent) Then Return

                Try
                    ' Reads the field rather than the local overlayBoundsPx, so bounds applied by
                    ' UpdateAvailableBounds or a Placement change in the meantime are used.
                    _overlay.ShowInteractiveOverlay(pickerContent, _overlayBoundsPx, OverlayTransitionOptions.FadeScale())
                    RaiseEvent PickerOpened(Me, EventArgs.Empty)
                    RaiseEvent StateChanged(Me, EventArgs.Empty)

                Catch
                    If ReferenceEquals(_content, pickerContent) Then
                        UnwireContent(pickerContent)
                        _content = Nothing
                    End If

                    Try
                        pickerContent.Dispose()
                    Catch
                    End Try

                    RaiseEvent StateChanged(Me, EventArgs.Empty)
                End Try
            End Sub)

        ' The control is returned before the posted show has run, so callers may hold a control
        ' whose content is later disposed if showing fails.
        Return pickerControl
    End Function

    ''' <summary>
    ''' Each preset wrapper builds options through FilePickerOptionsFactory and passes them to Show,
    ''' so the same validation and closing of any open picker apply.
    ''' </summary>
    Public Function ShowOpenFile(availableBoundsLogical As SKRect,
                                 Optional title As String = "Open File",
                                 Optional initialPath As String = "",
                                 Optional filter As String = "*.*",
                                 Optional showHidden As Boolean = False,
                                 Optional allowMultiSelect As Boolean = False,
                                 Optional footerText As String = "",
                                 Optional primaryButtonText As String = "") As DRAVOLIOFilePickerControl

        Return Show(FilePickerOptionsFactory.OpenFile(title, initialPath, filter, showHidden, allowMultiSelect, footerText, primaryButtonText),
                    availableBoundsLogical)
    End Function

    Public Function ShowSaveFile(availableBoundsLogical As SKRect,
                                 Optional title As String = "Save File",
                                 Optional initialPath As String = "",
                                 Optional filter As String = "*.*",
                                 Optional fileName As String = "",
                                 Optional confirmOverwrite As Boolean = True,
                                 Optional showHidden As Boolean = False,
                                 Optional primaryButtonText As String = "") As DRAVOLIOFilePickerControl

        Return Show(FilePickerOptionsFactory.SaveFile(title, initialPath, filter, fileName, confirmOverwrite, showHidden, primaryButtonText),
                    availableBoundsLogical)
    End Function

    Public Function ShowFolderPicker(availableBoundsLogical As SKRect,
                                     Optional title As String = "Select Folder",
                                     Optional initialPath As String = "",
                                     Optional showHidden As Boolean = False,
                                     Optional primaryButtonText As String = "",
                                     Optional acceptCurrentPathWhenNoSelection As Boolean = False) As DRAVOLIOFilePickerControl

        Return Show(FilePickerOptionsFactory.FolderPicker(title, initialPath, showHidden, primaryButtonText, acceptCurrentPathWhenNoSelection),
                    availableBoundsLogical)
    End Function

    Public Function ShowMultiFolderPicker(availableBoundsLogical As SKRect,
                                          Optional title As String = "Select Folders",
                                          Optional initialPath As String = "",
                                          Optional showHidden As Boolean = False,
                                          Optional primaryButtonText As String = "",
                                          Optional acceptCurrentPathWhenNoSelection As Boolean = False) As DRAVOLIOFilePickerControl

        Return Show(FilePickerOptionsFactory.MultiFolderPicker(title, initialPath, showHidden, primaryButtonText, acceptCurrentPathWhenNoSelection),
                    availableBoundsLogical)
    End Function

    Public Function ShowDrivePicker(availableBoundsLogical As SKRect,
                                    Optional title As String = "Select Drive",
                                    Optional initialPath As String = "",
                                    Optional showHidden As Boolean = False,
                                    Optional allowMultiSelect As Boolean = False,
                                    Optional primaryButtonText As String = "") As DRAVOLIOFilePickerControl

        Return Show(FilePickerOptionsFactory.DrivePicker(title, initialPath, showHidden, allowMultiSelect, primaryButtonText),
                    availableBoundsLogical)
    End Function

    Public Function ShowFolderAndDrivePicker(availableBoundsLogical As SKRect,
                                             Optional title As String = "Select Targets",
                                             Optional initialPath As String = "",
                                             Optional showHidden As Boolean = False,
                                             Optional allowMultiSelect As Boolean = True,
                                             Optional primaryButtonText As String = "",
                                             Optional acceptCurrentPathWhenNoSelection As Boolean = False) As DRAVOLIOFilePickerControl

        Return Show(FilePickerOptionsFactory.FolderAndDrivePicker(title, initialPath, showHidden, allowMultiSelect, primaryButtonText, acceptCurrentPathWhenNoSelection),
                    availableBoundsLogical)
    End Function

    Public Function ShowTargetsPicker(availableBoundsLogical As SKRect,
                                      targetKinds As FileSystemSelectionKinds,
                                      Optional title As String = "Select Targets",
                                      Optional initialPath As String = "",
                                      Optional showHidden As Boolean = False,
                                      Optional allowMultiSelect As Boolean = False,
                                      Optional primaryButtonText As String = "",
                                      Optional acceptCurrentPathWhenNoSelection As Boolean = False) As DRAVOLIOFilePickerControl

        Return Show(FilePickerOptionsFactory.TargetsPicker(targetKinds, title, initialPath, showHidden, allowMultiSelect, primaryButtonText, acceptCurrentPathWhenNoSelection),
                    availableBoundsLogical)
    End Function

    Public Sub UpdateAvailableBounds(availableBoundsLogical As SKRect)
        ThrowIfDisposed()
        ' The bounds are remembered even when nothing is open or they are invalid, and invalid
        ' input is ignored silently here, whereas Show throws for it.
        _lastAvailableBoundsLogical = availableBoundsLogical

        If _content Is Nothing OrElse Not IsValidRect(availableBoundsLogical) Then Return

        Dim pickerBoundsPx As SKRect = CalculatePickerBoundsPx(availableBoundsLogical)
        If Not IsValidRect(pickerBoundsPx) Then Return

        Dim overlayBoundsPx As SKRect = CalculateOverlayBoundsPx(availableBoundsLogical)
        If Not IsValidRect(overlayBoundsPx) Then Return

        ' Content, field and overlay are updated only after both rectangles proved valid, so the
        ' three never disagree.
        _content.SetPickerBoundsPx(pickerBoundsPx)
        _overlayBoundsPx = overlayBoundsPx
        _overlay.SetInteractiveOverlayBounds(overlayBoundsPx)

        RaiseEvent StateChanged(Me, EventArgs.Empty)
    End Sub

    Public Sub Close()
        ThrowIfDisposed()

        ' Bumped even when nothing is open, so a show queued by Show is cancelled either way.
        System.Threading.Interlocked.Increment(_openSerial)

        If _content Is Nothing Then Return

        Dim content As DRAVOLIOFilePickerOverlayContent = _content
        ' Cleared and unwired before the overlay closes, so a Closed event raised during
        ' CloseInteractiveOverlay does not reach OnContentClosed and cannot raise PickerClosed a
        ' second time.
        _content = Nothing
        UnwireContent(content)

        Try
            ' Errors from the overlay are swallowed so PickerClosed and StateChanged are still
            ' raised.
            _overlay.CloseInteractiveOverlay()
        Catch ex As Exception
        End Try

        RaiseEvent PickerClosed(Me, EventArgs.Empty)
        RaiseEvent StateChanged(Me, EventArgs.Empty)
    End Sub

    Public Function AcceptCurrent() As FilePickerResult
        ThrowIfDisposed()
        ' With no open picker an empty FilePickerResult is returned rather than Nothing.
        Return If(CurrentPicker Is Nothing, New FilePickerResult(), CurrentPicker.AcceptSelection())
    End Function

    ''' <summary>
    ''' This and the navigation methods below forward to the open picker and do nothing when none is
    ''' open.
    ''' </summary>
    Public Sub CancelCurrent()
        ThrowIfDisposed()
        If CurrentPicker IsNot Nothing Then CurrentPicker.CancelSelection()
    End Sub

    Public Sub NavigateUp()
        ThrowIfDisposed()
        If CurrentPicker IsNot Nothing Then CurrentPicker.NavigateUp()
    End Sub

    Public Sub RefreshItems()
        ThrowIfDisposed()
        If CurrentPicker IsNot Nothing Then CurrentPicker.RefreshItems()
    End Sub

    Public Sub NavigateTo(path As String)
        ThrowIfDisposed()
        If CurrentPicker IsNot Nothing Then CurrentPicker.NavigateTo(path)
    End Sub

    Public Sub LoadRoots()
        ThrowIfDisposed()
        If CurrentPicker IsNot Nothing Then CurrentPicker.LoadRoots()
    End Sub

    Public Sub SelectFirst()
        ThrowIfDisposed()
        If CurrentPicker IsNot Nothing Then CurrentPicker.SelectFirst()
    End Sub

    Private Sub RepositionIfOpen()
        ' Called from the Placement setter, which has no bounds of its own, so it uses the last
        ' logical bounds; it does nothing when closed or when no valid bounds were ever given.
        If _content Is Nothing OrElse Not IsValidRect(_lastAvailableBoundsLogical) Then Return
        Dim pickerBoundsPx As SKRect = CalculatePickerBoundsPx(_lastAvailableBoundsLogical)
        Dim overlayBoundsPx As SKRect = CalculateOverlayBoundsPx(_lastAvailableBoundsLogical)
        If IsValidRect(pickerBoundsPx) AndAlso IsValidRect(overlayBoundsPx) Then
            _content.SetPickerBoundsPx(pickerBoundsPx)
            _overlayBoundsPx = overlayBoundsPx
            _overlay.SetInteractiveOverlayBounds(overlayBoundsPx)
            RaiseEvent StateChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Private Function CalculateOverlayBoundsPx(availableBoundsLogical As SKRect) As SKRect
        If Not IsValidRect(availableBoundsLogical) Then Return SKRect.Empty
        Dim dpi As Single = GetCurrentDpi()
        ' Scales each edge by DPI without rounding. Example at DPI 2: available (10, 20, 410, 320)
        ' becomes (20, 40, 820, 640).
        Return New SKRect(availableBoundsLogical.Left * dpi, availableBoundsLogical.Top * dpi, availableBoundsLogical.Right * dpi, availableBoundsLogical.Bottom * dpi)
    End Function

    Private Function GetCurrentDpi() As Single
        Dim context As ThemeContext = Nothing
        Try
            context = _contextProvider()
        Catch
            context = Nothing
        End Try
        ' A missing context gives 1.0; otherwise the theme DPI goes through PixelSnap.SafeDpi
        ' before use.
        Return If(context Is Nothing, 1.0F, PixelSnap.SafeDpi(context.Dpi))
    End Function

    Private Sub WireContent(content As DRAVOLIOFilePickerOverlayContent)
        If content Is Nothing Then Return

        ' Every path in this class that clears _content also calls UnwireContent, which removes
        ' these same three handlers.
        AddHandler content.Accepted, AddressOf OnContentAccepted
        AddHandler content.Cancelled, AddressOf OnContentCancelled
        AddHandler content.Closed, AddressOf OnContentClosed
    End Sub

    Private Sub UnwireContent(content As DRAVOLIOFilePickerOverlayContent)
        If content Is Nothing Then Return

        ' Each removal has its own Try so a failure on one does not leave the later handlers
        ' attached.
        Try
            RemoveHandler content.Accepted, AddressOf OnContentAccepted
        Catch ex As Exception
        End Try

        Try
            RemoveHandler content.Cancelled, AddressOf OnContentCancelled
        Catch ex As Exception
        End Try

        Try
            RemoveHandler content.Closed, AddressOf OnContentClosed
        Catch ex As Exception
        End Try
    End Sub

    Private Sub OnContentAccepted(sender As Object, e As FilePickerResultEventArgs)
        If _disposed Then Return

        ' The mode is read from the current picker and falls back to the FilePickerMode with value
        ' 0 when none is open; a missing result becomes an empty FilePickerResult so subscribers
        ' never get Nothing.
        Dim pickerMode As FilePickerMode = CType(If(CurrentPicker Is Nothing, 0, CInt(CurrentPicker.Mode)), FilePickerMode)
        Dim result As FilePickerResult = If(e IsNot Nothing AndAlso e.Result IsNot Nothing, e.Result, New FilePickerResult())

        RaiseEvent Accepted(Me, New FilePickerOverlayResultEventArgs(pickerMode, result))
        RaiseEvent StateChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub OnContentCancelled(sender As Object, e As EventArgs)
        If _disposed Then Return

        RaiseEvent Cancelled(Me, EventArgs.Empty)
        RaiseEvent StateChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub OnContentClosed(sender As Object, e As EventArgs)
        If _disposed Then Return
        ' Acts only when the sender is the current content, so a Closed event from content already
        ' replaced or cleared is ignored.
        Dim content As DRAVOLIOFilePickerOverlayContent = TryCast(sender, DRAVOLIOFilePickerOverlayContent)
        If content IsNot Nothing AndAlso ReferenceEquals(_content, content) Then
            UnwireContent(content)
            _content = Nothing
            RaiseEvent PickerClosed(Me, EventArgs.Empty)
            RaiseEvent StateChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Private Shared Sub ValidateAvailableBounds(bounds As SKRect, paramName As String)
        ' ArgumentException marks bad caller input, while ValidateOverlayBounds below uses
        ' InvalidOperationException for rectangles computed here.
        If Not IsValidRect(bounds) Then Throw New ArgumentException("Available bounds are empty or invalid.", paramName)
    End Sub

    Private Shared Sub ValidateOverlayBounds(bounds As SKRect)
        If Not IsValidRect(bounds) Then Throw New InvalidOperationException("FilePicker overlay bounds could not be calculated.")
    End Sub

    Private Shared Function IsValidRect(rect As SKRect) As Boolean
        ' Rejects empty rectangles, zero or negative width or height, and any NaN or infinite
        ' edge. Example: (0, 0, 100, 0) fails on height.
        Return Not rect.IsEmpty AndAlso
               rect.Width > 0.0F AndAlso rect.Height > 0.0F AndAlso
               Not Single.IsNaN(rect.Left) AndAlso Not Single.IsNaN(rect.Top) AndAlso
               Not Single.IsNaN(rect.Right) AndAlso Not Single.IsNaN(rect.Bottom) AndAlso
               Not Single.IsInfinity(rect.Left) AndAlso Not Single.IsInfinity(rect.Top) AndAlso
               Not Single.IsInfinity(rect.Right) AndAlso Not Single.IsInfinity(rect.Bottom)
    End Function

    Private Sub ThrowIfDisposed()
        If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOFilePickerOverlayService))
    End Sub

    Private Function CalculatePickerBoundsPx(availableBoundsLogical As SKRect) As SKRect
        If Not IsValidRect(availableBoundsLogical) Then Return SKRect.Empty

        Dim dpi As Single = GetCurrentDpi()
        ' Placement works in logical units and never sees DPI; scaling follows. Example at DPI
        ' 1.5: an arranged (100, 50, 500, 350) becomes (150, 75, 750, 525).
        Dim pickerBoundsLogical As SKRect = _placement.Arrange(availableBoundsLogical)
        If Not IsValidRect(pickerBoundsLogical) Then Return SKRect.Empty

        Return New SKRect(
            pickerBoundsLogical.Left * dpi,
            pickerBoundsLogical.Top * dpi,
            pickerBoundsLogical.Right * dpi,
            pickerBoundsLogical.Bottom * dpi)
    End Function

    Private Shared Sub PostToUi(action As Action)
        If action Is Nothing Then Return

        ' The context is taken on the calling thread; posted callbacks swallow exceptions, while
        ' on the inline path an exception from action reaches Show's caller.
        Dim syncContext As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
        If syncContext IsNot Nothing Then
            syncContext.Post(Sub(state)
                                 Try
                                     action()
                                 Catch ex As Exception
                                 End Try
                             End Sub,
                             Nothing)
            Return
        End If

        action()
    End Sub

    ''' <summary>
    ''' Running it twice does nothing. Serial and flag are set before closing so a queued show and
    ''' later content events do nothing; unlike Close it raises neither PickerClosed nor
    ''' StateChanged and does not dispose the content.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        System.Threading.Interlocked.Increment(_openSerial)
        _disposed = True

        If _content IsNot Nothing Then
            Dim c = _content
            _content = Nothing
            UnwireContent(c)
            Try
                _overlay.CloseInteractiveOverlay()
            Catch ex As Exception
            End Try
        End If
    End Sub

End Class
End Namespace
