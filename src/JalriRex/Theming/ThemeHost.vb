' Holds a current ThemeContext and Typography pair for one DPI scale and theme, and rebuilds them
' lazily when an Ensure call finds them missing, invalidated or stale. Explicit Invalidate calls
' and the ThemeManager change event only flag the state and raise Invalidated; the rebuild waits
' for the next Ensure. Each rebuild swaps in fresh objects, bumps ThemeStamp when the theme
' instance changes, and moves the previous pair into short retired lists. Dispose unsubscribes
' from ThemeManager and disposes every typography still held.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports JalriRex.Diagnostics
Imports JalriRex.Values

Namespace JalriRex.Theming
    Friend NotInheritable Class ThemeHost
        Implements IDisposable

        Friend Event Invalidated As EventHandler

        Private Const DPI_MIN As Single = 1.0F
        Private Const DPI_EPS As Single = 0.001F
        ''' <summary>
        ''' Size of each retired list. The fourth rebuild leaves three retired entries, so the
        ''' oldest is dropped.
        ''' </summary>
        Private Const RETIRED_SNAPSHOT_LIMIT As Integer = 2

        Private _ctx As ThemeContext
        Private _typography As Typography

        Private ReadOnly _retiredContexts As New List(Of ThemeContext)()
        Private ReadOnly _retiredTypographies As New List(Of Typography)()

        ''' <summary>
        ''' Bumped only when a rebuild receives a theme that differs by reference from the last one,
        ''' so distinct but equal-looking theme objects still count as a change.
        ''' </summary>
        Private _themeStamp As Integer = 0
        Private _lastDpi As Single = -1.0F
        Private _lastTheme As IAppTheme = Nothing

        ''' <summary>
        ''' Starts True so the first Ensure rebuilds. While it is set, TryGetContext hands out
        ''' nothing.
        ''' </summary>
        Private _invalidated As Boolean = True
        Private _disposed As Boolean
        Private _isRebuilding As Boolean

        Public Sub New()
            JalriRexRuntimeBootstrap.EnsureInitialized()
            ' The handler added here is removed only in Dispose, so the host keeps receiving theme
            ' change notifications until it is disposed.
            AddHandler ThemeManager.CurrentChangedCore, AddressOf OnThemeManagerCurrentChanged
        End Sub

        Friend ReadOnly Property Context As ThemeContext
            Get
                ThrowIfDisposed()
                ' Unlike TryGetContext, this still returns the last built context after
                ' Invalidate, until the next Ensure replaces it.
                If _ctx Is Nothing Then Throw New InvalidOperationException("ThemeHost is not ready. Call Ensure first.")
                Return _ctx
            End Get
        End Property

        Public ReadOnly Property Typography As Typography
            Get
                ThrowIfDisposed()
                If _typography Is Nothing Then Throw New InvalidOperationException("ThemeHost is not ready. Call Ensure first.")
                Return _typography
            End Get
        End Property

        Public ReadOnly Property IsReady As Boolean
            Get
                Return Not _disposed AndAlso _ctx IsNot Nothing AndAlso _typography IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property Dpi As Single
            Get
                ' Falls back to DPI_MIN instead of throwing, so the scale can be read before the
                ' first Ensure or after disposal.
                If _disposed OrElse _ctx Is Nothing Then Return DPI_MIN
                Return NormalizeDpi(_ctx.Dpi)
            End Get
        End Property

        Public ReadOnly Property ThemeStamp As Integer
            Get
                Return _themeStamp
            End Get
        End Property

        Friend Function TryGetContext() As ThemeContext
            If _disposed OrElse _invalidated Then Return Nothing
            Return _ctx
        End Function

        Public Sub Invalidate()
            If _disposed Then Return
            ' Only marks the state stale and notifies listeners; the next Ensure call does the
            ' rebuild.
            _invalidated = True
            RaiseEvent Invalidated(Me, EventArgs.Empty)
        End Sub

        Public Sub Ensure(dpiScale As Single)
            ThrowIfDisposed()
            EnsureCore(dpiScale, ThemeManager.CurrentCore)
        End Sub

        Public Sub EnsureWithResolvedTheme(dpiScale As Single, resolvedTheme As IAppTheme)
            ThrowIfDisposed()
            If resolvedTheme Is Nothing Then Throw New ArgumentNullException(NameOf(resolvedTheme))
            EnsureCore(dpiScale, resolvedTheme)
        End Sub

        Public Sub EnsureFromSurface(controlW As Integer, controlH As Integer, surfaceW As Integer, surfaceH As Integer)
            ThrowIfDisposed()

            Dim dpiValue As Single = 1.0F
            ' Width ratio is preferred: control 100 and surface 150 wide gives 1.5. If either
            ' width is not positive, heights are tried, and if those fail too the scale stays 1.0.
            If controlW > 0 AndAlso surfaceW > 0 Then
                dpiValue = CSng(surfaceW) / CSng(controlW)
            ElseIf controlH > 0 AndAlso surfaceH > 0 Then
                dpiValue = CSng(surfaceH) / CSng(controlH)
            End If

            Ensure(dpiValue)
        End Sub

        Private Sub EnsureCore(dpiScale As Single, theme As IAppTheme)
            ' Returns at once when reached re-entrantly while a rebuild is running.
            If _isRebuilding Then Return

            If theme Is Nothing Then
                Throw New InvalidOperationException("No current theme is active.")
            End If

            Dim dpiValue As Single = NormalizeDpi(dpiScale)

            ' Normalized DPI is compared with a tolerance. Last 1.5 against new 1.5004 differs by
            ' 0.0004, under DPI_EPS, so nothing is rebuilt, while 1.502 differs by 0.002 and
            ' triggers a rebuild. The theme is compared by reference only.
            If _ctx Is Nothing OrElse _typography Is Nothing OrElse _invalidated OrElse
               Not (Math.Abs(_lastDpi - dpiValue) < DPI_EPS) OrElse Not Object.ReferenceEquals(_lastTheme, theme) Then

                Rebuild(dpiValue, theme)
            End If
        End Sub

        Private Sub Rebuild(dpi As Single, theme As IAppTheme)
            If _isRebuilding Then Return
            _isRebuilding = True

            ' Previous values are captured so that a failure anywhere in the Try block restores
            ' the host exactly as it was.
            Dim oldCtx As ThemeContext = _ctx
            Dim oldTypo As Typography = _typography
            Dim oldLastTheme As IAppTheme = _lastTheme
            Dim oldLastDpi As Single = _lastDpi
            Dim oldStamp As Integer = _themeStamp

            Try
                If Not Object.ReferenceEquals(_lastTheme, theme) Then
                    _themeStamp += 1
                End If

                Dim newTypo As Typography = New Typography(dpi)

                Dim newCtx As ThemeContext = New ThemeContext(dpi, newTypo, theme, _themeStamp)

                ' Fields are assigned only after both constructors succeed, so a throwing
                ' constructor leaves the current pair untouched.
                _typography = newTypo
                _ctx = newCtx

                _lastDpi = dpi
                _lastTheme = theme
                _invalidated = False

                ' The replaced pair is retired, not disposed here. A typography is disposed only
                ' once two newer ones have been retired after it.
                RetireSnapshot(oldCtx, oldTypo)
            Catch
                _ctx = oldCtx
                _typography = oldTypo
                _lastTheme = oldLastTheme
                _lastDpi = oldLastDpi
                _themeStamp = oldStamp
                ' The restored pair is flagged invalidated so that the next Ensure retries the
                ' rebuild instead of treating it as current. The exception is then rethrown
                ' unchanged.
                _invalidated = True
                Throw
            Finally
                _isRebuilding = False
            End Try
        End Sub

        Private Sub RetireSnapshot(oldCtx As ThemeContext, oldTypo As Typography)
            If oldCtx IsNot Nothing Then _retiredContexts.Add(oldCtx)
            If oldTypo IsNot Nothing Then _retiredTypographies.Add(oldTypo)
            TrimRetiredSnapshots()
        End Sub

        Private Sub TrimRetiredSnapshots()
            While _retiredContexts.Count > RETIRED_SNAPSHOT_LIMIT
                ' Contexts are only dropped, oldest first; only typographies are disposed on
                ' removal.
                _retiredContexts.RemoveAt(0)
            End While

            While _retiredTypographies.Count > RETIRED_SNAPSHOT_LIMIT
                Dim oldTypo As Typography = _retiredTypographies(0)
                _retiredTypographies.RemoveAt(0)
                SafeDisposeObject(oldTypo)
            End While
        End Sub

        ''' <summary>
        ''' The argument is ignored. A later Ensure reads ThemeManager.CurrentCore itself.
        ''' </summary>
        Private Sub OnThemeManagerCurrentChanged(newTheme As IAppTheme)
            If _disposed Then Return
            Invalidate()
        End Sub

        Private Shared Function NormalizeDpi(dpiScale As Single) As Single
            Return JalriRex.General.PixelSnap.NormalizeDpiScale(dpiScale)
        End Function

        Private Sub ThrowIfDisposed()
            If _disposed Then Throw New ObjectDisposedException(NameOf(ThemeHost))
        End Sub

        ''' <summary>
        ''' Disposal errors go to DRAVOLIOExceptionSilencer.Swallow instead of propagating, so
        ''' trimming and Dispose go on through every item.
        ''' </summary>
        Private Shared Sub SafeDisposeObject(obj As Object)
            Dim d As IDisposable = TryCast(obj, IDisposable)
            If d IsNot Nothing Then
                Try
                    d.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                RemoveHandler ThemeManager.CurrentChangedCore, AddressOf OnThemeManagerCurrentChanged
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            _isRebuilding = False
            _invalidated = False
            _lastDpi = -1.0F
            _lastTheme = Nothing

            _ctx = Nothing
            ' The current typography and every retired one are disposed. Contexts are only
            ' released, since this class never disposes them.
            SafeDisposeObject(_typography)
            _typography = Nothing

            _retiredContexts.Clear()

            For Each t As Typography In _retiredTypographies
                SafeDisposeObject(t)
            Next
            _retiredTypographies.Clear()
        End Sub
    End Class
End Namespace
