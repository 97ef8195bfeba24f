' Holds the layout output for one panel shell, in pixels: outer rectangle and radius, header band,
' content area and the header part slots, plus whether a header was laid out. The layout engine
' fills it, and the renderer and hit testing read it. Parts that were not laid out are
' SKRect.Empty, and no member can be changed after construction.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace JalriRex.Rendering
    Friend NotInheritable Class DRAVOLIOPanelShellResult
        Private _BaseRectPx As SKRect
        Public ReadOnly Property BaseRectPx As SKRect
            Get
                Return Me._BaseRectPx
            End Get
        End Property

        Private _RadiusPx As Single
        Public ReadOnly Property RadiusPx As Single
            Get
                Return Me._RadiusPx
            End Get
        End Property

        Private _HeaderRectPx As SKRect
        Public ReadOnly Property HeaderRectPx As SKRect
            Get
                Return Me._HeaderRectPx
            End Get
        End Property

        Private _ContentRectPx As SKRect
        Public ReadOnly Property ContentRectPx As SKRect
            Get
                Return Me._ContentRectPx
            End Get
        End Property

        Private _HeaderIconRectPx As SKRect
        Public ReadOnly Property HeaderIconRectPx As SKRect
            Get
                Return Me._HeaderIconRectPx
            End Get
        End Property

        Private _HeaderTitleRectPx As SKRect
        Public ReadOnly Property HeaderTitleRectPx As SKRect
            Get
                Return Me._HeaderTitleRectPx
            End Get
        End Property

        Private _HeaderSubtitleRectPx As SKRect
        Public ReadOnly Property HeaderSubtitleRectPx As SKRect
            Get
                Return Me._HeaderSubtitleRectPx
            End Get
        End Property

        Private _HeaderCloseRectPx As SKRect
        Public ReadOnly Property HeaderCloseRectPx As SKRect
            Get
                Return Me._HeaderCloseRectPx
            End Get
        End Property

        Private _HasHeader As Boolean
        Public ReadOnly Property HasHeader As Boolean
            Get
                Return Me._HasHeader
            End Get
        End Property


        ''' <summary>
        ''' Shared result for missing specs or panels with no usable area; every rectangle is empty,
        ''' the radius is 0 and HasHeader is False.
        ''' </summary>
        Public Shared ReadOnly Empty As New DRAVOLIOPanelShellResult(SKRect.Empty, 0.0F, SKRect.Empty, SKRect.Empty, SKRect.Empty, SKRect.Empty, SKRect.Empty, SKRect.Empty, False)

        Friend Sub New(baseRectPx As SKRect,
                       radiusPx As Single,
                       headerRectPx As SKRect,
                       contentRectPx As SKRect,
                       headerIconRectPx As SKRect,
                       headerTitleRectPx As SKRect,
                       headerSubtitleRectPx As SKRect,
                       headerCloseRectPx As SKRect,
                       hasHeader As Boolean)
            Me._BaseRectPx = baseRectPx
            Me._RadiusPx = radiusPx
            Me._HeaderRectPx = headerRectPx
            Me._ContentRectPx = contentRectPx
            Me._HeaderIconRectPx = headerIconRectPx
            Me._HeaderTitleRectPx = headerTitleRectPx
            Me._HeaderSubtitleRectPx = headerSubtitleRectPx
            Me._HeaderCloseRectPx = headerCloseRectPx
            Me._HasHeader = hasHeader
        End Sub

        ''' <summary>
        ''' Tests the most specific region first, since the close button lies inside the header band
        ''' and must win over it. Points in the shell's padding outside the header, or beyond the
        ''' shell, return None.
        ''' </summary>
        Public Function HitTest(pointPx As SKPoint) As DRAVOLIOPanelShellHitTarget
            If Not HeaderCloseRectPx.IsEmpty AndAlso HeaderCloseRectPx.Contains(pointPx.X, pointPx.Y) Then Return DRAVOLIOPanelShellHitTarget.CloseButton
            If Not HeaderRectPx.IsEmpty AndAlso HeaderRectPx.Contains(pointPx.X, pointPx.Y) Then Return DRAVOLIOPanelShellHitTarget.Header
            If Not ContentRectPx.IsEmpty AndAlso ContentRectPx.Contains(pointPx.X, pointPx.Y) Then Return DRAVOLIOPanelShellHitTarget.Content
            Return DRAVOLIOPanelShellHitTarget.None
        End Function
    End Class

End Namespace
