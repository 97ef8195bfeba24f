' Turns a toggle switch's pixel bounds, dpi, label, pressed and checked state into track, thumb,
' label and clickable rectangles. Token sizes in DIP are scaled by the dpi; the track sits at the
' left edge, centred vertically, and the thumb sits inside it at the end chosen by the checked
' state. Only the clickable rectangle depends on the label, whose width is measured with the
' context's body typography when one is present. Each call builds a new LayoutInfo, and both
' overloads end in the dpi overload.
Imports SkiaSharp
Imports ZenleNor.General
Imports ZenleNor.TextRendering
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components
''' <summary>
''' Shared geometry of <see cref="DRAVOLIOToggleSwitch"/>: ToggleSwitchPainter draws from it and the
''' switch hit-tests against it, so the painted track and the clickable area cannot drift.
''' </summary>
Friend NotInheritable Class ToggleSwitchLayoutHelper

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Hit-test entry: the dpi comes from the context, and a null context counts as dpi 1.
    ''' </summary>
    Friend Shared Function BuildLayout(ByVal ctx As JalriRexContext, ByVal boundsPx As SKRect, ByVal text As String, ByVal isPressed As Boolean, ByVal isChecked As Boolean) As LayoutInfo
        Return BuildLayout(ctx, boundsPx, If(ctx Is Nothing, 1.0F, ctx.Dpi), text, isPressed, isChecked)
    End Function

    ''' <summary>
    ''' The dpi overload also lets a caller that already holds a dpi pass it straight in.
    ''' </summary>
    Friend Shared Function BuildLayout(ByVal ctx As JalriRexContext, ByVal boundsPx As SKRect, ByVal dpi As Single, ByVal text As String, ByVal isPressed As Boolean, ByVal isChecked As Boolean) As LayoutInfo
        ' Every token below is scaled by this checked dpi, never by the raw argument.
        dpi = PixelSnap.SafeDpi(dpi)
        Dim layout As New LayoutInfo()
        layout.Host = boundsPx
        layout.TrackRect = SKRect.Empty
        layout.ThumbRect = SKRect.Empty
        layout.TextRect = SKRect.Empty
        layout.InteractiveRect = SKRect.Empty
        ' Zero or negative bounds return at once with only Host set, so a hit test finds empty
        ' rectangles.
        If boundsPx.Width <= 0.0F OrElse boundsPx.Height <= 0.0F Then Return layout

        Dim toggleW As Single = ToggleSwitchTokens.Width * dpi
        Dim toggleH As Single = ToggleSwitchTokens.Height * dpi
        Dim labelGap As Single = ToggleSwitchTokens.LabelGap * dpi
        Dim pad As Single = ToggleSwitchTokens.TextPadRight * dpi

        Dim contentLeft As Single = boundsPx.Left
        Dim contentTop As Single = boundsPx.Top
        Dim contentRight As Single = boundsPx.Right

        ' For bounds from Top 0 to Bottom 40 and a track height of 20 px, the track runs from 10
        ' to 30 before snapping.
        Dim trackRect As New SKRect(contentLeft, boundsPx.MidY - (toggleH * 0.5F), contentLeft + toggleW, boundsPx.MidY + (toggleH * 0.5F))
        trackRect = PixelSnap.SnapRectHalf(trackRect)

        Dim knobInset As Single = ToggleSwitchTokens.ThumbInset * dpi
        If isPressed Then knobInset += ToggleSwitchTokens.ThumbPressedExtraInset * dpi
        ' Pressing adds inset, so the thumb shrinks while held; the floor of 2 px keeps a thumb
        ' when the insets eat the track height.
        Dim thumbDiameter As Single = Math.Max(2.0F, trackRect.Height - (knobInset * 2.0F))
        Dim thumbY As Single = trackRect.MidY - (thumbDiameter * 0.5F)
        ' Checked puts the thumb against the right end of the track, unchecked against the left.
        Dim thumbX As Single = If(isChecked,
            trackRect.Right - knobInset - thumbDiameter,
            trackRect.Left + knobInset)
        Dim thumbRect As New SKRect(thumbX, thumbY, thumbX + thumbDiameter, thumbY + thumbDiameter)
        ' Both rectangles are half-pixel snapped, and the thumb is derived from the already
        ' snapped track.
        thumbRect = PixelSnap.SnapRectHalf(thumbRect)

        Dim textRect As New SKRect(trackRect.Right + labelGap, contentTop, contentRight - pad, boundsPx.Bottom)

        ' The clickable area is the track plus the measured label and the padding, clamped into
        ' the bounds; without a label it ends at the track.
        Dim interactiveRight As Single = trackRect.Right
        If Not String.IsNullOrWhiteSpace(text) Then
            interactiveRight = textRect.Left + MeasureTextWidthPx(ctx, text, dpi) + pad
        End If
        ' A measured end of 300 px in bounds that end at 250 becomes 250.
        interactiveRight = Math.Min(Math.Max(boundsPx.Left, interactiveRight), boundsPx.Right)

        layout.TrackRect = trackRect
        layout.ThumbRect = thumbRect
        layout.TextRect = textRect
        layout.InteractiveRect = New SKRect(boundsPx.Left, boundsPx.Top, interactiveRight, boundsPx.Bottom)
        Return layout
    End Function

    Private Shared Function MeasureTextWidthPx(ByVal ctx As JalriRexContext, ByVal text As String, ByVal dpi As Single) As Single
        If ctx IsNot Nothing AndAlso ctx.Typography IsNot Nothing Then
            ' The paint is disposed on leaving the Using block, and a negative measured width
            ' counts as 0.
            Using paint As SKPaint = ctx.Typography.CreatePaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, SKColors.Black)
                If paint IsNot Nothing Then Return Math.Max(0.0F, DRAVOLIOShapedText.MeasureWidth(text, paint))
            End Using
        End If

        ' Without typography the width is estimated at 7 DIP per character.
        Return text.Length * ToggleSwitchTokens.FallbackCharacterWidth * dpi
    End Function

    ''' <summary>
    ''' All rectangles are in pixels, the same space as the bounds passed in.
    ''' </summary>
    Friend Structure LayoutInfo
        Friend Host As SKRect
        Friend TrackRect As SKRect
        Friend ThumbRect As SKRect
        Friend TextRect As SKRect
        Friend InteractiveRect As SKRect
    End Structure

End Class
End Namespace
