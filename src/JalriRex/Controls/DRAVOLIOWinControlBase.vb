' Provides a base for SkiaSharp-drawn WinForms controls. A docked child SKControl does the drawing
' and hands each paint back to its owner. The owner resolves a theme from its own override, then
' the nearest ancestor of this base type, then the global ThemeManager. It then has ThemeHost
' build a DPI-aware ThemeContext and passes it to the subclass's RenderControl. Theme changes flow
' down the tree: each control listens to its nearest such ancestor and raises ResolvedThemeChanged
' only when its resolved instance changes, so its descendants then re-resolve in turn.
Option Explicit On
Option Strict On
Imports System.ComponentModel
Imports JalriRex.Architecture
Imports JalriRex.Theming
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Namespace JalriRex.Controls

    <ComponentModel.ToolboxItem(False)>
    Partial Public MustInherit Class DRAVOLIOWinControlBase
        Implements IMASArchitecturalComponent

        ''' <summary>
        ''' Child surface that receives Skia paint events and forwards each one to the owner, which
        ''' does all theme work and rendering.
        ''' </summary>
        Private NotInheritable Class SurfaceHost
            Inherits SKControl

            Private ReadOnly _owner As DRAVOLIOWinControlBase

            Public Sub New(owner As DRAVOLIOWinControlBase)
                If owner Is Nothing Then
                    Throw New ArgumentNullException(NameOf(owner))
                End If

                _owner = owner

                ' Uses the same style flags as the owner, so the surface paints itself fully and
                ' is double-buffered.
                MyBase.SetStyle(
                    ControlStyles.UserPaint Or
                    ControlStyles.ResizeRedraw Or
                    ControlStyles.SupportsTransparentBackColor Or
                    ControlStyles.AllPaintingInWmPaint Or
                    ControlStyles.OptimizedDoubleBuffer,
                    True
                )

                Me.BackColor = Color.Transparent
                MyBase.TabStop = False
            End Sub

            ''' <summary>
            ''' Empty override skips the background erase, which leaves every pixel of the surface
            ''' to RenderControl.
            ''' </summary>
            Protected Overrides Sub OnPaintBackground(pevent As PaintEventArgs)
            End Sub

            Protected Overrides Sub OnPaintSurface(e As SKPaintSurfaceEventArgs)
                ' The base call runs first, so any PaintSurface subscribers draw before the owner
                ' renders.
                MyBase.OnPaintSurface(e)
                _owner.HandleSurfacePaint(e)
            End Sub
        End Class

        <Category("JalriRex")>
        <Description("When enabled, the control resolves its theme automatically from local override, parent DRAVOLIO control, then ThemeManager.Current.")>
        <DefaultValue(True)>
        Public Property AutoTheme As Boolean
            Get
                Return _autoTheme
            End Get
            Set(value As Boolean)
                ' Assigning the current value does nothing, so no re-resolution, event or repaint
                ' happens.
                If _autoTheme = value Then Exit Property

                _autoTheme = value
                RefreshResolvedTheme(True)
            End Set
        End Property

        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property ThemeOverride As IAppTheme
            Get
                Return _themeOverride
            End Get
            Set(value As IAppTheme)
                ' Compared by reference, so re-assigning the same instance is ignored; setting
                ' Nothing clears the override and resolution falls back to the ancestor or the
                ' global theme.
                If ReferenceEquals(_themeOverride, value) Then Exit Property

                _themeOverride = value
                RefreshResolvedTheme(True)
            End Set
        End Property

        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public ReadOnly Property ResolvedTheme As IAppTheme
            Get
                Return _resolvedTheme
            End Get
        End Property

        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Protected ReadOnly Property ThemeContextValue As ThemeContext
            Get
                ' Brings the snapshot up to date for the current DPI and theme before reading. Any
                ' exception from Context yields Nothing, so callers must handle Nothing.
                EnsureThemeSnapshot()

                Try
                    Return _themeHost.Context
                Catch
                    Return Nothing
                End Try
            End Get
        End Property

        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Protected ReadOnly Property SurfaceHostControl As Control
            Get
                Return _surfaceHost
            End Get
        End Property

        Private ReadOnly _surfaceHost As SurfaceHost
        Private ReadOnly _themeHost As ThemeHost
        Private _autoTheme As Boolean = True
        Private _themeOverride As IAppTheme
        Private _resolvedTheme As IAppTheme
        Private _parentThemeSource As DRAVOLIOWinControlBase
        Private _disposed As Boolean
        ''' <summary>
        ''' A sentinel of -1 always differs from a real scale, so the first EnsureThemeSnapshot call
        ''' always invalidates the host.
        ''' </summary>
        Private _lastDpiScale As Single = -1.0F

        ''' <summary>
        ''' Descendant controls subscribe to this event; it fires only when the resolved theme
        ''' instance changes.
        ''' </summary>
        Friend Event ResolvedThemeChanged As EventHandler Implements IMASArchitecturalComponent.ResolvedThemeChanged

        Protected MustOverride Sub RenderControl(canvas As SKCanvas, info As SKImageInfo, ctx As ThemeContext)

        Protected Sub New()
            MyBase.New()

            ThemeManager.EnsureInitializedCore()

            SetStyle(
                ControlStyles.UserPaint Or
                ControlStyles.ResizeRedraw Or
                ControlStyles.SupportsTransparentBackColor Or
                ControlStyles.AllPaintingInWmPaint Or
                ControlStyles.OptimizedDoubleBuffer,
                True
            )

            BackColor = Color.Transparent
            DoubleBuffered = True
            TabStop = False

            ' ThemeHost must exist before RefreshResolvedTheme runs below, because a changed theme
            ' calls _themeHost.Invalidate.
            _themeHost = New ThemeHost()

            _surfaceHost = New SurfaceHost(Me) With {
                .Dock = DockStyle.Fill,
                .TabStop = False,
                .BackColor = Color.Transparent
            }

            Controls.Add(_surfaceHost)
            ' Keeps the drawing surface behind any child controls added later.
            _surfaceHost.SendToBack()

            AddHandler ThemeManager.CurrentChangedCore, AddressOf OnThemeManagerCurrentChanged

            ' During construction Parent is usually Nothing, so this normally finds no source;
            ' OnParentChanged attaches again once the control is placed.
            AttachToNearestParentThemeSource()
            RefreshResolvedTheme(False)
        End Sub

        Protected Overrides Sub OnCreateControl()
            MyBase.OnCreateControl()
            ' Re-resolves without requesting a repaint; creation alone is not a reason to redraw.
            RefreshResolvedTheme(False)
        End Sub

        Protected Overrides Sub OnParentChanged(e As EventArgs)
            ' Detaching before the parent changes removes the handler from the old ancestor, so
            ' its later theme changes no longer reach this control.
            DetachFromParentThemeSource()
            MyBase.OnParentChanged(e)

            AttachToNearestParentThemeSource()
            RefreshResolvedTheme(True)
        End Sub

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            RefreshResolvedTheme(False)
        End Sub

        Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
            MyBase.OnControlAdded(e)

            ' The surface host itself is skipped; every other added child is raised above the
            ' surface, which is then pushed back to the bottom.
            If e IsNot Nothing AndAlso e.Control IsNot Nothing AndAlso Not ReferenceEquals(e.Control, _surfaceHost) Then
                e.Control.BringToFront()
                _surfaceHost.SendToBack()
            End If
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            ' ResizeRedraw applies to this control, but the drawing happens on the surface, so the
            ' surface is invalidated explicitly.
            RequestSurfaceInvalidate()
        End Sub

        Protected Overrides Sub OnPaintBackground(pevent As PaintEventArgs)
        End Sub

        Private Sub HandleSurfacePaint(e As SKPaintSurfaceEventArgs)
            ' Paints that arrive after disposal, or without a surface, are ignored.
            If _disposed OrElse e Is Nothing OrElse e.Surface Is Nothing Then Exit Sub

            RefreshResolvedTheme(False)
            EnsureThemeSnapshot()

            Dim ctx As ThemeContext = Nothing

            ' If Context throws or returns Nothing, the frame is left undrawn rather than rendered
            ' with a missing context.
            Try
                ctx = _themeHost.Context
            Catch
                Exit Sub
            End Try

            If ctx Is Nothing Then Exit Sub

            RenderControl(e.Surface.Canvas, e.Info, ctx)
        End Sub

        ''' <summary>
        ''' Prefers the surface once its handle exists, since that is where drawing happens.
        ''' Otherwise it falls back to this control if its handle exists; before either handle
        ''' exists, nothing is invalidated.
        ''' </summary>
        Protected Sub RequestSurfaceInvalidate()
            If _disposed Then Exit Sub

            If _surfaceHost IsNot Nothing AndAlso
           Not _surfaceHost.IsDisposed AndAlso
           _surfaceHost.IsHandleCreated Then

                _surfaceHost.Invalidate()
                Exit Sub
            End If

            If IsHandleCreated Then
                Invalidate()
            End If
        End Sub

        Private Sub AttachToNearestParentThemeSource()
            _parentThemeSource = FindNearestParentThemeSource()

            If _parentThemeSource IsNot Nothing Then
                AddHandler _parentThemeSource.ResolvedThemeChanged, AddressOf OnParentResolvedThemeChanged
            End If
        End Sub

        Private Sub DetachFromParentThemeSource()
            If _parentThemeSource Is Nothing Then Exit Sub

            RemoveHandler _parentThemeSource.ResolvedThemeChanged, AddressOf OnParentResolvedThemeChanged
            _parentThemeSource = Nothing
        End Sub

        ''' <summary>
        ''' Walks past non-DRAVOLIO containers such as panels. The nearest DRAVOLIO ancestor wins even when it
        ''' is not the direct parent.
        ''' </summary>
        Private Function FindNearestParentThemeSource() As DRAVOLIOWinControlBase
            ' At the top of the tree the loop ends with Nothing, and ResolveTheme then uses the
            ' global theme.
            Dim current As Control = Me.Parent

            While current IsNot Nothing
                Dim ownerControl = TryCast(current, DRAVOLIOWinControlBase)
                If ownerControl IsNot Nothing Then
                    Return ownerControl
                End If

                current = current.Parent
            End While

            Return Nothing
        End Function

        Private Sub OnParentResolvedThemeChanged(sender As Object, e As EventArgs)
            ' With an override set or AutoTheme off, the ancestor plays no part in resolution, so
            ' its changes are ignored.
            If _themeOverride IsNot Nothing Then Exit Sub
            If Not _autoTheme Then Exit Sub

            RefreshResolvedTheme(True)
        End Sub

        Private Sub OnThemeManagerCurrentChanged(newTheme As IAppTheme)
            If _disposed Then Exit Sub
            If _themeOverride IsNot Nothing Then Exit Sub
            ' With AutoTheme off and no override, the global theme is used directly.
            If Not _autoTheme Then
                RefreshResolvedTheme(True)
                Exit Sub
            End If
            ' With an ancestor source attached, a global change reaches this control through the
            ' ancestor's ResolvedThemeChanged, so refreshing here would be redundant.
            If _parentThemeSource IsNot Nothing Then Exit Sub

            RefreshResolvedTheme(True)
        End Sub

        Private Function ResolveTheme() As IAppTheme
            If _themeOverride IsNot Nothing Then
                Return _themeOverride
            End If

            ' An ancestor that has not resolved a theme yet is skipped in favour of the global
            ' theme.
            If _autoTheme AndAlso
            _parentThemeSource IsNot Nothing AndAlso
            _parentThemeSource.ResolvedTheme IsNot Nothing Then

                Return _parentThemeSource.ResolvedTheme
            End If

            ThemeManager.EnsureInitializedCore()
            Return ThemeManager.CurrentCore
        End Function

        Private Sub RefreshResolvedTheme(requestInvalidate As Boolean)
            Dim resolved = ResolveTheme()
            ' If nothing resolves, the previously resolved theme stays in place.
            If resolved Is Nothing Then Exit Sub

            ' A refresh that resolves the same instance does not invalidate the host and raises no
            ' event, but still repaints when requestInvalidate is True.
            Dim themeChanged = Not ReferenceEquals(_resolvedTheme, resolved)
            _resolvedTheme = resolved

            If themeChanged Then
                _themeHost.Invalidate()
                RaiseEvent ResolvedThemeChanged(Me, EventArgs.Empty)
            End If

            If requestInvalidate Then
                RequestSurfaceInvalidate()
            End If
        End Sub

        Private Sub EnsureThemeSnapshot()
            Dim targetDpiScale = GetDpiScale()

            ' Scale changes are detected within a 0.001 tolerance. Example: at DeviceDpi 144 the
            ' scale is 1.5, which differs from -1, so the host is invalidated; repeat paints at
            ' 144 change nothing, and a move to 96 (scale 1.0) invalidates again.
            If Math.Abs(_lastDpiScale - targetDpiScale) > 0.001F Then
                _lastDpiScale = targetDpiScale
                _themeHost.Invalidate()
            End If

            If _resolvedTheme Is Nothing Then
                RefreshResolvedTheme(False)
                ' If resolution still fails, no snapshot is built and the context stays as it was.
                If _resolvedTheme Is Nothing Then Exit Sub
            End If

            _themeHost.EnsureWithResolvedTheme(targetDpiScale, _resolvedTheme)
        End Sub

        Private Function GetDpiScale() As Single
            ' 96 DPI is scale 1.0; for example 120 gives 1.25, and a non-positive DeviceDpi falls
            ' back to 1.0.
            If DeviceDpi > 0 Then
                Return DeviceDpi / 96.0F
            End If

            Return 1.0F
        End Function

        ''' <summary>
        ''' Handles the base Load event with an empty body, so nothing runs at load time.
        ''' </summary>
        Private Sub DRAVOLIOWinControlBase_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        End Sub

    End Class

End Namespace
