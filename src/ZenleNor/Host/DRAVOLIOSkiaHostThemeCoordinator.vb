' Wraps a theme host for the drawing surface and subscribes to its Invalidated event. Each
' invalidation becomes a layout refresh request followed by a repaint request. It also exposes the
' theme context and DPI. EnsureForComposition prepares the theme host from the control's size and
' the surface's pixel size when both are known, and from the DPI alone otherwise. Disposal
' detaches the event handler and makes EnsureForComposition a no-op, while the context and DPI
' accessors keep working.
Option Explicit On
Option Strict On

Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports ZenleNor.Theming
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Host

    ' =========================================================
    ' DRAVOLIOSkiaHostThemeCoordinator.vb
    ' 作用：
    ' 1) 管理 Host 的 ThemeHost ownership、EnsureForComposition
    '    與 ThemeHost.Invalidated continuation request
    ' =========================================================
    Friend NotInheritable Class DRAVOLIOSkiaHostThemeCoordinator
        Implements IDisposable

        Private ReadOnly _themeHost As ThemeHost
        Private ReadOnly _sk As SKGLControl
        ''' <summary>
        ''' Supplies the surface size in pixels. Without a callback it reports an empty size, which
        ''' sends EnsureForComposition down the DPI-only path.
        ''' </summary>
        Private ReadOnly _getSurfaceSizePx As Func(Of SKSizeI)
        Private ReadOnly _invalidate As Action
        ''' <summary>
        ''' Receives a reason string naming the source of the refresh and defaults to a no-op, as
        ''' the invalidate callback does.
        ''' </summary>
        Private ReadOnly _requestSizeLayoutRefresh As Action(Of String)

        Private _disposed As Boolean

        Friend Sub New(themeHost As ThemeHost,
                       sk As SKGLControl,
                       getSurfaceSizePx As Func(Of SKSizeI),
                       invalidate As Action,
                       Optional requestSizeLayoutRefresh As Action(Of String) = Nothing)

            If themeHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(themeHost))
            End If

            If sk Is Nothing Then
                Throw New ArgumentNullException(NameOf(sk))
            End If

            _themeHost = themeHost
            _sk = sk
            _getSurfaceSizePx = If(getSurfaceSizePx, Function() SKSizeI.Empty)
            _invalidate = If(invalidate, Sub()
                                         End Sub)
            _requestSizeLayoutRefresh = If(requestSizeLayoutRefresh, Sub(reason As String)
                                                                     End Sub)

            AddHandler _themeHost.Invalidated, AddressOf ThemeHost_Invalidated
        End Sub

        Friend ReadOnly Property ThemeHost As ThemeHost
            Get
                Return _themeHost
            End Get
        End Property

        ''' <summary>
        ''' Passes straight through to the theme host with no disposed check.
        ''' </summary>
        Friend Function TryGetContext() As JalriRexContext
            Return _themeHost.TryGetContext()
        End Function

        Friend Sub EnsureForComposition()
            If _disposed Then Return

            Try
                Dim cw As Integer = If(_sk IsNot Nothing, _sk.Width, 0)
                Dim ch As Integer = If(_sk IsNot Nothing, _sk.Height, 0)
                Dim surfaceSize As SKSizeI = _getSurfaceSizePx.Invoke()
                Dim sw As Integer = surfaceSize.Width
                Dim sh As Integer = surfaceSize.Height

                ' All four dimensions must be positive. An 800 by 600 control over a 1200 by 900
                ' surface calls EnsureFromSurface(800, 600, 1200, 900), while any zero dimension
                ' falls back to Ensure with the current DPI.
                If cw > 0 AndAlso ch > 0 AndAlso sw > 0 AndAlso sh > 0 Then
                    _themeHost.EnsureFromSurface(cw, ch, sw, sh)
                Else
                    _themeHost.Ensure(GetDpi())
                End If

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, _
                    "HostTheme.EnsureForComposition", _
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, _
                    "EnsureForComposition")
            End Try
        End Sub

        Friend Function GetDpi() As Single
            Try
                ' The DPI comes from whatever context the theme host currently holds, filtered
                ' through SafeDpi; if reading it throws, 1.0 is returned.
                Return DRAVOLIOSkiaViewportTools.SafeDpi(_themeHost.TryGetContext())
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, _
                    "HostTheme.GetDpi", _
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, _
                    "GetDpi")
                Return 1.0F
            End Try
        End Function

        Private Sub ThemeHost_Invalidated(sender As Object, e As EventArgs)
            Try
                ' The layout refresh is requested before the repaint, and each call has its own
                ' Try, so a failing refresh still lets the repaint request go out.
                _requestSizeLayoutRefresh.Invoke("ThemeHost.Invalidated")
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, _
                    "HostTheme.SizeLayoutRefresh", _
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, _
                    "ThemeHost_Invalidated")
            End Try

            Try
                _invalidate.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, _
                    "HostTheme.Invalidated", _
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, _
                    "ThemeHost_Invalidated")
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return

            _disposed = True

            Try
                ' Only the event subscription is undone here; after this, theme invalidations no
                ' longer request layout refreshes or repaints.
                RemoveHandler _themeHost.Invalidated, AddressOf ThemeHost_Invalidated
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, _
                    "HostTheme.Dispose", _
                    "Dispose")
            End Try
        End Sub

    End Class

End Namespace
