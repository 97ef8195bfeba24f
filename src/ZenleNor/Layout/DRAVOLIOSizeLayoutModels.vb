' Immutable types describe how controls are sized. Size profiles pair a density with width, height
' and gap scale factors. Insets hold non-negative edge lengths and can shrink or grow rectangles.
' Sizing intents carry a scale-and-offset adjustment. Every constructor sanitizes its numbers, so
' NaN, infinite or out-of-range inputs become neutral values (scale 1, length or offset 0) instead
' of spreading through layout. Modifier methods return new instances rather than mutating, and
' shared instances back the named presets. A size context reads density, profile, DPI scale and
' theme from an integration context and pairs them with a sanitized available size for measuring.
Namespace ZenleNor.Layout
''' <summary>
''' Represents an DRAVOLIO control size profile.
''' </summary>
Public NotInheritable Class DRAVOLIOSizeProfile
    ''' <summary>
    ''' Each preset holds width, height and gap multipliers: Compact shrinks gaps most (0.82) and
    ''' TouchFriendly grows them most (1.18).
    ''' </summary>
    Private Shared ReadOnly _compact As New DRAVOLIOSizeProfile(DRAVOLIOSizeProfileKind.Compact, DRAVOLIOControlDensity.Compact, 0.94F, 0.88F, 0.82F)
    Private Shared ReadOnly _defaultValue As New DRAVOLIOSizeProfile(DRAVOLIOSizeProfileKind.Default, DRAVOLIOControlDensity.Default, 1.0F, 1.0F, 1.0F)
    Private Shared ReadOnly _comfortable As New DRAVOLIOSizeProfile(DRAVOLIOSizeProfileKind.Comfortable, DRAVOLIOControlDensity.Comfortable, 1.04F, 1.08F, 1.08F)
    ''' <summary>
    ''' Large reuses the Comfortable density, so density alone cannot tell Large from Comfortable;
    ''' FromDensity maps Comfortable back to the Comfortable preset and never returns Large.
    ''' </summary>
    Private Shared ReadOnly _large As New DRAVOLIOSizeProfile(DRAVOLIOSizeProfileKind.Large, DRAVOLIOControlDensity.Comfortable, 1.1F, 1.14F, 1.12F)
    Private Shared ReadOnly _touchFriendly As New DRAVOLIOSizeProfile(DRAVOLIOSizeProfileKind.TouchFriendly, DRAVOLIOControlDensity.TouchFriendly, 1.12F, 1.16F, 1.18F)

    Public Shared ReadOnly Property Compact As DRAVOLIOSizeProfile
        Get
            Return _compact
        End Get
    End Property

    Public Shared ReadOnly Property [Default] As DRAVOLIOSizeProfile
        Get
            Return _defaultValue
        End Get
    End Property

    Public Shared ReadOnly Property Comfortable As DRAVOLIOSizeProfile
        Get
            Return _comfortable
        End Get
    End Property

    Public Shared ReadOnly Property Large As DRAVOLIOSizeProfile
        Get
            Return _large
        End Get
    End Property

    Public Shared ReadOnly Property TouchFriendly As DRAVOLIOSizeProfile
        Get
            Return _touchFriendly
        End Get
    End Property

    Public ReadOnly Property Kind As DRAVOLIOSizeProfileKind
    Friend ReadOnly Property Density As DRAVOLIOControlDensity
    Friend ReadOnly Property WidthScale As Single
    Friend ReadOnly Property HeightScale As Single
    Friend ReadOnly Property GapScale As Single

    ''' <summary>
    ''' The constructor is private, so only the five presets exist; each scale still passes through
    ''' SanitizeScale.
    ''' </summary>
    Private Sub New(kind As DRAVOLIOSizeProfileKind, density As DRAVOLIOControlDensity, widthScale As Single, heightScale As Single, gapScale As Single)
        Me.Kind = kind
        Me.Density = density
        Me.WidthScale = SanitizeScale(widthScale)
        Me.HeightScale = SanitizeScale(heightScale)
        Me.GapScale = SanitizeScale(gapScale)
    End Sub

    ''' <summary>
    ''' Any kind not listed, including Default, falls back to the Default preset.
    ''' </summary>
    Public Shared Function FromKind(kind As DRAVOLIOSizeProfileKind) As DRAVOLIOSizeProfile
        Select Case kind
            Case DRAVOLIOSizeProfileKind.Compact
                Return Compact
            Case DRAVOLIOSizeProfileKind.Comfortable
                Return Comfortable
            Case DRAVOLIOSizeProfileKind.Large
                Return Large
            Case DRAVOLIOSizeProfileKind.TouchFriendly
                Return TouchFriendly
            Case Else
                Return [Default]
        End Select
    End Function

    Friend Shared Function FromDensity(density As DRAVOLIOControlDensity) As DRAVOLIOSizeProfile
        Select Case density
            Case DRAVOLIOControlDensity.Compact
                Return Compact
            Case DRAVOLIOControlDensity.Comfortable
                Return Comfortable
            Case DRAVOLIOControlDensity.TouchFriendly
                Return TouchFriendly
            Case Else
                Return [Default]
        End Select
    End Function

    ''' <summary>
    ''' Lets callers accept a null profile and treat it as Default.
    ''' </summary>
    Friend Shared Function Normalize(value As DRAVOLIOSizeProfile) As DRAVOLIOSizeProfile
        If value Is Nothing Then Return [Default]
        Return value
    End Function

    Private Shared Function SanitizeScale(value As Single) As Single
        ' Any non-finite or non-positive scale becomes 1, the neutral multiplier: 0 or -2 yields
        ' 1, while 0.5 is kept.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0 Then Return 1.0F
        Return value
    End Function
End Class

''' <summary>
''' Represents measured content inset.
''' </summary>
<ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
Public Structure DRAVOLIOLayoutInset
    Public Shared ReadOnly Property Empty As DRAVOLIOLayoutInset
        Get
            Return New DRAVOLIOLayoutInset(0.0F, 0.0F, 0.0F, 0.0F)
        End Get
    End Property

    Friend Shared Function All(value As Single) As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(value)
    End Function

    Public ReadOnly Property Left As Single
    Public ReadOnly Property Top As Single
    Public ReadOnly Property Right As Single
    Public ReadOnly Property Bottom As Single

    ''' <summary>
    ''' Uniform inset: all four edges get the same sanitized value.
    ''' </summary>
    Public Sub New(all As Single)
        Me.New(all, all, all, all)
    End Sub

    ''' <summary>
    ''' Each edge is sanitized on its own, so a negative or non-finite edge becomes 0 while the
    ''' others keep their values.
    ''' </summary>
    Public Sub New(left As Single, top As Single, right As Single, bottom As Single)
        Me.Left = Sanitize(left)
        Me.Top = Sanitize(top)
        Me.Right = Sanitize(right)
        Me.Bottom = Sanitize(bottom)
    End Sub

    ''' <summary>
    ''' Total inset across the width; the tile grid adds this to its measured content width.
    ''' </summary>
    Public ReadOnly Property Horizontal As Single
        Get
            Return Left + Right
        End Get
    End Property

    Public ReadOnly Property Vertical As Single
        Get
            Return Top + Bottom
        End Get
    End Property

    ''' <summary>
    ''' Shrinks a rectangle by the inset. When opposite insets exceed the size, the far edge is
    ''' pinned to the near one, giving zero width or height instead of a negative one. For example,
    ''' left 0 and right 10 with insets 8 and 8 give left 8 and right 2, which is then clamped to 8.
    ''' An empty input returns SKRect.Empty.
    ''' </summary>
    Friend Shared Function ApplyInside(bounds As SkiaSharp.SKRect, inset As DRAVOLIOLayoutInset) As SkiaSharp.SKRect
        If bounds.IsEmpty Then Return SkiaSharp.SKRect.Empty
        Dim left = bounds.Left + inset.Left
        Dim top = bounds.Top + inset.Top
        Dim right = bounds.Right - inset.Right
        Dim bottom = bounds.Bottom - inset.Bottom
        If right < left Then right = left
        If bottom < top Then bottom = top
        Return New SkiaSharp.SKRect(left, top, right, bottom)
    End Function

    ''' <summary>
    ''' Grows a rectangle outward by the inset; because insets are non-negative, the result is never
    ''' smaller. An empty input still yields SKRect.Empty rather than a rectangle made of the inset
    ''' alone.
    ''' </summary>
    Friend Shared Function ApplyOutside(bounds As SkiaSharp.SKRect, inset As DRAVOLIOLayoutInset) As SkiaSharp.SKRect
        If bounds.IsEmpty Then Return SkiaSharp.SKRect.Empty
        Return New SkiaSharp.SKRect(
            bounds.Left - inset.Left,
            bounds.Top - inset.Top,
            bounds.Right + inset.Right,
            bounds.Bottom + inset.Bottom)
    End Function

    Private Shared Function Sanitize(value As Single) As Single
        ' Non-finite values become 0 and negatives are clamped to 0, so every edge is a finite,
        ' non-negative length.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
        Return Math.Max(0.0F, value)
    End Function
End Structure

''' <summary>
''' Applies adjustments to a deterministic DRAVOLIO size model.
''' </summary>
<ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
Public NotInheritable Class DRAVOLIOSizeAdjustment
    ''' <summary>
    ''' ScaleFactor is always finite and positive; the offsets are finite but may be negative.
    ''' </summary>
    Public ReadOnly Property ScaleFactor As Single
    Public ReadOnly Property WidthOffset As Single
    Public ReadOnly Property HeightOffset As Single

    ''' <summary>
    ''' Identity adjustment with scale 1 and no offsets; every DRAVOLIOSize preset starts from it.
    ''' </summary>
    Private Shared ReadOnly _none As New DRAVOLIOSizeAdjustment(1.0F, 0.0F, 0.0F)

    Public Shared ReadOnly Property None As DRAVOLIOSizeAdjustment
        Get
            Return _none
        End Get
    End Property

    Private Sub New(scaleFactor As Single, widthOffset As Single, heightOffset As Single)
        Me.ScaleFactor = SanitizeScale(scaleFactor)
        Me.WidthOffset = SanitizeOffset(widthOffset)
        Me.HeightOffset = SanitizeOffset(heightOffset)
    End Sub

    ''' <summary>
    ''' Each With method copies the other two fields into a new instance, so chained calls build up
    ''' settings while the original stays unchanged. The new value replaces the old one rather than
    ''' adding to it: WithWidthOffset(4) then WithWidthOffset(2) leaves 2.
    ''' </summary>
    Friend Function WithScale(factor As Single) As DRAVOLIOSizeAdjustment
        Return New DRAVOLIOSizeAdjustment(factor, WidthOffset, HeightOffset)
    End Function

    Friend Function WithWidthOffset(delta As Single) As DRAVOLIOSizeAdjustment
        Return New DRAVOLIOSizeAdjustment(ScaleFactor, delta, HeightOffset)
    End Function

    Friend Function WithHeightOffset(delta As Single) As DRAVOLIOSizeAdjustment
        Return New DRAVOLIOSizeAdjustment(ScaleFactor, WidthOffset, delta)
    End Function

    Private Shared Function SanitizeScale(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0 Then Return 1.0F
        Return value
    End Function

    Private Shared Function SanitizeOffset(value As Single) As Single
        ' Unlike scales, offsets keep their sign; only NaN and infinities reset to 0.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
        Return value
    End Function
End Class

''' <summary>
''' DRAVOLIO sizing intent value with an optional adjustment.
''' </summary>
Public NotInheritable Class DRAVOLIOSize
    Public ReadOnly Property Kind As DRAVOLIOSizeIntentKind
    Public ReadOnly Property Adjustment As DRAVOLIOSizeAdjustment

    ''' <summary>
    ''' All presets carry the None adjustment; the modifier methods derive new instances from them.
    ''' </summary>
    Private Shared ReadOnly _defaultValue As New DRAVOLIOSize(DRAVOLIOSizeIntentKind.Default, DRAVOLIOSizeAdjustment.None)
    Private Shared ReadOnly _compactValue As New DRAVOLIOSize(DRAVOLIOSizeIntentKind.Compact, DRAVOLIOSizeAdjustment.None)
    Private Shared ReadOnly _largeValue As New DRAVOLIOSize(DRAVOLIOSizeIntentKind.Large, DRAVOLIOSizeAdjustment.None)
    Private Shared ReadOnly _fillWidthValue As New DRAVOLIOSize(DRAVOLIOSizeIntentKind.FillWidth, DRAVOLIOSizeAdjustment.None)
    Private Shared ReadOnly _hugContentValue As New DRAVOLIOSize(DRAVOLIOSizeIntentKind.HugContent, DRAVOLIOSizeAdjustment.None)

    Public Shared ReadOnly Property [Default] As DRAVOLIOSize
        Get
            Return _defaultValue
        End Get
    End Property

    Public Shared ReadOnly Property Compact As DRAVOLIOSize
        Get
            Return _compactValue
        End Get
    End Property

    Public Shared ReadOnly Property Large As DRAVOLIOSize
        Get
            Return _largeValue
        End Get
    End Property

    Public Shared ReadOnly Property FillWidth As DRAVOLIOSize
        Get
            Return _fillWidthValue
        End Get
    End Property

    Public Shared ReadOnly Property HugContent As DRAVOLIOSize
        Get
            Return _hugContentValue
        End Get
    End Property

    Private Sub New(kind As DRAVOLIOSizeIntentKind, adjustment As DRAVOLIOSizeAdjustment)
        Me.Kind = kind
        ' A null adjustment is replaced with None, so Adjustment is never null and the modifier
        ' methods can always call into it.
        Me.Adjustment = If(adjustment, DRAVOLIOSizeAdjustment.None)
    End Sub

    ''' <summary>
    ''' Returns a new size of the same kind. For example, Default.Scale(2).OffsetHeight(-4) gives
    ''' scale 2, height offset -4 and width offset 0, and leaves the Default preset untouched.
    ''' </summary>
    Public Function OffsetHeight(delta As Single) As DRAVOLIOSize
        Return New DRAVOLIOSize(Kind, Adjustment.WithHeightOffset(delta))
    End Function

    Public Function OffsetWidth(delta As Single) As DRAVOLIOSize
        Return New DRAVOLIOSize(Kind, Adjustment.WithWidthOffset(delta))
    End Function

    Public Function Scale(factor As Single) As DRAVOLIOSize
        Return New DRAVOLIOSize(Kind, Adjustment.WithScale(factor))
    End Function

    ''' <summary>
    ''' Maps null to the Default preset.
    ''' </summary>
    Friend Shared Function Normalize(value As DRAVOLIOSize) As DRAVOLIOSize
        If value Is Nothing Then Return [Default]
        Return value
    End Function
End Class

''' <summary>
''' Sizing context for Core control measure.
''' </summary>
<ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOSizeContext
    Public ReadOnly Property AvailableSize As SkiaSharp.SKSize
    Public ReadOnly Property Density As DRAVOLIOControlDensity
    Public ReadOnly Property SizeProfile As DRAVOLIOSizeProfile
    Public ReadOnly Property DpiScale As Single
    Public ReadOnly Property ThemeContext As Theming.JalriRexContext
    Friend ReadOnly Property Diagnostics As DRAVOLIOSizeLayoutDiagnosticBag
    Friend ReadOnly Property IntegrationContext As DRAVOLIOSizeLayoutIntegrationContext

    Friend Sub New(availableSize As SkiaSharp.SKSize,
                   Optional density As DRAVOLIOControlDensity = DRAVOLIOControlDensity.Default,
                   Optional dpiScale As Single = 1.0F,
                   Optional themeContext As Theming.JalriRexContext = Nothing)
        ' The convenience constructors build an integration context through the gateway, with no
        ' text measurement contract, and then defer to the main constructor.
        Me.New(availableSize, DRAVOLIOSizeLayoutIntegrationGateway.Create(themeContext, density, dpiScale, CType(Nothing, IMASTextMeasureContract)), Nothing)
    End Sub

    Friend Sub New(availableSize As SkiaSharp.SKSize,
                   sizeProfile As DRAVOLIOSizeProfile,
                   Optional dpiScale As Single = 1.0F,
                   Optional themeContext As Theming.JalriRexContext = Nothing)
        ' A null profile is normalized to Default before it reaches the gateway.
        Me.New(availableSize, DRAVOLIOSizeLayoutIntegrationGateway.Create(themeContext, DRAVOLIOSizeProfile.Normalize(sizeProfile), dpiScale, CType(Nothing, IMASTextMeasureContract)), Nothing)
    End Sub

    Friend Sub New(availableSize As SkiaSharp.SKSize,
                   integrationContext As DRAVOLIOSizeLayoutIntegrationContext,
                   Optional diagnostics As DRAVOLIOSizeLayoutDiagnosticBag = Nothing)
        ' A null integration context falls back to Empty. Density, profile, DPI scale and theme
        ' are all read from the integration context rather than passed separately.
        Dim integration = If(integrationContext, DRAVOLIOSizeLayoutIntegrationContext.Empty)
        ' Available width and height may stay positive infinity, meaning unbounded; NaN and
        ' negatives become 0.
        Me.AvailableSize = New SkiaSharp.SKSize(SanitizeLength(availableSize.Width, True), SanitizeLength(availableSize.Height, True))
        Me.Density = integration.Density
        Me.SizeProfile = integration.SizeProfile
        Me.DpiScale = integration.DpiScale
        Me.ThemeContext = integration.ThemeContext
        ' A fresh diagnostic bag is created when none is supplied, so Diagnostics is never null.
        Me.Diagnostics = If(diagnostics, New DRAVOLIOSizeLayoutDiagnosticBag())
        Me.IntegrationContext = integration
    End Sub

    ''' <summary>
    ''' Clamps a length to a usable value: -5 or NaN gives 0 and 120 stays 120. Positive infinity
    ''' stays infinite only when allowInfinity is True; otherwise it becomes 0.
    ''' </summary>
    Friend Shared Function SanitizeLength(value As Single, allowInfinity As Boolean) As Single
        If Single.IsNaN(value) OrElse value < 0.0F Then Return 0.0F
        If Single.IsPositiveInfinity(value) Then
            If allowInfinity Then Return Single.PositiveInfinity
            Return 0.0F
        End If
        If Single.IsNegativeInfinity(value) Then Return 0.0F
        Return value
    End Function
End Class
End Namespace
