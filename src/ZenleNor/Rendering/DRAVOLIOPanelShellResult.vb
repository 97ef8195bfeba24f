' Holds the pixel-space geometry of one panel shell and maps a pointer position to the part of the
' shell it falls in. The geometry is the outer rect, the corner radius, the header and content
' areas, and the header's icon, title, subtitle and close slots. Instances are immutable, and
' Empty stands for a shell with no geometry.
Option Strict On

Imports SkiaSharp

Namespace ZenleNor.Rendering

Friend NotInheritable Class DRAVOLIOPanelShellResult

    ''' <summary>
    ''' Every rect is empty, the radius is 0 and there is no header, so HitTest on this instance
    ''' always returns None.
    ''' </summary>
    Friend Shared ReadOnly Empty As New DRAVOLIOPanelShellResult(SKRect.Empty,
                                                            0.0F,
                                                            SKRect.Empty,
                                                            SKRect.Empty,
                                                            SKRect.Empty,
                                                            SKRect.Empty,
                                                            SKRect.Empty,
                                                            SKRect.Empty,
                                                            False)

    Friend ReadOnly Property BaseRectPx As SKRect
    Friend ReadOnly Property RadiusPx As Single

    Friend ReadOnly Property HeaderRectPx As SKRect
    Friend ReadOnly Property ContentRectPx As SKRect

    Friend ReadOnly Property HeaderIconRectPx As SKRect
    Friend ReadOnly Property HeaderTitleRectPx As SKRect
    Friend ReadOnly Property HeaderSubtitleRectPx As SKRect
    Friend ReadOnly Property HeaderCloseRectPx As SKRect

    ''' <summary>
    ''' Stored as its own flag; HitTest does not read it and relies on empty header rects instead.
    ''' </summary>
    Friend ReadOnly Property HasHeader As Boolean

    Friend Sub New(baseRectPx As SKRect,
                   radiusPx As Single,
                   headerRectPx As SKRect,
                   contentRectPx As SKRect,
                   headerIconRectPx As SKRect,
                   headerTitleRectPx As SKRect,
                   headerSubtitleRectPx As SKRect,
                   headerCloseRectPx As SKRect,
                   hasHeader As Boolean)
        Me.BaseRectPx = baseRectPx
        Me.RadiusPx = radiusPx

        Me.HeaderRectPx = headerRectPx
        Me.ContentRectPx = contentRectPx

        Me.HeaderIconRectPx = headerIconRectPx
        Me.HeaderTitleRectPx = headerTitleRectPx
        Me.HeaderSubtitleRectPx = headerSubtitleRectPx
        Me.HeaderCloseRectPx = headerCloseRectPx

        Me.HasHeader = hasHeader
    End Sub

    ''' <summary>
    ''' The order of tests sets precedence: the close rect is checked before the header rect, so a
    ''' point inside both reports CloseButton rather than Header. Empty rects never match, and a
    ''' point outside every rect gives None.
    ''' </summary>
    Friend Function HitTest(pointPx As SKPoint) As DRAVOLIOPanelShellHitTarget
        If Not HeaderCloseRectPx.IsEmpty AndAlso HeaderCloseRectPx.Contains(pointPx.X, pointPx.Y) Then
            Return DRAVOLIOPanelShellHitTarget.CloseButton
        End If

        If Not HeaderRectPx.IsEmpty AndAlso HeaderRectPx.Contains(pointPx.X, pointPx.Y) Then
            Return DRAVOLIOPanelShellHitTarget.Header
        End If

        If Not ContentRectPx.IsEmpty AndAlso ContentRectPx.Contains(pointPx.X, pointPx.Y) Then
            Return DRAVOLIOPanelShellHitTarget.Content
        End If

        Return DRAVOLIOPanelShellHitTarget.None
    End Function

End Class

End Namespace
