' Implements a card surface control that paints itself through a private painter and reports its
' size to the layout system. Every measurement entry point, including the layout participant,
' intrinsic size and surface layout interfaces, funnels into MeasureIntrinsicSize. That method
' settles an available size and hands off to the shared surface layout size resolver with the Card
' kind. The visual style and surface material key live in fields, and changing either requests a
' surface invalidate. RenderControl passes both fields to the painter on every draw. The With*
' methods change this same instance and return it, so calls can be chained.
Imports SkiaSharp
Imports ZenleNor.Composition
Imports ZenleNor.Architecture
Imports ZenleNor.Components
Imports ZenleNor.Diagnostics
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor
Imports ZenleNor.Theming

Namespace ZenleNor.Controls

    <System.ComponentModel.ToolboxItem(True)>
    <System.ComponentModel.DefaultProperty("VisualStyle")>
    <System.ComponentModel.DefaultEvent("Click")>
    Public NotInheritable Class DRAVOLIOCard
        Inherits DRAVOLIOWinControlBase
        Implements IMASIntrinsicSizeContract
        Implements IMASSurfaceLayoutContract
        Implements IMASLayoutParticipant

        ' === Static Fields ===
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOCard))

        ' === Instance Fields ===
        Private ReadOnly _painter As New CardPainter()
        ''' <summary>
        ''' Starts at Default, which matches the DefaultValue attribute on VisualStyle, so the
        ''' designer treats a new card as unchanged.
        ''' </summary>
        Private _visualStyle As DRAVOLIOCardVisualStyle = DRAVOLIOCardVisualStyle.Default
        ''' <summary>
        ''' The initial "auto" is stored without passing through the normalizer that the
        ''' SurfaceMaterial setter applies to every later value.
        ''' </summary>
        Private _surfaceMaterialKey As String = "auto"
        ''' <summary>
        ''' Keeps the painter from being disposed a second time when Dispose runs again.
        ''' </summary>
        Private _disposed As Boolean

        ' === Construction ===
        Public Sub New()
            MyBase.New()
            ' The card starts with an outer margin of 8 and an inner padding of 16, and the
            ' transparent back color lets only the painted card show.
            Margin = New System.Windows.Forms.Padding(8)
            Padding = New System.Windows.Forms.Padding(16)
            BackColor = Color.Transparent
        End Sub

        Public Shared Function Create() As DRAVOLIOCard
            Return New DRAVOLIOCard()
        End Function

        ' === Measurement ===
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize
            ' Preferred size is the DesiredSize from the same measurement that GetMinLayoutSize
            ' uses, taken with the control's current SizeIntent.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        ''' <summary>
        ''' The explicit interface member only forwards, so layout code and internal callers share
        ''' one measuring path.
        ''' </summary>
        Private Function IMASLayoutParticipant_GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return GetPreferredLayoutSize(context)
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize
            ' Same measurement as the preferred size, but returns its MinSize.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Function IMASLayoutParticipant_GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return GetMinLayoutSize(context)
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult
            ' The cast reaches the private explicit implementation. The single-argument overload
            ' passes an empty size, so the available size comes from the context, or is unbounded
            ' without one.
            Return DirectCast(Me, IMASSurfaceLayoutContract).MeasureSurfaceLayout(context, ResolveAvailableSurfaceSize(context), intent)
        End Function

        Private Function IMASIntrinsicSizeContract_MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Return MeasureIntrinsicSize(context, intent)
        End Function

        Private Function IMASSurfaceLayoutContract_MeasureSurfaceLayout(context As DRAVOLIOSizeContext, availableSize As SkiaSharp.SKSize, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASSurfaceLayoutContract.MeasureSurfaceLayout
            ' Callers that reach the interface directly may pass no context, so one is built from
            ' the available size.
            Dim resolvedContext = EnsureSurfaceSizeContext(context, availableSize)
            ' The Card kind picks the card rules inside the shared resolver, and no extra options
            ' are passed.
            Return DRAVOLIOSurfaceLayoutSizeResolver.Resolve(DRAVOLIOSurfaceLayoutKind.Card, resolvedContext, availableSize, intent, Nothing)
        End Function

        Private Shared Function EnsureSurfaceSizeContext(context As DRAVOLIOSizeContext, availableSize As SkiaSharp.SKSize) As DRAVOLIOSizeContext
            If context IsNot Nothing Then Return context
            ' The fallback context uses default density and 1.0, with its available size cleaned
            ' by the same rules as below.
            Return New DRAVOLIOSizeContext(ResolveAvailableSurfaceSize(Nothing, availableSize), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' Without a layout context the card is measured against infinite width and height,
            ' meaning no constraint.
            If context Is Nothing Then Return New DRAVOLIOSizeContext(New SkiaSharp.SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
            Return context.ToSizeContext(context.AvailableSize)
        End Function

        Private Shared Function ResolveAvailableSurfaceSize(context As DRAVOLIOSizeContext) As SkiaSharp.SKSize
            ' An empty size has zero width and height, which the overload treats as unset, so the
            ' context's own available size is used.
            Return ResolveAvailableSurfaceSize(context, SkiaSharp.SKSize.Empty)
        End Function

        ''' <summary>
        ''' Resolves each axis on its own. For example, availableSize (0, 300) with a context size
        ''' of (400, NaN) gives (400, 300), and an empty size with no context gives (+inf, +inf).
        ''' </summary>
        Private Shared Function ResolveAvailableSurfaceSize(context As DRAVOLIOSizeContext, availableSize As SkiaSharp.SKSize) As SkiaSharp.SKSize
            Dim resolvedWidth = availableSize.Width
            Dim resolvedHeight = availableSize.Height

            ' An explicit positive value, including positive infinity, wins. NaN, zero, negative
            ' or negative-infinite values defer to the context's width when there is a context.
            If Single.IsNaN(resolvedWidth) OrElse resolvedWidth <= 0.0F OrElse Single.IsNegativeInfinity(resolvedWidth) Then
                If context IsNot Nothing Then resolvedWidth = context.AvailableSize.Width
            End If

            If Single.IsNaN(resolvedHeight) OrElse resolvedHeight <= 0.0F OrElse Single.IsNegativeInfinity(resolvedHeight) Then
                If context IsNot Nothing Then resolvedHeight = context.AvailableSize.Height
            End If

            ' Still invalid after the fallback, or there was no context, so the axis becomes
            ' unbounded instead of passing a bad value to the resolver.
            If Single.IsNaN(resolvedWidth) OrElse resolvedWidth <= 0.0F OrElse Single.IsNegativeInfinity(resolvedWidth) Then
                resolvedWidth = Single.PositiveInfinity
            End If

            If Single.IsNaN(resolvedHeight) OrElse resolvedHeight <= 0.0F OrElse Single.IsNegativeInfinity(resolvedHeight) Then
                resolvedHeight = Single.PositiveInfinity
            End If

            Return New SkiaSharp.SKSize(resolvedWidth, resolvedHeight)
        End Function

        ' === Bounds ===
        Friend Overloads Sub SetBounds(bounds As SkiaSharp.SKRect)
            ' SKRect Width and Height are Right minus Left and Bottom minus Top, so the rectangle
            ' turns into origin plus size.
            SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
        End Sub

        Friend Overloads Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            ' Negative sizes are clamped to 0 before conversion. CInt rounds half to even, so an x
            ' of 10.5 becomes 10 and 11.5 becomes 12.
            MyBase.SetBounds(CInt(x), CInt(y), CInt(Math.Max(0.0F, width)), CInt(Math.Max(0.0F, height)))
        End Sub

        Friend Function WithBounds(bounds As SkiaSharp.SKRect) As DRAVOLIOCard
            Return WithBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOCard
            ' Changes this card's bounds in place and returns it for chaining, without creating a
            ' copy.
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Public Function WithVisualStyle(value As DRAVOLIOCardVisualStyle) As DRAVOLIOCard
            VisualStyle = value
            Return Me
        End Function

        Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOCard
            SurfaceMaterial = materialKey
            Return Me
        End Function

        <System.ComponentModel.Category("ZenleNor")>
        <System.ComponentModel.DefaultValue(GetType(DRAVOLIOCardVisualStyle), "Default")>
        <System.ComponentModel.Description("Card visual style.")>
        Public Property VisualStyle As DRAVOLIOCardVisualStyle
            Get
                Return _visualStyle
            End Get
            Set(value As DRAVOLIOCardVisualStyle)
                ' Assigning the same style again does nothing, which avoids needless repaints.
                If _visualStyle <> value Then
                    _visualStyle = value
                    RequestSurfaceInvalidate()
                End If
            End Set
        End Property

        <System.ComponentModel.Category("ZenleNor")>
        <System.ComponentModel.DefaultValue(GetType(String), "auto")>
        <System.ComponentModel.Description("Optional Surface Treatment material key. Auto preserves the current card visual.")>
        Public Property SurfaceMaterial As String
            Get
                Return _surfaceMaterialKey
            End Get
            Set(value As String)
                ' The value is normalized before it is compared, and the comparison ignores case.
                ' A value that differs only in letter case neither replaces the stored key nor
                ' repaints.
                Dim normalized As String = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
                If Not String.Equals(_surfaceMaterialKey, normalized, StringComparison.OrdinalIgnoreCase) Then
                    _surfaceMaterialKey = normalized
                    RequestSurfaceInvalidate()
                End If
            End Set
        End Property

        Protected Overrides Sub RenderControl(canvas As SkiaSharp.SKCanvas, info As SkiaSharp.SKImageInfo, ctx As JalriRexContext)
            ' Nothing is drawn without a canvas or context, or when the surface is 1 pixel or less
            ' in either dimension.
            If canvas Is Nothing OrElse info.Width <= 1 OrElse info.Height <= 1 OrElse ctx Is Nothing Then Return
            ' Clearing to transparent stops the previous frame from showing through where the
            ' painter leaves pixels untouched.
            canvas.Clear(SkiaSharp.SKColors.Transparent)
            Dim bounds As New SkiaSharp.SKRect(0, 0, info.Width, info.Height)
            ' The bounds cover the whole surface in pixels. DPI comes from the render context, and
            ' the style and material are read fresh on each draw.
            _painter.Draw(canvas, ctx, bounds, ctx.Dpi, _visualStyle, _surfaceMaterialKey)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' A repeated dispose only forwards to the base, so the painter is released at most
            ' once.
            If _disposed Then
                MyBase.Dispose(disposing)
                Return
            End If
            If disposing Then
                ' The painter is released only on an explicit dispose. A failure there is
                ' swallowed so that the flag is still set and the base dispose still runs.
                Try : _painter.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing) : End Try
            End If
            _disposed = True
            MyBase.Dispose(disposing)
        End Sub

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOCard
            ' SetSize belongs to the base class; this only adds chaining.
            SetSize(sizeIntent)
            Return Me
        End Function
    End Class
End Namespace
