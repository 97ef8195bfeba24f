' Wraps a DRAVOLIOLayeredSceneHost for one form and forwards scene, composition, pointer, mouse,
' key and render calls to it. The caller's DrawSceneCallback is adapted so that each draw also
' receives a DRAVOLIOApplicationLayeredSceneContext built from the size and theme context the
' inner host supplies. A presentation object is created alongside and given
' InvalidateCompositionLayout as its callback. Once the host is disposed, the setup and layout
' members throw ObjectDisposedException. The input and render members instead return False or do
' nothing.
#Region "Usings"
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming

#End Region

Namespace ZenleNor.Application

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOApplicationLayeredSceneHost
        Implements IDisposable

        ''' <summary>
        ''' Holds the real scene, and every forwarding member delegates here. Dispose releases it
        ''' after the presentation.
        ''' </summary>
        Private ReadOnly _inner As DRAVOLIOLayeredSceneHost
        ''' <summary>
        ''' Receives InvalidateCompositionLayout as its callback, so its relayout requests pass
        ''' through this wrapper's disposed check.
        ''' </summary>
        Private ReadOnly _presentation As DRAVOLIOApplicationLayeredScenePresentation
        ''' <summary>
        ''' Set at the start of Dispose, before anything is released. Members reached during
        ''' disposal therefore already see the host as disposed.
        ''' </summary>
        Private _disposed As Boolean

#Region "Constructor"
        Friend Sub New(ByVal owner As Form,
                       ByVal drawScene As DrawSceneCallback,
                       ByVal renderPadding As Integer,
                       ByVal supersampleScale As Integer)
            ' Both arguments are checked before the inner host is built, so a null never reaches
            ' it.
            If owner Is Nothing Then
                Throw New ArgumentNullException(NameOf(owner))
            End If

            If drawScene Is Nothing Then
                Throw New ArgumentNullException(NameOf(drawScene))
            End If

            _inner = New DRAVOLIOLayeredSceneHost(owner,
                                             Sub(ByVal canvas As SkiaSharp.SKCanvas,
                                                 ByVal width As Integer,
                                                 ByVal height As Integer,
                                                 ByVal themeContext As JalriRexContext)
                                                 ' A new context is built on every invocation. The
                                                 ' context clamps negative sizes to 0, but drawScene
                                                 ' still gets the raw width and height: a width of -3
                                                 ' reaches drawScene as -3 while context.WidthPx is
                                                 ' 0.
                                                 Dim context = New DRAVOLIOApplicationLayeredSceneContext(themeContext,
                                                                                                       width,
                                                                                                       height)
                                                 drawScene.Invoke(canvas,
                                                                  width,
                                                                  height,
                                                                  context)
                                             End Sub,
                                             renderPadding,
                                             supersampleScale)
            ' Built after _inner, so the relayout callback always has an inner host to forward to.
            _presentation = New DRAVOLIOApplicationLayeredScenePresentation(owner,
                                                                AddressOf InvalidateCompositionLayout)
        End Sub
#End Region

#Region "Properties"
        Friend ReadOnly Property Presentation As DRAVOLIOApplicationLayeredScenePresentation
            Get
                ThrowIfDisposed()

                Return _presentation
            End Get
        End Property

        ''' <summary>
        ''' Returns 1.0 after disposal instead of throwing, so DPI reads during teardown still get a
        ''' scale.
        ''' </summary>
        Friend ReadOnly Property Dpi As Single
            Get
                If _disposed OrElse _inner Is Nothing Then
                    Return 1.0F
                End If

                Return _inner.Dpi
            End Get
        End Property

        Friend ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property
#End Region


#Region "Delegates"
        ''' <summary>
        ''' Receives the raw width and height from the inner host, plus a context holding clamped
        ''' copies of them and the theme.
        ''' </summary>
        Friend Delegate Sub DrawSceneCallback(ByVal canvas As SKCanvas,
                                              ByVal width As Integer,
                                              ByVal height As Integer,
                                              ByVal context As DRAVOLIOApplicationLayeredSceneContext)
#End Region

#Region "Methods"
        ''' <summary>
        ''' Unlike FocusControl, this rejects a null control with an exception.
        ''' </summary>
        Friend Sub Add(ByVal control As DRAVOLIOControlBase)
            ThrowIfDisposed()

            If control Is Nothing Then
                Throw New ArgumentNullException(NameOf(control))
            End If

            _inner.Add(control)
        End Sub

        Friend Sub FocusControl(ByVal control As DRAVOLIOControlBase)
            ThrowIfDisposed()

            ' A null control is ignored rather than rejected.
            If control Is Nothing Then
                Return
            End If

            _inner.FocusControl(control)
        End Sub

        ''' <summary>
        ''' The composition members throw after disposal, unlike the pointer routes below.
        ''' </summary>
        Friend Function BuildCompositionScrollKey(ByVal suffix As String) As String
            ThrowIfDisposed()
            Return _inner.BuildCompositionScrollKey(suffix)
        End Function

        Friend Function ApplyCompositionLayout(ByVal layout As IMASLayoutNode,
                                               ByVal viewportLogical As SKRect) As Boolean
            ThrowIfDisposed()
            Return _inner.ApplyCompositionLayout(layout, viewportLogical)
        End Function

        Friend Sub InvalidateCompositionLayout()
            ThrowIfDisposed()
            _inner.InvalidateCompositionLayout()
        End Sub

        ''' <summary>
        ''' After disposal every pointer route returns False instead of throwing, so input that
        ''' arrives during teardown is dropped.
        ''' </summary>
        Friend Function RouteCompositionPointerWheel(ByVal pointLogical As SKPoint,
                                                     ByVal delta As Integer) As Boolean
            If _disposed Then Return False
            Return _inner.RouteCompositionPointerWheel(pointLogical, delta)
        End Function

        Friend Function RouteCompositionPointerDown(ByVal pointLogical As SKPoint) As Boolean
            If _disposed Then Return False
            Return _inner.RouteCompositionPointerDown(pointLogical)
        End Function

        Friend Function RouteCompositionPointerMove(ByVal pointLogical As SKPoint) As Boolean
            If _disposed Then Return False
            Return _inner.RouteCompositionPointerMove(pointLogical)
        End Function

        Friend Function RouteCompositionPointerUp(ByVal pointLogical As SKPoint) As Boolean
            If _disposed Then Return False
            Return _inner.RouteCompositionPointerUp(pointLogical)
        End Function

        Friend Function RouteCompositionPointerLeave() As Boolean
            If _disposed Then Return False
            Return _inner.RouteCompositionPointerLeave()
        End Function

        ''' <summary>
        ''' A disposed host or null event args make each mouse forward do nothing.
        ''' </summary>
        Friend Sub MouseMove(ByVal e As MouseEventArgs)
            If _disposed OrElse e Is Nothing Then Return
            _inner.MouseMove(e)
        End Sub

        Friend Sub MouseLeave()
            If _disposed Then Return
            _inner.MouseLeave()
        End Sub

        Friend Sub MouseDown(ByVal e As MouseEventArgs)
            If _disposed OrElse e Is Nothing Then Return
            _inner.MouseDown(e)
        End Sub

        Friend Sub MouseUp(ByVal e As MouseEventArgs)
            If _disposed OrElse e Is Nothing Then Return
            _inner.MouseUp(e)
        End Sub

        Friend Sub MouseWheel(ByVal e As MouseEventArgs)
            If _disposed OrElse e Is Nothing Then Return
            _inner.MouseWheel(e)
        End Sub

        ''' <summary>
        ''' Returns False for a disposed host or null args; otherwise it passes back the inner
        ''' host's answer.
        ''' </summary>
        Friend Function KeyDown(ByVal e As KeyEventArgs) As Boolean
            If _disposed Then Return False
            If e Is Nothing Then Return False
            Return _inner.KeyDown(e)
        End Function

        Friend Function KeyUp(ByVal e As KeyEventArgs) As Boolean
            If _disposed Then Return False
            If e Is Nothing Then Return False
            Return _inner.KeyUp(e)
        End Function

        ''' <summary>
        ''' Does nothing after disposal, so a late paint never reaches the disposed inner host.
        ''' </summary>
        Friend Sub Render()
            If _disposed Then Return
            _inner.Render()
        End Sub

        ''' <summary>
        ''' Used only by the setup and layout members; input and render members return early
        ''' instead.
        ''' </summary>
        Private Sub ThrowIfDisposed()
            If _disposed Then
                Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationLayeredSceneHost))
            End If
        End Sub
#End Region

#Region "IDisposable"
        Public Sub Dispose() Implements IDisposable.Dispose
            ' A second call returns at once, because _disposed is already set.
            If _disposed Then Return

            _disposed = True
            ' The presentation is disposed before the inner host. Any exception goes to the
            ' silencer as diagnostic-only instead of escaping Dispose.
            Try
                If _presentation IsNot Nothing Then
                    _presentation.Dispose()
                End If
                If _inner IsNot Nothing Then
                    _inner.Dispose()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     Nothing,
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     NameOf(Dispose))
            End Try
        End Sub
#End Region

    End Class
End Namespace
