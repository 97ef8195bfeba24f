' Creates the Skia GL drawing surface, adds it to a host form with a chosen dock style, and keeps
' it sized to the form's client area when docked to fill. Construction runs a fixed sequence: it
' sets a white owner background, adds the control, syncs its bounds, raises it to the front and
' then hooks the owner's resize events. Each resize notification resyncs the bounds and primes the
' surface's transient resize frame. Disposal unhooks those events, removes the control from the
' form and disposes it, and the silencer absorbs failures at each step.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports ZenleNor.Diagnostics
Imports SkiaSharp.Views.Desktop

Namespace ZenleNor.Host

    ' =========================================================
    ' DRAVOLIOSkiaHostSurfaceCoordinator.vb
    ' 作用：
    ' 1) 管理 Host form 與 SKGLControl 的真實附著、layout role、
    '    resize registration 與 disposal cleanup
    ' =========================================================
    Friend NotInheritable Class DRAVOLIOSkiaHostSurfaceCoordinator
        Implements IDisposable

        Private ReadOnly _owner As Form
        Private ReadOnly _sk As SKGLControl
        ''' <summary>
        ''' Kept so bounds syncing can tell whether manual sizing applies; only Fill is handled
        ''' here, and other dock styles are left to WinForms layout.
        ''' </summary>
        Private ReadOnly _dockStyle As DockStyle

        ''' <summary>
        ''' Guards attach and detach, so the three resize handlers are added at most once and
        ''' removed only when they were added.
        ''' </summary>
        Private _ownerEventsAttached As Boolean
        Private _disposed As Boolean

        Friend Sub New(owner As Form, dockStyle As DockStyle)
            If owner Is Nothing Then
                Throw New ArgumentNullException(NameOf(owner))
            End If

            _owner = owner
            _dockStyle = dockStyle

            Dim surface As New DRAVOLIOSkiaHostSurfaceControl()

            surface.Dock = dockStyle
            surface.Margin = Padding.Empty
            ' TabStop lets the surface take keyboard focus through tab navigation.
            surface.TabStop = True

            _sk = surface

            ApplyOwnerPaintPolicy()
            _owner.Controls.Add(_sk)
            ' Bounds are synced right after the control is added, so it starts at the full client
            ' size instead of waiting for the first resize event.
            SyncSurfaceBoundsImmediate()
            ' Bringing the control to the front of the owner's z-order makes WinForms dock it
            ' after the form's other docked controls, so a Fill surface takes only the space they
            ' leave.
            _sk.BringToFront()
            AttachOwnerResizeEvents()
        End Sub

        Friend ReadOnly Property OwnerForm As Form
            Get
                Return _owner
            End Get
        End Property

        Friend ReadOnly Property SkControl As SKGLControl
            Get
                Return _sk
            End Get
        End Property

        ''' <summary>
        ''' A disposed control yields Point.Empty, which callers cannot tell apart from a real
        ''' client origin.
        ''' </summary>
        Friend Function ScreenToClientPx(screenPoint As Point) As Point
            If _sk Is Nothing OrElse _sk.IsDisposed Then Return Point.Empty
            Return _sk.PointToClient(screenPoint)
        End Function

        Private Sub ApplyOwnerPaintPolicy()
            If _owner Is Nothing OrElse _owner.IsDisposed Then Return

            Try
                _owner.BackColor = Color.White

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, _
                    "HostSurface.OwnerPaintPolicy", _
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, _
                    "ApplyOwnerPaintPolicy")
            End Try
        End Sub

        Private Sub AttachOwnerResizeEvents()
            If _ownerEventsAttached Then Return
            If _owner Is Nothing OrElse _owner.IsDisposed Then Return

            ' One handler serves all three events. A single resize can raise more than one of
            ' them, so syncing runs repeatedly, and the bounds comparison in
            ' SyncSurfaceBoundsImmediate keeps those repeats from resizing the control again.
            AddHandler _owner.SizeChanged, AddressOf Owner_SizeChanged
            AddHandler _owner.ClientSizeChanged, AddressOf Owner_SizeChanged
            AddHandler _owner.Resize, AddressOf Owner_SizeChanged

            _ownerEventsAttached = True
        End Sub

        Private Sub DetachOwnerResizeEvents()
            If Not _ownerEventsAttached Then Return

            ' Each RemoveHandler sits in its own Try, so a failure on one event does not leave the
            ' other handlers attached.
            Try
                RemoveHandler _owner.SizeChanged, AddressOf Owner_SizeChanged
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, _
                    "HostSurface.DetachOwnerSizeChanged", _
                    "DetachOwnerResizeEvents")
            End Try

            Try
                RemoveHandler _owner.ClientSizeChanged, AddressOf Owner_SizeChanged
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, _
                    "HostSurface.DetachOwnerClientSizeChanged", _
                    "DetachOwnerResizeEvents")
            End Try

            Try
                RemoveHandler _owner.Resize, AddressOf Owner_SizeChanged
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, _
                    "HostSurface.DetachOwnerResize", _
                    "DetachOwnerResizeEvents")
            End Try

            _ownerEventsAttached = False
        End Sub

        Private Sub Owner_SizeChanged(sender As Object, e As EventArgs)
            ' Resize events that arrive after disposal are ignored.
            If _disposed Then Return

            SyncSurfaceBoundsImmediate()
            PrimeTransientResizeFrame()
        End Sub

        Private Sub SyncSurfaceBoundsImmediate()
            If _dockStyle <> DockStyle.Fill Then Return
            If _owner Is Nothing OrElse _owner.IsDisposed Then Return
            If _sk Is Nothing OrElse _sk.IsDisposed Then Return

            Dim clientWidth As Integer = Math.Max(0, _owner.ClientSize.Width)
            Dim clientHeight As Integer = Math.Max(0, _owner.ClientSize.Height)

            ' A zero client size, such as a minimized form reports, leaves the previous bounds in
            ' place. For an 800 by 600 client area the target is (0, 0, 800, 600).
            If clientWidth <= 0 OrElse clientHeight <= 0 Then Return

            Dim targetBounds As New Rectangle(0, 0, clientWidth, clientHeight)

            ' SetBounds is called only when the bounds differ, so an unchanged size triggers no
            ' further layout or resize work on the control.
            If _sk.Bounds <> targetBounds Then
                _sk.SetBounds(
                    targetBounds.X,
                    targetBounds.Y,
                    targetBounds.Width,
                    targetBounds.Height,
                    BoundsSpecified.All)
            End If
        End Sub

        Private Sub PrimeTransientResizeFrame()
            ' Only DRAVOLIOSkiaHostSurfaceControl has a transient frame to prime. Any other
            ' SKGLControl is skipped.
            Dim surface = TryCast(_sk, DRAVOLIOSkiaHostSurfaceControl)

            If surface IsNot Nothing Then
                surface.PrimeTransientResizeFrame()
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            ' Handlers are detached first so no resize callback runs against a control that is
            ' being removed or disposed.
            DetachOwnerResizeEvents()

            Try
                ' Removal is attempted only while both the form and the control are alive and the
                ' control is still in the form's collection.
                If _owner IsNot Nothing _
                    AndAlso Not _owner.IsDisposed _
                    AndAlso _sk IsNot Nothing _
                    AndAlso Not _sk.IsDisposed _
                    AndAlso _owner.Controls.Contains(_sk) Then
                    _owner.Controls.Remove(_sk)
                End If

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, _
                    "HostSurface.RemoveSkControl", _
                    "Dispose")
            End Try

            Try
                If _sk IsNot Nothing AndAlso Not _sk.IsDisposed Then
                    DirectCast(_sk, Component).Dispose()
                End If

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, _
                    "HostSurface.DisposeSkControl", _
                    "Dispose")
            End Try
        End Sub

    End Class

End Namespace
