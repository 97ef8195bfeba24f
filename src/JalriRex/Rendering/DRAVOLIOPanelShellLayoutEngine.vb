' Computes the pixel geometry of a panel shell: the snapped outer rectangle, its corner radius, an
' optional header band, the content area, and the icon, title, subtitle and close-button slots
' inside the header. Measure snaps the spec bounds, resolves the radius from the component
' contract, sizes the header from its size and density, and derives the content padding. It then
' hands the header rectangle to ResolveHeaderParts, which fills the header from both ends toward
' the middle. Every dip constant comes from the small Resolve…Dip tables and is multiplied by dpi,
' so dpi works as a scale factor, and everything is returned in one result object.
Option Strict On
Option Explicit On

Imports JalriRex.Architecture
Imports JalriRex.General
Imports SkiaSharp

Namespace JalriRex.Rendering

    ''' <summary>
    ''' Stateless helper; the private constructor keeps it from being instantiated, so all work goes
    ''' through the shared functions.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPanelShellLayoutEngine

        Private Sub New()
        End Sub

        Public Shared Function Measure(dpi As Single,
                                       spec As DRAVOLIOPanelShellSpec,
                                       contract As DRAVOLIOResolvedComponentContract) As DRAVOLIOPanelShellResult

            ' A missing spec yields the shared empty result, while a missing contract throws;
            ' AssertConsumable runs before any geometry is computed.
            If spec Is Nothing Then Return DRAVOLIOPanelShellResult.Empty
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()

            dpi = PixelSnap.SafeDpi(dpi)

            ' Bounds are snapped before the area check, so a panel that snaps below the 1px
            ' threshold returns Empty rather than a degenerate shell.
            Dim baseRect As SKRect = PixelSnap.SnapRectHalf(spec.BoundsPx)
            If Not PixelSnap.HasArea(baseRect, 1.0F) Then Return DRAVOLIOPanelShellResult.Empty

            Dim radiusPx As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, baseRect, dpi)
            ' A null header spec falls back to None, so later code can read header members without
            ' null checks.
            Dim header As DRAVOLIOPanelShellHeaderSpec = If(spec.Header, DRAVOLIOPanelShellHeaderSpec.None)
            Dim hasHeader As Boolean = header.IsEnabled

            Dim headerRect As SKRect = SKRect.Empty
            If hasHeader Then

                Dim headerHeightPx As Single = ResolveHeaderHeightDip(header.Size, header.Density) * dpi
                ' The header may take at most 45% of the panel height. Example: Compact size 42
                ' dip minus 4 for Compact density gives 38 dip; at dpi 1.5 that is 57 px, but a
                ' 100 px tall panel caps it at 45 px.
                headerHeightPx = System.Math.Min(headerHeightPx, System.Math.Max(0.0F, baseRect.Height * 0.45F))

                ' A header of 1px or less, such as size None at 0 dip, leaves headerRect empty,
                ' which later disables the header parts and HasHeader.
                If headerHeightPx > 1.0F Then
                    headerRect = PixelSnap.SnapRectHalf(New SKRect(baseRect.Left, baseRect.Top, baseRect.Right, baseRect.Top + headerHeightPx))
                End If

            End If

            Dim padL As Single
            Dim padT As Single
            Dim padR As Single
            Dim padB As Single
            ResolveContentPadding(spec, dpi, padL, padT, padR, padB)

            ' Content starts below the header when one was laid out, otherwise below the top
            ' padding; side and bottom padding apply in both cases.
            Dim contentTop As Single = If(headerRect.IsEmpty, baseRect.Top + padT, headerRect.Bottom + padT)
            Dim contentRect As SKRect = PixelSnap.SnapRectHalf(New SKRect(baseRect.Left + padL,
                                                                          contentTop,
                                                                          baseRect.Right - padR,
                                                                          baseRect.Bottom - padB))
            ' Padding larger than the panel leaves no usable area, and content is then reported as
            ' empty instead of an inverted rectangle.
            If Not PixelSnap.HasArea(contentRect, 1.0F) Then contentRect = SKRect.Empty

            Dim iconRect As SKRect = SKRect.Empty
            Dim titleRect As SKRect = SKRect.Empty
            Dim subtitleRect As SKRect = SKRect.Empty
            Dim closeRect As SKRect = SKRect.Empty

            ' Part rectangles stay empty unless a header band exists.
            If hasHeader AndAlso Not headerRect.IsEmpty Then
                ResolveHeaderParts(headerRect, header, dpi, iconRect, titleRect, subtitleRect, closeRect)
            End If

            ' HasHeader is true only when the header was both enabled and tall enough to produce a
            ' rectangle.
            Return New DRAVOLIOPanelShellResult(baseRect,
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
        ''' Places the close button flush right and the icon flush left, each centred vertically,
        ''' then gives the text the space between them. Outputs it does not assign keep the values
        ''' the caller passed, which are empty when called from Measure.
        ''' </summary>
        Private Shared Sub ResolveHeaderParts(headerRect As SKRect,
                                              header As DRAVOLIOPanelShellHeaderSpec,
                                              dpi As Single,
                                              ByRef iconRect As SKRect,
                                              ByRef titleRect As SKRect,
                                              ByRef subtitleRect As SKRect,
                                              ByRef closeRect As SKRect)

            Dim r As SKRect = headerRect
            If r.IsEmpty Then Return

            Dim sidePad As Single = ResolveHeaderSidePaddingDip(header.Density) * dpi
            Dim gap As Single = ResolveHeaderGapDip(header.Density) * dpi
            Dim closeSize As Single = ResolveCloseSizeDip(header.Density) * dpi
            Dim iconSize As Single = ResolveIconSizeDip(header.Size, header.Density) * dpi
            Dim cursorLeft As Single = r.Left + sidePad
            Dim cursorRight As Single = r.Right - sidePad

            If header.ShowCloseButton Then
                ' Example at dpi 1 with default density over a header from x 0 to 400: side pad 18
                ' and close size 30 put the button at 352 to 382, and the text's right edge moves
                ' to 352 minus the 11 gap, i.e. 341.
                closeRect = PixelSnap.SnapRectHalf(New SKRect(cursorRight - closeSize,
                                                              r.MidY - closeSize * 0.5F,
                                                              cursorRight,
                                                              r.MidY + closeSize * 0.5F))
                cursorRight = closeRect.Left - gap
            End If

            If header.ShowIcon Then
                iconRect = PixelSnap.SnapRectHalf(New SKRect(cursorLeft,
                                                             r.MidY - iconSize * 0.5F,
                                                             cursorLeft + iconSize,
                                                             r.MidY + iconSize * 0.5F))
                ' In the same example the default 26 dip icon spans 18 to 44, and the text then
                ' starts at 55.
                cursorLeft = iconRect.Right + gap
            End If

            Dim textRect As SKRect = PixelSnap.SnapRectHalf(New SKRect(cursorLeft, r.Top, cursorRight, r.Bottom))
            ' If the close button and icon leave no room, the title and subtitle stay empty.
            If textRect.Width <= 1.0F OrElse textRect.Height <= 1.0F Then Return

            Select Case header.Layout
                Case DRAVOLIOPanelShellHeaderLayout.TitleSubtitle,
                     DRAVOLIOPanelShellHeaderLayout.IconTitleSubtitle
                    ' Title takes 48% and subtitle 34% of the text height, each with a dip floor,
                    ' and the pair is centred vertically. For a 52 px band at dpi 1 that gives
                    ' 24.96 and 17.68 px. In short bands the floors of 18 and 14 can make the
                    ' stack taller than textRect, so it extends above and below it.
                    Dim titleHeight As Single = Math.Max(18.0F * dpi, textRect.Height * 0.48F)
                    Dim subtitleHeight As Single = Math.Max(14.0F * dpi, textRect.Height * 0.34F)
                    Dim stackH As Single = titleHeight + subtitleHeight
                    Dim stackTop As Single = textRect.MidY - stackH * 0.5F
                    titleRect = PixelSnap.SnapRectHalf(New SKRect(textRect.Left, stackTop, textRect.Right, stackTop + titleHeight))
                    subtitleRect = PixelSnap.SnapRectHalf(New SKRect(textRect.Left, stackTop + titleHeight, textRect.Right, stackTop + titleHeight + subtitleHeight))
                Case Else
                    ' Title-only layouts give the title the full text slot.
                    titleRect = textRect
                    subtitleRect = SKRect.Empty
            End Select

        End Sub

        ''' <summary>
        ''' Base height depends on size, with unlisted sizes getting 52 dip, and is then shifted by
        ''' 4 for density; the clamp keeps None with Compact density at 0 rather than -4.
        ''' </summary>
        Private Shared Function ResolveHeaderHeightDip(size As DRAVOLIOPanelShellHeaderSize, density As DRAVOLIOPanelShellDensity) As Single
            Dim height As Single
            Select Case size
                Case DRAVOLIOPanelShellHeaderSize.None : height = 0.0F
                Case DRAVOLIOPanelShellHeaderSize.Thin : height = 34.0F
                Case DRAVOLIOPanelShellHeaderSize.Compact : height = 42.0F
                Case DRAVOLIOPanelShellHeaderSize.Comfortable : height = 62.0F
                Case DRAVOLIOPanelShellHeaderSize.Hero : height = 76.0F
                Case Else : height = 52.0F
            End Select

            Select Case density
                Case DRAVOLIOPanelShellDensity.Compact : height -= 4.0F
                Case DRAVOLIOPanelShellDensity.Comfortable : height += 4.0F
            End Select

            Return Math.Max(0.0F, height)
        End Function

        Private Shared Sub ResolveContentPadding(spec As DRAVOLIOPanelShellSpec,
                                                 dpi As Single,
                                                 ByRef l As Single,
                                                 ByRef t As Single,
                                                 ByRef r As Single,
                                                 ByRef b As Single)

            Dim defaultHorizontal As Single
            Dim defaultVertical As Single

            Select Case spec.Density
                Case DRAVOLIOPanelShellDensity.Compact
                    defaultHorizontal = 16.0F
                    defaultVertical = 12.0F
                Case DRAVOLIOPanelShellDensity.Comfortable
                    defaultHorizontal = 24.0F
                    defaultVertical = 20.0F
                Case Else
                    defaultHorizontal = 20.0F
                    defaultVertical = 16.0F
            End Select

            ' A negative side value, as in ThemeDefault's -1, means use the density default, while
            ' zero is honoured as explicit no padding. Example: Comfortable density at dpi 2 with
            ' ThemeDefault gives 48 px left and right and 40 px top and bottom.
            l = If(spec.Padding.LeftDip >= 0.0F, spec.Padding.LeftDip, defaultHorizontal) * dpi
            t = If(spec.Padding.TopDip >= 0.0F, spec.Padding.TopDip, defaultVertical) * dpi
            r = If(spec.Padding.RightDip >= 0.0F, spec.Padding.RightDip, defaultHorizontal) * dpi
            b = If(spec.Padding.BottomDip >= 0.0F, spec.Padding.BottomDip, defaultVertical) * dpi

        End Sub

        ''' <summary>
        ''' Header side padding, gap and close size tables all order Compact below the default, and
        ''' the default below Comfortable.
        ''' </summary>
        Private Shared Function ResolveHeaderSidePaddingDip(density As DRAVOLIOPanelShellDensity) As Single
            Select Case density
                Case DRAVOLIOPanelShellDensity.Compact : Return 14.0F
                Case DRAVOLIOPanelShellDensity.Comfortable : Return 22.0F
                Case Else : Return 18.0F
            End Select
        End Function

        Private Shared Function ResolveHeaderGapDip(density As DRAVOLIOPanelShellDensity) As Single
            Select Case density
                Case DRAVOLIOPanelShellDensity.Compact : Return 9.0F
                Case DRAVOLIOPanelShellDensity.Comfortable : Return 14.0F
                Case Else : Return 11.0F
            End Select
        End Function

        Private Shared Function ResolveCloseSizeDip(density As DRAVOLIOPanelShellDensity) As Single
            Select Case density
                Case DRAVOLIOPanelShellDensity.Compact : Return 26.0F
                Case DRAVOLIOPanelShellDensity.Comfortable : Return 34.0F
                Case Else : Return 30.0F
            End Select
        End Function

        ''' <summary>
        ''' Icon size follows the header size, shifts by 2 for density, and never drops below 12
        ''' dip; for example, Thin with Compact density gives 16.
        ''' </summary>
        Private Shared Function ResolveIconSizeDip(size As DRAVOLIOPanelShellHeaderSize,
                                                   density As DRAVOLIOPanelShellDensity) As Single
            Dim s As Single
            Select Case size
                Case DRAVOLIOPanelShellHeaderSize.Thin : s = 18.0F
                Case DRAVOLIOPanelShellHeaderSize.Compact : s = 22.0F
                Case DRAVOLIOPanelShellHeaderSize.Comfortable : s = 30.0F
                Case DRAVOLIOPanelShellHeaderSize.Hero : s = 38.0F
                Case Else : s = 26.0F
            End Select

            If density = DRAVOLIOPanelShellDensity.Compact Then s -= 2.0F
            If density = DRAVOLIOPanelShellDensity.Comfortable Then s += 2.0F
            Return Math.Max(12.0F, s)
        End Function

    End Class

End Namespace
