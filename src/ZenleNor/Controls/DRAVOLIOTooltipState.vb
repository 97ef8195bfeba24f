Imports SkiaSharp

Namespace ZenleNor.Controls
    ''' <summary>
    ''' Internal runtime state model for DRAVOLIOTooltip.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltipState

        ''' <summary>
        ''' This is set when a pending show elapses and cleared on hide. Placement hysteresis
        ''' applies only while it is true.
        ''' </summary>
        Friend IsOpen As Boolean

        ''' <summary>Animated opacity value of the tooltip.</summary>
        Friend Opacity As Single = 0.0F

        ''' <summary>Requested target opacity for the next paint.</summary>
        Friend TargetOpacity As Single = 0.0F

        ' --------------------------------------------------------------------------------
        ' HOVER STATE (client coords)
        ' --------------------------------------------------------------------------------

        ''' <summary>Internal runtime semantic state.</summary>
        Friend WantsVisible As Boolean

        Friend AnchorClientPx As SKPoint
        ''' <summary>
        ''' The timeline eases this toward AnchorClientPx, and layout reads it in place of the raw
        ''' anchor.
        ''' </summary>
        Friend SmoothAnchorClientPx As SKPoint
        Friend HasAnchor As Boolean

        Friend LastPointerClientPx As SKPoint

        ''' <summary>
        ''' Optional control-provided hover target rect in client pixels.
        ''' This is used to prevent tooltip/control ping-pong while still keeping
        ''' the visible tooltip fully outside the control bounds.
        ''' </summary>
        Friend HoverRectClientPx As SKRect = SKRect.Empty
        Friend HasHoverRect As Boolean

        ' --------------------------------------------------------------------------------
        ' SHAPE / LAYOUT
        ' --------------------------------------------------------------------------------

        Friend LastPanelRectPx As SKRect = SKRect.Empty
        ''' <summary>
        ''' The initial value is Top, so the first placement tries Top and then Bottom.
        ''' </summary>
        Friend LastPlacement As DRAVOLIOTooltip.TooltipPlacement = DRAVOLIOTooltip.TooltipPlacement.Top

        Friend LastTextMaxWidthPx As Single = 0.0F

        ' --------------------------------------------------------------------------------
        ' PENDING SHOW / HIDE STATE
        ' --------------------------------------------------------------------------------

        Friend PendingShow As Boolean
        Friend PendingShowText As String = String.Empty
        ''' <summary>
        ''' A MinValue timestamp makes a pending flag that was set without a start time count as
        ''' already elapsed.
        ''' </summary>
        Friend PendingShowStartedUtc As DateTime = DateTime.MinValue

        Friend PendingHide As Boolean
        Friend PendingHideStartedUtc As DateTime = DateTime.MinValue

        ''' <summary>
        ''' Text currently being rendered by the tooltip.
        ''' </summary>
        Friend VisibleText As String = String.Empty

        ''' <summary>
        ''' Screen pixels (Form/Monitor).Container client area (for screen-anchor),
        ''' or owner client bounds (for client-anchor).
        ''' </summary>
        Friend ViewportBoundsPx As SKRect = SKRect.Empty
        Friend HasViewportBoundsPx As Boolean

        ''' <summary>
        ''' This resets to hidden with no anchor, text or cached geometry. LastPlacement, the hover
        ''' rect, the viewport and the pending flags are kept.
        ''' </summary>
        Friend Sub CompleteHiddenState()
            IsOpen = False
            TargetOpacity = 0.0F
            Opacity = 0.0F
            VisibleText = String.Empty
            PendingShowText = String.Empty
            LastPanelRectPx = SKRect.Empty
            LastTextMaxWidthPx = 0.0F
            AnchorClientPx = SKPoint.Empty
            SmoothAnchorClientPx = SKPoint.Empty
            LastPointerClientPx = SKPoint.Empty
            HasAnchor = False
        End Sub


        ''' <summary>
        ''' Clears cached client-hover target rectangles owned by DRAVOLIOTooltip.
        ''' </summary>
        Friend Sub ClearHoverRect()
            HasHoverRect = False
            HoverRectClientPx = SKRect.Empty
        End Sub

        ''' <summary>
        ''' Stores the current viewport bounds used for layout and clamping.
        ''' Caller decides what this rectangle represents.
        ''' </summary>
        Friend Sub SetViewportBoundsPx(boundsPx As SKRect)
            ' Bounds of 1 px or less count as absent, matching the threshold the layout engine
            ' applies.
            If boundsPx.IsEmpty OrElse
               boundsPx.Width <= 1.0F OrElse
               boundsPx.Height <= 1.0F Then
                HasViewportBoundsPx = False
                ViewportBoundsPx = SKRect.Empty
                Return
            End If

            HasViewportBoundsPx = True
            ViewportBoundsPx = boundsPx
        End Sub

        Friend Sub ClearViewportBoundsPx()
            HasViewportBoundsPx = False
            ViewportBoundsPx = SKRect.Empty
        End Sub

        ''' <summary>
        ''' Returns the current tooltip text used for layout and rendering.
        ''' </summary>
        Friend Function GetRenderedTooltipText() As String
            ' Visible text takes priority. Pending text is used only while a show is pending, so
            ' the panel can be measured before it opens.
            If Not String.IsNullOrWhiteSpace(VisibleText) Then
                Return VisibleText
            End If

            If PendingShow Then
                Return PendingShowText
            End If

            Return String.Empty
        End Function

    End Class
End Namespace
