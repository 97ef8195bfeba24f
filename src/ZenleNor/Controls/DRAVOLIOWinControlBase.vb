' A WinForms base control that paints through a docked Skia child surface and keeps one resolved
' theme that subclasses draw with. Each surface paint goes to HandleSurfacePaint, which re-finds
' the nearest ancestor of the same base type, re-resolves the theme and refreshes the theme host
' for the current DPI. Only then does it call the subclass RenderControl with the host's context.
' When a control's resolved theme reference changes, it raises ResolvedThemeChanged, and child
' controls of this type listen for it, so one change reaches the whole tree. Global theme changes
' come in through a ThemeManager event.
Imports System.ComponentModel
Imports ZenleNor.Architecture
Imports ZenleNor.Diagnostics
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Namespace ZenleNor.Controls

    ''' <summary>
    ''' Base class for all DRAVOLIO-authored WinForms controls.
    ''' 
    ''' Theme precedence is explicit:
    ''' 1. non-null ThemeOverride
    ''' 2. ParentResolvedTheme when AutoTheme = True
    ''' 3. ThemeManager.CurrentCore
    ''' 
    ''' Controls render through a child native-handled SKControl host so Skia
    ''' can own its own backing layer instead of sharing the designer surface.
    ''' 
    ''' Subclass responsibility:
    ''' - implement RenderControl
    ''' - keep theme resolution canonical
    ''' - request native-host invalidation after external mutation
    ''' </summary>
    <ToolboxItem(False)>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Partial Public MustInherit Class DRAVOLIOWinControlBase
        Inherits UserControl
        Implements IMASArchitecturalComponent

        ''' <summary>
        ''' Forwards every Skia paint to the owning control. The owner is required because each
        ''' paint dereferences it.
        ''' </summary>
        Private NotInheritable Class SurfaceHost
            Inherits SKControl

            Private ReadOnly _owner As DRAVOLIOWinControlBase

            Friend Sub New(owner As DRAVOLIOWinControlBase)
                If owner Is Nothing Then
                    Throw New ArgumentNullException(NameOf(owner))
                End If
                _owner = owner

                ' These are the same paint styles as the outer control. Both layers skip the
                ' default background erase and draw double-buffered.
                SetStyle(ControlStyles.UserPaint Or
                         ControlStyles.ResizeRedraw Or
                         ControlStyles.SupportsTransparentBackColor Or
                         ControlStyles.AllPaintingInWmPaint Or
                         ControlStyles.OptimizedDoubleBuffer, True)

                BackColor = Color.Transparent
                TabStop = False
            End Sub

            ''' <summary>
            ''' Left empty so the default BackColor fill is not drawn under the Skia output.
            ''' </summary>
            Protected Overrides Sub OnPaintBackground(pevent As PaintEventArgs)
                ' No-op.
            End Sub

            Protected Overrides Sub OnPaintSurface(e As SKPaintSurfaceEventArgs)
                ' The base call runs first, so handlers attached to the SKControl PaintSurface
                ' event run before the owner renders.
                MyBase.OnPaintSurface(e)
                _owner.HandleSurfacePaint(e)
            End Sub
        End Class

        ''' <summary>
        ''' Checked by SetSize, painting, invalidation and the global theme handler, which all do
        ''' nothing once it is set.
        ''' </summary>
        Private _disposed As Boolean
        Private ReadOnly _surfaceHost As SurfaceHost
        Private ReadOnly _themeHost As ThemeHost

        Private _autoTheme As Boolean = True
        Private _themeOverride As IMASAppTheme
        Private _resolvedTheme As IMASAppTheme

        Private _parentThemeSource As DRAVOLIOWinControlBase

        ''' <summary>
        ''' A negative start value makes the first EnsureThemeSnapshot see a difference above 0.001,
        ''' so the theme host is always invalidated on first use.
        ''' </summary>
        Private _lastDpiScale As Single = -1.0F
        Private _sizeIntent As DRAVOLIOSize = DRAVOLIOSize.Default

        Protected Sub New()
            ' ThemeManager is initialized before anything reads CurrentCore, including the
            ' RefreshResolvedTheme call at the end of this constructor.
            ThemeManager.EnsureInitializedCore()

            SetStyle(ControlStyles.UserPaint Or
                     ControlStyles.ResizeRedraw Or
                     ControlStyles.SupportsTransparentBackColor Or
                     ControlStyles.AllPaintingInWmPaint Or
                     ControlStyles.OptimizedDoubleBuffer, True)

            BackColor = Color.Transparent
            DoubleBuffered = True
            TabStop = False

            ' This must be created before RefreshResolvedTheme runs, because a theme change calls
            ' _themeHost.Invalidate.
            _themeHost = New ThemeHost()
            _surfaceHost = New SurfaceHost(Me) With {
                .Dock = DockStyle.Fill,
                .TabStop = False,
                .BackColor = Color.Transparent
            }

            Controls.Add(_surfaceHost)
            ' The surface starts at the back, so child controls that subclasses add stay visible
            ' above the Skia drawing.
            _surfaceHost.SendToBack()

            AddHandler ThemeManager.CurrentChangedCore, AddressOf OnThemeManagerCurrentChanged

            ' A freshly built control has no Parent yet, so this usually finds no source and the
            ' global theme is used. The real attachment happens in OnParentChanged.
            AttachToNearestParentThemeSource()
            RefreshResolvedTheme(requestInvalidate:=False)
        End Sub

#Region "Theming"

        <Category("ZenleNor")>
        <Description("When enabled, the control resolves its theme automatically from local override, parent DRAVOLIO control, then ThemeManager.Current.")>
        <DefaultValue(True)>
        Public Property AutoTheme As Boolean
            Get
                Return _autoTheme
            End Get
            Set(value As Boolean)
                ' Setting the same value returns early, so it causes no theme refresh or repaint.
                If _autoTheme = value Then
                    Return
                End If

                _autoTheme = value
                RefreshResolvedTheme(requestInvalidate:=True)
            End Set
        End Property

        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property ThemeOverride As IMASAppTheme
            Get
                Return _themeOverride
            End Get
            Set(value As IMASAppTheme)
                ' The comparison is by reference. Setting Nothing clears the override, and
                ' resolution falls back to the parent source or the global theme.
                If ReferenceEquals(_themeOverride, value) Then
                    Return
                End If

                _themeOverride = value
                RefreshResolvedTheme(requestInvalidate:=True)
            End Set
        End Property

        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public ReadOnly Property ResolvedTheme As IMASAppTheme
            Get
                Return _resolvedTheme
            End Get
        End Property

        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Protected ReadOnly Property ThemeContextValue As JalriRexContext
            Get
                ' The snapshot is brought up to date for the current DPI and theme before the
                ' context is read. If reading the context fails, this returns Nothing, so callers
                ' must handle Nothing.
                EnsureThemeSnapshot()

                Try
                    Return _themeHost.Context
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "ThemeContextValue")
                    Return Nothing
                End Try
            End Get
        End Property

#End Region

        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Protected ReadOnly Property SurfaceHostControl As Control
            Get
                Return _surfaceHost
            End Get
        End Property

        ''' <summary>
        ''' Returns the control's current intrinsic size intent, normalized.
        ''' 
        ''' The control consumes it through its intrinsic sizing authority when implemented.
        ''' 
        ''' Only concrete controls should implement IMASIntrinsicSizeContract.
        ''' Containers should participate in layout rather than invent content sizes.
        ''' </summary>
        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public ReadOnly Property SizeIntent As DRAVOLIOSize
            Get
                ' The stored value is normalized again on every read.
                Return DRAVOLIOSize.Normalize(_sizeIntent)
            End Get
        End Property

        ''' <summary>
        ''' Stores the desired size intent and immediately seeds the native
        ''' WinForms control size when intrinsic sizing is available.
        ''' 
        ''' Runtime layout still belongs to the parent container. The Size write is
        ''' the standard WinForms seed path for children whose AutoSize is disabled.
        ''' </summary>
        Public Function SetSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOWinControlBase
            ' After disposal the control returns itself unchanged, so chained calls still work.
            If _disposed Then
                Return Me
            End If

            Dim normalizedSize As DRAVOLIOSize = DRAVOLIOSize.Normalize(sizeIntent)
            _sizeIntent = normalizedSize

            Dim sizingContract As IMASIntrinsicSizeContract =
                TryCast(Me, IMASIntrinsicSizeContract)

            If sizingContract IsNot Nothing Then
                ' Measurement uses unbounded width and height, default density and scale 1.0, so
                ' the result is the content's natural size without DPI scaling.
                Dim result As DRAVOLIOSizeResult = sizingContract.MeasureIntrinsicSize(
                    New DRAVOLIOSizeContext(
                        New SKSize(
                            Single.PositiveInfinity,
                            Single.PositiveInfinity),
                        DRAVOLIOControlDensity.Default,
                        1.0F,
                        Nothing),
                    normalizedSize)

                ' Without a usable result, Size is left alone, but the intent is still stored and
                ' a repaint is still requested.
                If result IsNot Nothing AndAlso result.HasUsableDesiredSize Then
                    Size = New Size(
                        ToWinFormsPixels(result.DesiredSize.Width),
                        ToWinFormsPixels(result.DesiredSize.Height))
                End If
            End If

            RequestSurfaceInvalidate()

            Return Me
        End Function

        ''' <summary>
        ''' This and the other With methods below are fluent aliases that pass a preset intent to
        ''' SetSize and return the same instance.
        ''' </summary>
        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOWinControlBase
            Return SetSize(sizeIntent)
        End Function

        Public Function WithDefaultSize() As DRAVOLIOWinControlBase
            Return SetSize(DRAVOLIOSize.Default)
        End Function

        Public Function WithCompactSize() As DRAVOLIOWinControlBase
            Return SetSize(DRAVOLIOSize.Compact)
        End Function

        Public Function WithLargeSize() As DRAVOLIOWinControlBase
            Return SetSize(DRAVOLIOSize.Large)
        End Function

        Public Function WithFillWidthSize() As DRAVOLIOWinControlBase
            Return SetSize(DRAVOLIOSize.FillWidth)
        End Function

        Public Function WithHugContentSize() As DRAVOLIOWinControlBase
            Return SetSize(DRAVOLIOSize.HugContent)
        End Function

        Private Shared Function ToWinFormsPixels(value As Single) As Integer
            ' Non-finite sizes map to 0.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 0
            End If

            ' Finite values round up with a floor of 1. For example, 23.2 becomes 24, while 0.3
            ' and -5 both become 1.
            Return Math.Max(1, CInt(Math.Ceiling(value)))
        End Function

        ''' <summary>
        ''' Renders the control's content onto the surface host's canvas
        ''' using the resolved theme context.
        ''' </summary>
        Protected MustOverride Sub RenderControl(
            canvas As SKCanvas,
            info As SKImageInfo,
            ctx As JalriRexContext
        )

#Region "Lifecycle"

        Protected Overrides Sub OnCreateControl()
            MyBase.OnCreateControl()
            ' An ancestor may have been re-parented without this control's Parent changing, so the
            ' source is checked again here.
            SyncParentThemeSource()
            RefreshResolvedTheme(requestInvalidate:=False)
        End Sub

        Protected Overrides Sub OnParentChanged(e As EventArgs)
            ' The handler is detached before Parent changes, so the old source stops notifying
            ' this control. Re-attaching afterwards without this step would leave a second
            ' subscription.
            DetachFromParentThemeSource()
            MyBase.OnParentChanged(e)
            AttachToNearestParentThemeSource()
            RefreshResolvedTheme(requestInvalidate:=True)
        End Sub

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            RefreshResolvedTheme(requestInvalidate:=False)
        End Sub

        Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
            MyBase.OnControlAdded(e)

            ' The surface host itself is skipped. Its z-order is handled in the constructor.
            If e Is Nothing OrElse e.Control Is Nothing OrElse ReferenceEquals(e.Control, _surfaceHost) Then
                Return
            End If

            ' Each newly added child goes above the surface, and the surface goes back to the
            ' bottom.
            e.Control.BringToFront()
            _surfaceHost.SendToBack()
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            RequestSurfaceInvalidate()
        End Sub

        Protected Overrides Sub OnPaintBackground(pevent As PaintEventArgs)
            ' No-op: the surface host owns effective background rendering.
        End Sub

#End Region

#Region "Paint"

        Private Sub HandleSurfacePaint(e As SKPaintSurfaceEventArgs)
            ' A paint without a surface, or on a disposed control, draws nothing.
            If _disposed OrElse e Is Nothing OrElse e.Surface Is Nothing Then
                Return
            End If

            ' These run on every paint because an ancestor can be re-parented without
            ' OnParentChanged firing on this control.
            SyncParentThemeSource()
            RefreshResolvedTheme(requestInvalidate:=False)
            EnsureThemeSnapshot()

            Dim ctx As JalriRexContext = Nothing
            Try
                ctx = _themeHost.Context
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "HandleSurfacePaint")
                Return
            End Try

            ' If the theme host produced no context, the frame is skipped and RenderControl is not
            ' called.
            If ctx Is Nothing Then
                Return
            End If

            RenderControl(e.Surface.Canvas, e.Info, ctx)
        End Sub

        Protected Sub RequestSurfaceInvalidate()
            If _disposed Then
                Return
            End If

            ' The surface host is invalidated first because it does the actual drawing. The
            ' control itself is invalidated only when the surface has no handle, and nothing
            ' happens when neither has a handle.
            If _surfaceHost IsNot Nothing AndAlso Not _surfaceHost.IsDisposed AndAlso _surfaceHost.IsHandleCreated Then
                _surfaceHost.Invalidate()
                Return
            End If

            If IsHandleCreated Then
                Invalidate()
            End If
        End Sub

#End Region

#Region "Theme Resolution"

        Private Sub AttachToNearestParentThemeSource()
            _parentThemeSource = FindNearestParentThemeSource()
            If _parentThemeSource IsNot Nothing Then
                AddHandler _parentThemeSource.ResolvedThemeChanged, AddressOf OnParentResolvedThemeChanged
            End If
        End Sub

        Private Sub DetachFromParentThemeSource()
            If _parentThemeSource IsNot Nothing Then
                RemoveHandler _parentThemeSource.ResolvedThemeChanged, AddressOf OnParentResolvedThemeChanged
                _parentThemeSource = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Reattaches when the nearest theme source has changed through an ancestor's parent.
        ''' </summary>
        Private Sub SyncParentThemeSource()
            ' Nothing changes while the same ancestor is still the nearest one.
            If ReferenceEquals(_parentThemeSource, FindNearestParentThemeSource()) Then
                Return
            End If
            DetachFromParentThemeSource()
            AttachToNearestParentThemeSource()
        End Sub

        ''' <summary>
        ''' Walks past ancestors of other types to the nearest DRAVOLIOWinControlBase, and returns
        ''' Nothing when there is none.
        ''' </summary>
        Private Function FindNearestParentThemeSource() As DRAVOLIOWinControlBase
            Dim node As Control = Parent
            While node IsNot Nothing
                Dim candidate As DRAVOLIOWinControlBase = TryCast(node, DRAVOLIOWinControlBase)
                If candidate IsNot Nothing Then
                    Return candidate
                End If
                node = node.Parent
            End While
            Return Nothing
        End Function

        Private Sub OnParentResolvedThemeChanged(sender As Object, e As EventArgs)
            ' With an override set, or with AutoTheme off, ResolveTheme ignores the parent, so its
            ' changes have no effect here.
            If _themeOverride IsNot Nothing Then
                Return
            End If
            If Not _autoTheme Then
                Return
            End If
            RefreshResolvedTheme(requestInvalidate:=True)
        End Sub

        Private Sub OnThemeManagerCurrentChanged(newTheme As IMASAppTheme)
            If _disposed Then
                Return
            End If
            If _themeOverride IsNot Nothing Then
                Return
            End If
            ' With AutoTheme off and no override, the global theme is used directly.
            If Not _autoTheme Then
                RefreshResolvedTheme(requestInvalidate:=True)
                Return
            End If
            ' With a parent source, the change reaches this control through that parent's
            ' ResolvedThemeChanged, if the parent's own theme changes.
            If _parentThemeSource IsNot Nothing Then
                Return
            End If
            RefreshResolvedTheme(requestInvalidate:=True)
        End Sub

        ''' <summary>
        ''' For example, with no override, AutoTheme on and a parent whose ResolvedTheme is set,
        ''' this returns the parent's theme. If the parent's ResolvedTheme is Nothing, it falls
        ''' through to the global theme.
        ''' </summary>
        Private Function ResolveTheme() As IMASAppTheme
            If _themeOverride IsNot Nothing Then
                Return _themeOverride
            End If

            If _autoTheme AndAlso _parentThemeSource IsNot Nothing AndAlso _parentThemeSource.ResolvedTheme IsNot Nothing Then
                Return _parentThemeSource.ResolvedTheme
            End If

            ThemeManager.EnsureInitializedCore()

            Return ThemeManager.CurrentCore
        End Function

        Private Sub RefreshResolvedTheme(requestInvalidate As Boolean)
            Dim resolved As IMASAppTheme = ResolveTheme()
            ' If nothing resolves, the previous theme stays in place and no event is raised.
            If resolved Is Nothing Then
                Return
            End If

            ' The event fires only when the reference changes. Invalidation is requested
            ' separately through requestInvalidate, so a caller can repaint even when the theme
            ' stays the same.
            Dim themeChanged As Boolean = Not ReferenceEquals(_resolvedTheme, resolved)
            _resolvedTheme = resolved

            If themeChanged Then
                _themeHost.Invalidate()
                RaiseEvent ResolvedThemeChanged(Me, EventArgs.Empty)
            End If

            If requestInvalidate Then
                RequestSurfaceInvalidate()
            End If
        End Sub

#End Region

#Region "Snapshot / Render Internals"

        Private Sub EnsureThemeSnapshot()
            Dim dpi As Single = GetDpiScale()
            ' The tolerance keeps tiny floating-point differences from rebuilding the snapshot.
            ' Moving from 1.0 to 1.25 invalidates it.
            If Math.Abs(_lastDpiScale - dpi) > 0.001F Then
                _lastDpiScale = dpi
                _themeHost.Invalidate()
            End If

            ' This covers a snapshot requested before any theme has resolved. If there is still no
            ' theme afterwards, the theme host is not updated.
            If _resolvedTheme Is Nothing Then
                RefreshResolvedTheme(requestInvalidate:=False)
                If _resolvedTheme Is Nothing Then
                    Return
                End If
            End If

            _themeHost.EnsureWithResolvedTheme(dpi, _resolvedTheme)
        End Sub

        Private Function GetDpiScale() As Single
            ' A Graphics object is created and released on every call, and this runs on every
            ' paint through EnsureThemeSnapshot.
            Using g As Graphics = CreateGraphics()
                If g.DpiX > 0 Then
                    ' 96 DPI is scale 1.0, so 120 gives 1.25 and 144 gives 1.5. A non-positive
                    ' DpiX falls back to 1.0.
                    Return g.DpiX / 96.0F
                End If
            End Using
            Return 1.0F
        End Function

#End Region

        Private Sub DRAVOLIOWinControlBase_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        End Sub

#Region "Events"

        ''' <summary>
        ''' Raised by RefreshResolvedTheme. Descendant controls of this type subscribe to it through
        ''' AttachToNearestParentThemeSource.
        ''' </summary>
        Friend Event ResolvedThemeChanged As EventHandler

#End Region

    End Class

End Namespace
