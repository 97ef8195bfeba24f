' Describes the content region of a panel shell. It owns one group box configuration for its whole
' lifetime, and ApplyPadding takes its padding off a bounds rectangle. The shortcut methods switch
' that single group box on with a content body or scrollable placement, or turn it off.
' ScrollbarEdgeInsetPx is only stored here.
Option Strict On

Imports ZenleNor.Controls
Imports SkiaSharp

Namespace ZenleNor.Application
    Friend NotInheritable Class DRAVOLIOApplicationPanelShellContentSection

        ''' <summary>
        ''' Created once and read-only, so the GroupBox property and all the shortcut methods act on
        ''' the same instance, and their settings build up.
        ''' </summary>
        Private ReadOnly _groupBox As New DRAVOLIOApplicationPanelShellContentGroupBox()


        Friend Sub New()
        End Sub


        Friend ReadOnly Property GroupBox As DRAVOLIOApplicationPanelShellContentGroupBox
            Get
                Return _groupBox
            End Get
        End Property

        ''' <summary>
        ''' Returns the group box so the caller can chain further settings onto it.
        ''' </summary>
        Friend Function UseGroupBox(Optional title As String = Nothing) As DRAVOLIOApplicationPanelShellContentGroupBox
            Return _groupBox.UseForContentBody(title)
        End Function

        Friend Function UseScrollableGroupBox(Optional title As String = Nothing) As DRAVOLIOApplicationPanelShellContentGroupBox
            Return _groupBox.UseForScrollableArea(title)
        End Function

        Friend Sub DisableGroupBox()
            _groupBox.Disable()
        End Sub


        ' Lề bên trong vùng chung (nội dung trước GroupBox)
        Friend Property PaddingLeftPx As Single = 0

        Friend Property PaddingTopPx As Single = 0

        Friend Property PaddingRightPx As Single = 0

        Friend Property PaddingBottomPx As Single = 0

        ' Khoảng cách từ mép GroupBox đến thanh scrollbar.
        Friend Property ScrollbarEdgeInsetPx As Single = 6


        Friend Sub SetPadding(allPx As Single)
            Me.SetPadding(allPx, allPx, allPx, allPx)
        End Sub

        Friend Sub SetPadding(horizontalPx As Single, verticalPx As Single)
            Me.SetPadding(horizontalPx, verticalPx, horizontalPx, verticalPx)
        End Sub

        ''' <summary>
        ''' Math.Max turns negative values into 0. Unlike the group box setters, no fallback is
        ''' applied to other values.
        ''' </summary>
        Friend Sub SetPadding(leftPx As Single, topPx As Single, rightPx As Single, bottomPx As Single)
            PaddingLeftPx = Math.Max(0.0F, leftPx)
            PaddingTopPx = Math.Max(0.0F, topPx)
            PaddingRightPx = Math.Max(0.0F, rightPx)
            PaddingBottomPx = Math.Max(0.0F, bottomPx)
        End Sub

        ''' <summary>
        ''' An empty input is returned unchanged. Example: (0,0,400,300) with 16 px on every side
        ''' gives (16,16,384,284). Any positive width and height is accepted, unlike the group box's
        ''' limit of more than 1 px.
        ''' </summary>
        Friend Function ApplyPadding(boundsPx As SKRect) As SKRect
            If boundsPx.IsEmpty Then Return boundsPx

            ' The values are clamped again here because the properties can be assigned directly,
            ' bypassing SetPadding.
            Dim result = New SKRect(
                boundsPx.Left + Math.Max(0.0F, PaddingLeftPx),
                boundsPx.Top + Math.Max(0.0F, PaddingTopPx),
                boundsPx.Right - Math.Max(0.0F, PaddingRightPx),
                boundsPx.Bottom - Math.Max(0.0F, PaddingBottomPx))

            If result.Right <= result.Left OrElse result.Bottom <= result.Top Then
                Return SKRect.Empty
            End If

            Return result
        End Function

    End Class
End Namespace
