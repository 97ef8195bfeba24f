' Owns the current theme snapshot for one consumer and rebuilds it lazily when the DPI, the theme
' or an invalidation calls for it. Callers call one of the Ensure methods before reading Context
' or Typography. EnsureCore compares the normalized DPI and theme reference with the last build
' and calls Rebuild, which publishes a new typography and JalriRexContext pair and retires the
' previous pair instead of disposing it at once. The ThemeManager change signal is hooked in the
' constructor and unhooked in Dispose. It only marks the host invalidated and raises Invalidated;
' the rebuild waits for the next Ensure.
Imports System
Imports System.Collections.Generic
Imports ZenleNor.Values
Imports ZenleNor.General
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Theming

    Friend NotInheritable Class ThemeHost
        Implements IDisposable

        Private Const DPI_MIN As Single = 1.0F
        Private Const DPI_EPS As Single = 0.001F
        ''' <summary>
        ''' The number of previous snapshot pairs kept alive after a rebuild, besides the current
        ''' one.
        ''' </summary>
        Private Const RETIRED_SNAPSHOT_LIMIT As Integer = 2

        Private _ctx As JalriRexContext
        Private _typography As DRAVOLIOTypography
        Private ReadOnly _retiredContexts As New List(Of JalriRexContext)()
        Private ReadOnly _retiredTypographies As New List(Of DRAVOLIOTypography)()
        ''' <summary>
        ''' Starts at 0 and rises by one for each rebuild whose theme reference differs from the
        ''' last; DPI-only rebuilds leave it unchanged.
        ''' </summary>
        Private _themeStamp As Integer = 0

        ''' <summary>
        ''' A marker meaning no build yet; the first Ensure rebuilds anyway, because _ctx is
        ''' Nothing.
        ''' </summary>
        Private _lastDpi As Single = -1.0F
        Private _lastTheme As IMASAppTheme = Nothing
        Private _invalidated As Boolean = True
        Private _disposed As Boolean
        Private _isRebuilding As Boolean

        Friend Event Invalidated As EventHandler

        ''' <summary>
        ''' Core initialization runs first, so ThemeManager is set up before its change event is
        ''' hooked.
        ''' </summary>
        Friend Sub New()
            ' Hook into ThemeManager change signal to auto-invalidate
            ZenleNorRuntimeBootstrap.EnsureCoreInitialized()
            AddHandler ThemeManager.CurrentChangedCore, AddressOf OnThemeManagerCurrentChanged
        End Sub

        ''' <summary>
        ''' Throws until an Ensure succeeds. While invalidated it keeps returning the last snapshot;
        ''' TryGetContext returns Nothing in that state instead.
        ''' </summary>
        Friend ReadOnly Property Context As JalriRexContext
            Get
                ThrowIfDisposed()
                If _ctx Is Nothing Then
                    Throw New InvalidOperationException("ThemeHost is not ready. Call Ensure first.")
                End If
                Return _ctx
            End Get
        End Property

        Friend ReadOnly Property Typography As DRAVOLIOTypography
            Get
                ThrowIfDisposed()
                If _typography Is Nothing Then
                    Throw New InvalidOperationException("ThemeHost is not ready. Call Ensure first.")
                End If
                Return _typography
            End Get
        End Property

        Friend ReadOnly Property IsReady As Boolean
            Get
                Return (Not _disposed) AndAlso (_ctx IsNot Nothing) AndAlso (_typography IsNot Nothing)
            End Get
        End Property

        Friend ReadOnly Property Dpi As Single
            Get
                ' Returns 1 before the first build or after dispose, instead of throwing.
                If _disposed OrElse _ctx Is Nothing Then Return DPI_MIN
                Return NormalizeDpi(_ctx.Dpi)
            End Get
        End Property

        Friend ReadOnly Property ThemeStamp As Integer
            Get
                Return _themeStamp ' Allow reading even if disposed for debugging
            End Get
        End Property

        ''' <summary>
        ''' Unlike Context, this returns Nothing after Invalidate until the next Ensure rebuilds,
        ''' even though a snapshot still exists.
        ''' </summary>
        Friend Function TryGetContext() As JalriRexContext
            If _disposed Then Return Nothing
            ' Return Nothing if invalidated to force rebuild on next Ensure
            If _invalidated Then Return Nothing
            Return _ctx
        End Function

        ''' <summary>
        ''' Raises Invalidated on every call, even when the host is already invalidated, so handlers
        ''' can run several times.
        ''' </summary>
        Friend Sub Invalidate()
            If _disposed Then Return
            _invalidated = True ' Force rebuild on next Ensure call
            RaiseEvent Invalidated(Me, EventArgs.Empty)
        End Sub

        Friend Sub Ensure(dpiScale As Single)
            ThrowIfDisposed()
            EnsureCore(dpiScale, ThemeManager.CurrentCore)
        End Sub

        Friend Sub EnsureWithResolvedTheme(dpiScale As Single, resolvedTheme As IMASAppTheme)
            ThrowIfDisposed()
            If resolvedTheme Is Nothing Then Throw New ArgumentNullException(NameOf(resolvedTheme))
            EnsureCore(dpiScale, resolvedTheme)
        End Sub

        ''' <summary>
        ''' Derives the scale from the surface-to-control ratio and prefers width: a control 200
        ''' wide on a surface 300 wide gives 1.5. If either width is 0, the heights are used; if
        ''' both pairs contain a 0, the scale stays 1.
        ''' </summary>
        Friend Sub EnsureFromSurface(controlW As Integer,
                                     controlH As Integer,
                                     surfaceW As Integer,
                                     surfaceH As Integer)
            ThrowIfDisposed()

            Dim dpiScale As Single = 1.0F

            If controlW > 0 AndAlso surfaceW > 0 Then
                dpiScale = CSng(surfaceW) / CSng(controlW)
            ElseIf controlH > 0 AndAlso surfaceH > 0 Then
                dpiScale = CSng(surfaceH) / CSng(controlH)
            End If

            Ensure(dpiScale)
        End Sub

        Private Sub EnsureCore(dpiScale As Single, theme As IMASAppTheme)
            ' A call made while a rebuild is running returns without effect, so nested Ensure
            ' calls from inside the rebuild do nothing.
            If _isRebuilding Then Return
            If theme Is Nothing Then
                Throw New InvalidOperationException("No current theme is active.")
            End If

            Dim dpi As Single = NormalizeDpi(dpiScale)

            ' Rebuilds when nothing is published, after Invalidate, when the DPI moved by at least
            ' DPI_EPS, or when the theme is a different object. Moving from 1.5 to 1.5004 differs
            ' by 0.0004 and keeps the snapshot, while a new theme instance with equal content
            ' still rebuilds.
            If _ctx Is Nothing OrElse _typography Is Nothing OrElse
               _invalidated OrElse
               Not (Math.Abs(_lastDpi - dpi) < DPI_EPS) OrElse
               Not Object.ReferenceEquals(_lastTheme, theme) Then
                Rebuild(dpi, theme)
            End If
        End Sub

        Private Sub Rebuild(dpi As Single, theme As IMASAppTheme)
            If _isRebuilding Then Return

            _isRebuilding = True

            ' All prior fields are captured so a failure can restore them exactly. The catch block
            ' logs, rolls back, marks the host invalidated so the next Ensure retries, and
            ' rethrows.
            Dim oldCtx As JalriRexContext = _ctx
            Dim oldTypo As DRAVOLIOTypography = _typography
            Dim previousTheme As IMASAppTheme = _lastTheme
            Dim previousDpi As Single = _lastDpi
            Dim previousThemeStamp As Integer = _themeStamp

            Try
                ' Increment stamp BEFORE creating new context
                If Not Object.ReferenceEquals(_lastTheme, theme) Then
                    _themeStamp += 1
                End If

                Dim newTypo As New DRAVOLIOTypography(dpi)
                Dim newCtx As New JalriRexContext(dpi, newTypo, theme, _themeStamp)

                _typography = newTypo
                _ctx = newCtx
                _lastDpi = dpi
                _lastTheme = theme
                _invalidated = False

                ' Do not dispose immediately.
                ' Controls can still hold references to the previous published snapshot,
                ' especially after visibility changes or delayed repaint after a theme switch.
                ' The old Context/Typography pair is retired and disposed later in a safe batch.
                RetireSnapshot(oldCtx, oldTypo)

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "Rebuild")
                _ctx = oldCtx
                _typography = oldTypo
                _lastTheme = previousTheme
                _lastDpi = previousDpi
                _themeStamp = previousThemeStamp
                _invalidated = True
                Throw

            Finally
                _isRebuilding = False

            End Try
        End Sub

        Private Sub RetireSnapshot(oldCtx As JalriRexContext,
                                   oldTypo As DRAVOLIOTypography)

            If oldCtx IsNot Nothing Then
                _retiredContexts.Add(oldCtx)
            End If

            If oldTypo IsNot Nothing Then
                _retiredTypographies.Add(oldTypo)
            End If

            TrimRetiredSnapshots()
        End Sub

        ''' <summary>
        ''' Drops the oldest entries first. After the fourth build the lists hold the snapshots of
        ''' builds two and three, and the first build's typography is disposed. Retired contexts are
        ''' removed without a dispose call.
        ''' </summary>
        Private Sub TrimRetiredSnapshots()
            While _retiredContexts.Count > RETIRED_SNAPSHOT_LIMIT
                _retiredContexts.RemoveAt(0)
            End While

            While _retiredTypographies.Count > RETIRED_SNAPSHOT_LIMIT
                Dim oldTypo As DRAVOLIOTypography = _retiredTypographies(0)
                _retiredTypographies.RemoveAt(0)
                SafeDisposeObject(oldTypo)
            End While
        End Sub

        Private Sub OnThemeManagerCurrentChanged(newTheme As IMASAppTheme)
            If _disposed Then Return
            Invalidate()
        End Sub

        Private Shared Function NormalizeDpi(dpiScale As Single) As Single
            Return PixelSnap.NormalizeDpiScale(dpiScale)
        End Function

        Private Sub ThrowIfDisposed()
            If _disposed Then Throw New ObjectDisposedException(NameOf(ThemeHost))
        End Sub

        ''' <summary>
        ''' Disposes only objects that implement IDisposable, and logs a Dispose exception instead
        ''' of passing it on, so trimming and Dispose continue past a failing item.
        ''' </summary>
        Private Shared Sub SafeDisposeObject(obj As Object)
            Dim disp As IDisposable = TryCast(obj, IDisposable)
            If disp IsNot Nothing Then
                Try
                    disp.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "SafeDisposeObject")
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Afterwards IsReady is False, Dpi reports 1 and TryGetContext returns Nothing, while
        ''' Context, Typography and Ensure throw ObjectDisposedException; ThemeStamp stays readable.
        ''' The current typography and every retired typography are disposed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                ' Unhook event to avoid dangling references
                RemoveHandler ThemeManager.CurrentChangedCore, AddressOf OnThemeManagerCurrentChanged
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "Dispose")
            End Try

            ' Clear all state
            _isRebuilding = False
            _invalidated = False
            _lastDpi = -1.0F
            _lastTheme = Nothing
            _ctx = Nothing

            SafeDisposeObject(_typography)
            _typography = Nothing

            _retiredContexts.Clear()

            For Each retiredTypography As DRAVOLIOTypography In _retiredTypographies
                SafeDisposeObject(retiredTypography)
            Next

            _retiredTypographies.Clear()
        End Sub

    End Class

End Namespace
