' Turns a panel shell spec and a resolved component contract into the pixel rectangles a renderer
' draws into: the outer bounds and corner radius, an optional header band, the content area below
' it, and the icon, title, subtitle and close-button slots inside the header. Measure is the entry
' point. It scales dip values by dpi, snaps every rectangle through PixelSnap.SnapRectHalf, and
' passes the header to ResolveHeaderParts only once the header band has real height. The private
' resolvers map size and density to dip amounts, mostly from PanelShellTokens, and keep no state,
' so the result depends only on the arguments.
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.General

Namespace ZenleNor.Rendering

    Friend NotInheritable Class DRAVOLIOPanelShellLayoutEngine

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A null spec or a degenerate area yields DRAVOLIOPanelShellResult.Empty instead of
        ''' throwing. A null contract throws, but only when a spec was given, because the spec check
        ''' comes first.
        ''' </summary>
        Friend Shared Function Measure(dpi As Single,
                                        spec As DRAVOLIOPanelShellSpec,
                                        contract As DRAVOLIOResolvedComponentContract) As DRAVOLIOPanelShellResult

            If spec Is Nothing Then Return DRAVOLIOPanelShellResult.Empty

            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If

            ' Runs before any measuring, so a contract that fails this check ends the call without
            ' producing a partial result.
            contract.AssertConsumable()

            ' dpi is used as the dip-to-pixel multiplier for every later value, so SafeDpi is
            ' applied before the first multiplication.
            dpi = PixelSnap.SafeDpi(dpi)

            Dim baseRect As SKRect = PixelSnap.SnapRectHalf(spec.BoundsPx)

            ' Bounds with under one pixel of area are treated as nothing to lay out.
            If Not PixelSnap.HasArea(baseRect, 1.0F) Then
                Return DRAVOLIOPanelShellResult.Empty
            End If

            Dim radiusPx As Single =
                DRAVOLIORadiusResolver.ResolveSurfacePx(
                contract,
                baseRect,
                dpi)

            ' A missing header is replaced by the disabled None spec, so the code below needs no
            ' null checks.
            Dim header As DRAVOLIOPanelShellHeaderSpec = If(spec.Header, DRAVOLIOPanelShellHeaderSpec.None)
            Dim hasHeader As Boolean = header.IsEnabled
            Dim headerRect As SKRect = SKRect.Empty

            If hasHeader Then
                Dim headerHeight As Single = ResolveHeaderHeightDip(header.Size, header.Density) * dpi
                ' The header can take at most 45% of the panel height. For example, a scaled
                ' height of 48 px in a 100 px tall panel becomes 45 px, leaving the rest for
                ' content.
                headerHeight = Math.Min(headerHeight, Math.Max(0.0F, baseRect.Height * 0.45F))

                ' A band of one pixel or less is dropped. headerRect stays empty, no header parts
                ' are resolved, and the result reports no header even though the spec enabled one.
                If headerHeight > 1.0F Then
                    headerRect = PixelSnap.SnapRectHalf(
                    New SKRect(baseRect.Left, baseRect.Top, baseRect.Right, baseRect.Top + headerHeight))
                End If
            End If

            Dim padL As Single = 0.0F
            Dim padT As Single = 0.0F
            Dim padR As Single = 0.0F
            Dim padB As Single = 0.0F

            ' Content padding follows the panel's own density, which can differ from the header's
            ' density.
            ResolveContentPadding(spec, dpi, padL, padT, padR, padB)

            ' Top padding is measured from the bottom of the header band when one exists,
            ' otherwise from the panel top.
            Dim contentTop As Single =
                If(headerRect.IsEmpty,
                   baseRect.Top + padT,
                   headerRect.Bottom + padT)

            Dim contentRect As SKRect =
                PixelSnap.SnapRectHalf(
                New SKRect(
                    baseRect.Left + padL,
                    contentTop,
                    baseRect.Right - padR,
                    baseRect.Bottom - padB))

            ' Content left with under one pixel of area is reported as SKRect.Empty. This happens,
            ' for example, when padding exceeds the panel size.
            If Not PixelSnap.HasArea(contentRect, 1.0F) Then
                contentRect = SKRect.Empty
            End If

            Dim iconRect As SKRect = SKRect.Empty
            Dim titleRect As SKRect = SKRect.Empty
            Dim subtitleRect As SKRect = SKRect.Empty
            Dim closeRect As SKRect = SKRect.Empty

            If hasHeader AndAlso
               Not headerRect.IsEmpty Then

                ResolveHeaderParts(
                    headerRect,
                    header,
                    dpi,
                    iconRect,
                    titleRect,
                    subtitleRect,
                    closeRect)

            End If

            ' The last argument is True only when a header was requested and its band survived the
            ' height checks.
            Return New DRAVOLIOPanelShellResult(
            baseRect,
            radiusPx,
            headerRect,
            contentRect,
            iconRect,
            titleRect,
            subtitleRect,
            closeRect,
            hasHeader AndAlso Not headerRect.IsEmpty)
        End Function

        ''' <summary>
        ''' Fills the header from both edges inward: the close button takes the right end, the icon
        ''' takes the left, and the text gets the space between them, with one gap after each. The
        ''' ByRef outputs are left untouched for parts that are not shown, so they must be passed in
        ''' as empty.
        ''' </summary>
        Private Shared Sub ResolveHeaderParts(headerRect As SKRect,
                                              header As DRAVOLIOPanelShellHeaderSpec,
                                              dpi As Single,
                                              ByRef iconRect As SKRect,
                                              ByRef titleRect As SKRect,
                                              ByRef subtitleRect As SKRect,
                                              ByRef closeRect As SKRect)

            Dim r As SKRect = headerRect
            If r.IsEmpty Then Exit Sub

            Dim padX As Single = ResolveHeaderSidePaddingDip(header.Density) * dpi
            Dim gap As Single = ResolveHeaderGapDip(header.Density) * dpi

            Dim closeSize As Single = ResolveCloseSizeDip(header.Density) * dpi
            Dim iconSize As Single = ResolveIconSizeDip(header.Size, header.Density) * dpi

            Dim x As Single = r.Left + padX
            Dim right As Single = r.Right - padX

            If header.ShowCloseButton Then
                closeRect =
                PixelSnap.SnapRectHalf(
                    New SKRect(
                        right - closeSize,
                        r.MidY - (closeSize * 0.5F),
                        right,
                        r.MidY + (closeSize * 0.5F)))

                ' Moving the right limit inward keeps the text area clear of the close button.
                right = closeRect.Left - gap
            End If

            If header.ShowIcon Then
                iconRect =
                PixelSnap.SnapRectHalf(
                    New SKRect(
                        x,
                        r.MidY - (iconSize * 0.5F),
                        x + iconSize,
                        r.MidY + (iconSize * 0.5F)))

                ' Example at dpi 1 with Normal size and density: the icon is 26 dip wide and
                ' starts at the side padding, so the text starts 26 dip plus one gap further
                ' right.
                x = iconRect.Right + gap
            End If

            Dim textRect As SKRect =
                PixelSnap.SnapRectHalf(
                    New SKRect(x, r.Top, right, r.Bottom))

            ' When the icon and close button leave no room, the method returns with title and
            ' subtitle still empty. Any icon and close rects already assigned are kept.
            If textRect.Width <= 1.0F OrElse
               textRect.Height <= 1.0F Then
                Exit Sub
            End If

            Select Case header.Layout
                Case DRAVOLIOPanelShellHeaderLayout.IconTitleSubtitle,
                     DRAVOLIOPanelShellHeaderLayout.TitleSubtitle
                    ' Two-line layouts stack the title above the subtitle, centred vertically.
                    ' Example at dpi 1 with a text height of 50: the title is max(18, 24) = 24,
                    ' the subtitle is max(14, 17) = 17, the total is 41, so the block starts 20.5
                    ' px above the middle.
                    Dim titleH As Single = Math.Max(18.0F * dpi, textRect.Height * 0.48F)
                    Dim subtitleH As Single = Math.Max(14.0F * dpi, textRect.Height * 0.34F)
                    Dim totalH As Single = titleH + subtitleH
                    Dim textY As Single = (textRect.MidY - (totalH * 0.5F))
                    titleRect =
                    PixelSnap.SnapRectHalf(
                        New SKRect(
                            textRect.Left,
                            textY,
                            textRect.Right,
                            textY + titleH))

                    subtitleRect =
                    PixelSnap.SnapRectHalf(
                        New SKRect(
                            textRect.Left,
                            textY + titleH,
                            textRect.Right,
                            textY + titleH + subtitleH))

                Case Else
                    titleRect = textRect
                    subtitleRect = SKRect.Empty
            End Select
        End Sub

        ''' <summary>
        ''' The base height comes from the size token. Compact density subtracts 4 dip, Comfortable
        ''' adds 4, and the result is floored at 0.
        ''' </summary>
        Private Shared Function ResolveHeaderHeightDip(size As DRAVOLIOPanelShellHeaderSize,
                                                       density As DRAVOLIOPanelShellDensity) As Single

            Dim value As Single

            Select Case size
                Case DRAVOLIOPanelShellHeaderSize.None
                    value = 0.0F

                Case DRAVOLIOPanelShellHeaderSize.Thin
                    value = ZenleNor.Values.PanelShellTokens.HeaderThinHeightDip

                Case DRAVOLIOPanelShellHeaderSize.Compact
                    value = ZenleNor.Values.PanelShellTokens.HeaderCompactHeightDip

                Case DRAVOLIOPanelShellHeaderSize.Normal
                    value = ZenleNor.Values.PanelShellTokens.HeaderNormalHeightDip

                Case DRAVOLIOPanelShellHeaderSize.Comfortable
                    value = ZenleNor.Values.PanelShellTokens.HeaderComfortableHeightDip

                Case DRAVOLIOPanelShellHeaderSize.Hero
                    value = ZenleNor.Values.PanelShellTokens.HeaderHeroHeightDip

                Case Else
                    value = ZenleNor.Values.PanelShellTokens.HeaderNormalHeightDip
            End Select

            Select Case density
                Case DRAVOLIOPanelShellDensity.Compact
                    value -= 4.0F

                Case DRAVOLIOPanelShellDensity.Comfortable
                    value += 4.0F
            End Select

            Return Math.Max(0.0F, value)
        End Function

        ''' <summary>
        ''' Each side is resolved on its own. A negative dip value, which is how
        ''' DRAVOLIOPanelShellPadding stores theme default, takes the density default, while zero is
        ''' kept as an explicit zero. Example at dpi 2 with Symmetric(8, -1): left and right become
        ''' 16 px, and top and bottom become twice the density's PaddingY token.
        ''' </summary>
        Private Shared Sub ResolveContentPadding(spec As DRAVOLIOPanelShellSpec,
                                                 dpi As Single,
                                                 ByRef l As Single,
                                                 ByRef t As Single,
                                                 ByRef r As Single,
                                                 ByRef b As Single)

            Dim defaultX As Single
            Dim defaultY As Single

            Select Case spec.Density
                Case DRAVOLIOPanelShellDensity.Compact
                    defaultX = ZenleNor.Values.PanelShellTokens.PaddingXCompactDip
                    defaultY = ZenleNor.Values.PanelShellTokens.PaddingYCompactDip

                Case DRAVOLIOPanelShellDensity.Comfortable
                    defaultX = ZenleNor.Values.PanelShellTokens.PaddingXComfortableDip
                    defaultY = ZenleNor.Values.PanelShellTokens.PaddingYComfortableDip

                Case Else
                    defaultX = ZenleNor.Values.PanelShellTokens.PaddingXNormalDip
                    defaultY = ZenleNor.Values.PanelShellTokens.PaddingYNormalDip
            End Select

            l = (If(spec.Padding.LeftDip >= 0.0F, spec.Padding.LeftDip, defaultX)) * dpi
            t = (If(spec.Padding.TopDip >= 0.0F, spec.Padding.TopDip, defaultY)) * dpi
            r = (If(spec.Padding.RightDip >= 0.0F, spec.Padding.RightDip, defaultX)) * dpi
            b = (If(spec.Padding.BottomDip >= 0.0F, spec.Padding.BottomDip, defaultY)) * dpi
        End Sub

        ''' <summary>
        ''' Horizontal inset of the icon and close button from the header edges, chosen by header
        ''' density.
        ''' </summary>
        Private Shared Function ResolveHeaderSidePaddingDip(density As DRAVOLIOPanelShellDensity) As Single
            Select Case density
                Case DRAVOLIOPanelShellDensity.Compact
                    Return ZenleNor.Values.PanelShellTokens.HeaderEdgeCompactDip

                Case DRAVOLIOPanelShellDensity.Comfortable
                    Return ZenleNor.Values.PanelShellTokens.HeaderEdgeComfortableDip

                Case Else
                    Return ZenleNor.Values.PanelShellTokens.HeaderEdgeNormalDip
            End Select
        End Function

        ''' <summary>
        ''' Spacing placed after the icon and before the close button, chosen by header density.
        ''' </summary>
        Private Shared Function ResolveHeaderGapDip(density As DRAVOLIOPanelShellDensity) As Single
            Select Case density
                Case DRAVOLIOPanelShellDensity.Compact
                    Return ZenleNor.Values.PanelShellTokens.HeaderGapCompactDip

                Case DRAVOLIOPanelShellDensity.Comfortable
                    Return ZenleNor.Values.PanelShellTokens.HeaderGapComfortableDip

                Case Else
                    Return ZenleNor.Values.PanelShellTokens.HeaderGapNormalDip
            End Select
        End Function

        ''' <summary>
        ''' The close button is a square of 26, 30 or 34 dip for Compact, Normal and Comfortable
        ''' density; any other density gets the Normal size.
        ''' </summary>
        Private Shared Function ResolveCloseSizeDip(density As DRAVOLIOPanelShellDensity) As Single
            Select Case density
                Case DRAVOLIOPanelShellDensity.Compact
                    Return 26.0F

                Case DRAVOLIOPanelShellDensity.Comfortable
                    Return 34.0F

                Case Else
                    Return 30.0F
            End Select
        End Function

        ''' <summary>
        ''' Side of the icon square: 18, 22, 26, 30 or 38 dip for Thin through Hero, with None and
        ''' unknown sizes using 26. Compact density then takes off 2 dip and Comfortable adds 2, and
        ''' the result is never below 12 dip. Example: Comfortable size at Compact density gives 28
        ''' dip.
        ''' </summary>
        Private Shared Function ResolveIconSizeDip(size As DRAVOLIOPanelShellHeaderSize,
                                                   density As DRAVOLIOPanelShellDensity) As Single

            Dim sizeDip As Single

            Select Case size
                Case DRAVOLIOPanelShellHeaderSize.Thin
                    sizeDip = 18.0F

                Case DRAVOLIOPanelShellHeaderSize.Compact
                    sizeDip = 22.0F

                Case DRAVOLIOPanelShellHeaderSize.Comfortable
                    sizeDip = 30.0F

                Case DRAVOLIOPanelShellHeaderSize.Hero
                    sizeDip = 38.0F

                Case Else
                    sizeDip = 26.0F
            End Select

            If density = DRAVOLIOPanelShellDensity.Compact Then
                sizeDip -= 2.0F
            End If

            If density = DRAVOLIOPanelShellDensity.Comfortable Then
                sizeDip += 2.0F
            End If

            Return Math.Max(12.0F, sizeDip)
        End Function

    End Class

End Namespace
