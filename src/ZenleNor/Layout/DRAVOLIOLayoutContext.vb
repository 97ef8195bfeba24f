' Carries the measurement inputs for one layout scope: logical bounds, density, DPI scale, theme,
' a diagnostics bag and the integration context they came from. The convenience constructor builds
' an integration context through the gateway and chains to the main constructor, which reads
' density, scale and theme back out of it. WithBounds and ToSizeContext pass the same integration
' context and diagnostics bag along, so every context derived from one root reports into a single
' bag.
Imports SkiaSharp
Imports ZenleNor.Theming

Namespace ZenleNor.Layout

''' <summary>
''' Immutable scoped layout-measurement/placement context.
''' Layout passes derive a child context from the parent context when entering containers,
''' virtual modes, popups, or nested authored surfaces.
''' The context is measurement state only; it is not paint state and not an ambient root owner.
''' </summary>
Friend NotInheritable Class DRAVOLIOLayoutContext
    Friend ReadOnly Property BoundsLogical As SKRect
    Friend ReadOnly Property Density As DRAVOLIOControlDensity
    Friend ReadOnly Property DpiScale As Single
    Friend ReadOnly Property ThemeContext As JalriRexContext
    Friend ReadOnly Property Diagnostics As DRAVOLIOSizeLayoutDiagnosticBag

    Friend ReadOnly Property IntegrationContext As DRAVOLIOSizeLayoutIntegrationContext

    ''' <summary>
    ''' Density, scale and theme are not stored directly; they go through
    ''' DRAVOLIOSizeLayoutIntegrationGateway.Create, and the stored values are whatever the
    ''' resulting integration context reports.
    ''' </summary>
    Friend Sub New(boundsLogical As SKRect,
                   Optional density As DRAVOLIOControlDensity = DRAVOLIOControlDensity.Default,
                   Optional dpiScale As Single = 1.0F,
                   Optional themeContext As JalriRexContext = Nothing,
                   Optional diagnostics As DRAVOLIOSizeLayoutDiagnosticBag = Nothing)
        Me.New(boundsLogical,
               DRAVOLIOSizeLayoutIntegrationGateway.Create(themeContext, density, dpiScale, Nothing),
               diagnostics)
    End Sub

    Friend Sub New(boundsLogical As SKRect,
                   integrationContext As DRAVOLIOSizeLayoutIntegrationContext,
                   Optional diagnostics As DRAVOLIOSizeLayoutDiagnosticBag = Nothing)
        ' A Nothing integration context falls back to DRAVOLIOSizeLayoutIntegrationContext.Empty,
        ' so the derived properties below are always read from a non-Nothing context.
        Dim ctx As DRAVOLIOSizeLayoutIntegrationContext = If(integrationContext, DRAVOLIOSizeLayoutIntegrationContext.Empty)
        Me.BoundsLogical = SafeRect(boundsLogical)
        Me.Density = ctx.Density
        Me.DpiScale = ctx.DpiScale
        Me.ThemeContext = ctx.ThemeContext
        ' A new bag is created only when none is passed in; WithBounds and ToSizeContext hand
        ' Me.Diagnostics on, so derived contexts share this one.
        Me.Diagnostics = If(diagnostics, New DRAVOLIOSizeLayoutDiagnosticBag())
        Me.IntegrationContext = ctx
    End Sub

    Friend ReadOnly Property AvailableSize As SKSize
        Get
            If BoundsLogical.IsEmpty Then Return SKSize.Empty
            Return New SKSize(BoundsLogical.Width, BoundsLogical.Height)
        End Get
    End Property

    Friend Function ToSizeContext(availableSize As SKSize) As DRAVOLIOSizeContext
        Return New DRAVOLIOSizeContext(availableSize, IntegrationContext, Me.Diagnostics)
    End Function

    Friend Function WithBounds(bounds As SKRect) As DRAVOLIOLayoutContext
        Return New DRAVOLIOLayoutContext(bounds, IntegrationContext, Me.Diagnostics)
    End Function

    ''' <summary>
    ''' Bounds with any NaN edge or a negative extent collapse to SKRect.Empty; for example, Left 10
    ''' and Right 4 give a width of -6. NaN needs its own check because a comparison such as Width
    ''' &lt; 0 is false for NaN.
    ''' </summary>
    Friend Shared Function SafeRect(rect As SKRect) As SKRect
        If rect.IsEmpty Then Return SKRect.Empty
        If Single.IsNaN(rect.Left) OrElse Single.IsNaN(rect.Top) OrElse Single.IsNaN(rect.Right) OrElse Single.IsNaN(rect.Bottom) Then Return SKRect.Empty
        If rect.Width < 0F OrElse rect.Height < 0F Then Return SKRect.Empty
        Return rect
    End Function

End Class

End Namespace
