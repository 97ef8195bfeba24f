' Supplies sizing constants for list box, list view and tree controls, plus helpers that turn an
' icon-size mode into row and icon sizes. NormalizeMode folds every mode other than Small, Medium
' and Large into Medium, and both DIP lookups go through it, so an unknown mode always sizes like
' Medium. The pixel helpers convert those DIP values with PixelSnap.ToPx at the caller's dpi and
' floor the result. SafeContentRect uses the padding helper to inset a host rectangle. The clamp
' helpers repair invalid stored sizes by falling back to a mode's default.
Imports ZenleNor.General

Namespace ZenleNor.Values
    ''' <summary>
    ''' Structural budgets for normalized collection controls.
    ''' DIP constants describe control rhythm; pixel helpers snap to the active DPI.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class CollectionTokens

        Friend Const SurfaceVisualOverflowDip As Single = 6.0F

        ''' <summary>
        ''' List box rows range from 4 to 8, and the empty-list row count equals the minimum of 4.
        ''' The desired minimum width of 220 stays above the hard minimum of 140.
        ''' </summary>
        Friend Const ListBoxDesiredMinWidthDip As Single = 220.0F
        Friend Const ListBoxMinWidthDip As Single = 140.0F
        Friend Const ListBoxMinHeightDip As Single = 120.0F
        Friend Const ListBoxTextAllowanceDip As Single = 28.0F
        Friend Const ListBoxEmptyVisibleRows As Integer = 4
        Friend Const ListBoxMinVisibleRows As Integer = 4
        Friend Const ListBoxMaxVisibleRows As Integer = 8
        Friend Const ListBoxMinimumRowsForMinHeight As Single = 2.0F

        ''' <summary>
        ''' List view and tree each keep a fallback width inside their 240 to 520 viewport range,
        ''' 360 and 320 respectively. Each also keeps a hard minimum width of 160, below its desired
        ''' minimum.
        ''' </summary>
        Friend Const ListViewFallbackWidthDip As Single = 360.0F
        Friend Const ListViewViewportMinWidthDip As Single = 240.0F
        Friend Const ListViewViewportMaxWidthDip As Single = 520.0F
        Friend Const ListViewDesiredMinWidthDip As Single = 260.0F
        Friend Const ListViewDesiredMaxWidthDip As Single = 520.0F
        Friend Const ListViewMinWidthDip As Single = 160.0F
        Friend Const ListViewMinHeightDip As Single = 120.0F
        Friend Const ListViewPreferredMinHeightDip As Single = 140.0F
        Friend Const ListViewTextAllowanceDip As Single = 72.0F
        ''' <summary>
        ''' List view visible rows run from 5 to 10, and 5 also serves for an empty list. The tree
        ''' rows below use the same 5 to 10 range.
        ''' </summary>
        Friend Const ListViewEmptyVisibleRows As Integer = 5
        Friend Const ListViewMinVisibleRows As Integer = 5
        Friend Const ListViewMaxVisibleRows As Integer = 10
        Friend Const ListViewHeaderMinHeightDip As Single = 20.0F

        Friend Const TreeFallbackWidthDip As Single = 320.0F
        Friend Const TreeViewportMinWidthDip As Single = 240.0F
        Friend Const TreeViewportMaxWidthDip As Single = 520.0F
        Friend Const TreeDesiredMinWidthDip As Single = 240.0F
        Friend Const TreeDesiredMaxWidthDip As Single = 520.0F
        Friend Const TreeMinWidthDip As Single = 160.0F
        Friend Const TreeMinHeightDip As Single = 120.0F
        Friend Const TreeEmptyVisibleRows As Integer = 5
        Friend Const TreeMinVisibleRows As Integer = 5
        Friend Const TreeMaxVisibleRows As Integer = 10
        ''' <summary>
        ''' Tree content pads 5 above and 5 below, 10 DIP of vertical padding in total.
        ''' </summary>
        Friend Const TreeContentTopPaddingDip As Single = 5.0F
        Friend Const TreeContentBottomPaddingDip As Single = 5.0F
        Friend Const TreeContentMinimumAllowanceDip As Single = 64.0F

        Friend Const ScrollDragFriction As Single = 0.90F
        Friend Const ContentLiftDip As Single = 3.0F

        ''' <summary>
        ''' Row heights per mode are 32, 40 and 46, all above RowMinHeightDip of 28. So with the
        ''' default minimum, the fallback height chosen in ClampRowHeightDip itself passes that
        ''' minimum.
        ''' </summary>
        Friend Const SmallRowHeightDip As Single = 32.0F
        Friend Const MediumRowHeightDip As Single = 40.0F
        Friend Const LargeRowHeightDip As Single = 46.0F
        Friend Const GroupHeaderRowHeightDip As Single = 30.0F
        Friend Const HeaderHeightDip As Single = 32.0F
        Friend Const RowMinHeightDip As Single = 28.0F
        Friend Const TreeRowMinHeightDip As Single = 28.0F
        Friend Const RowVisualInsetLeftDip As Single = 1.0F
        Friend Const RowVisualInsetRightDip As Single = 1.0F
        Friend Const RowBoundaryGutterDip As Single = 2.0F
        Friend Const RowTextPadLeftDip As Single = 12.0F
        Friend Const RowTextPadRightDip As Single = 8.0F
        Friend Const RowInnerFilmInsetDip As Single = 0.90F
        Friend Const RowInnerFilmStrokeDip As Single = 0.80F
        Friend Const RowBorderStrokeDip As Single = 0.90F
        ''' <summary>
        ''' Film alphas are Integer rather than Byte, matching the Integer returned by
        ''' RowInteractionFilmAlpha.
        ''' </summary>
        Friend Const RowHoverFilmAlpha As Integer = 20
        Friend Const RowSelectedFilmAlpha As Integer = 30
        Friend Const RowPressedFilmAlpha As Integer = 24

        ''' <summary>
        ''' The mode icon sizes of 16, 22 and 28 and the view sizes of 44 and 64 all lie inside the
        ''' 12 to 96 range enforced by ClampIconSizeDip.
        ''' </summary>
        Friend Const SmallIconSizeDip As Single = 16.0F
        Friend Const MediumIconSizeDip As Single = 22.0F
        Friend Const LargeIconSizeDip As Single = 28.0F
        Friend Const TileIconSizeDip As Single = 44.0F
        Friend Const LargeIconViewIconSizeDip As Single = 64.0F
        Friend Const IconMinSizeDip As Single = 12.0F
        Friend Const IconMaxSizeDip As Single = 96.0F
        Friend Const IconTextGapDip As Single = 7.0F

        Friend Const SurfaceInnerPaddingDip As Single = 8.0F
        Friend Const DetailsCellPadLeftDip As Single = 8.0F
        Friend Const DetailsCellPadRightDip As Single = 8.0F
        Friend Const SeparatorMinInsetDip As Single = 8.0F
        Friend Const SeparatorInnerInsetMultiplier As Single = 0.90F
        Friend Const SortArrowRightInsetDip As Single = 6.0F
        Friend Const SortArrowWidthDip As Single = 10.0F

        Friend Const TreeContentPadLeftDip As Single = 8.0F
        Friend Const TreeContentPadRightDip As Single = 8.0F
        Friend Const TreeIndentWidthDip As Single = 16.0F
        Friend Const TreeExpanderBoxDip As Single = 16.0F
        Friend Const TreeExpanderGapDip As Single = 6.0F
        Friend Const TreeIconTextGapDip As Single = 6.0F
        Friend Const TreeRowVisualInsetLeftDip As Single = 3.0F
        Friend Const TreeRowVisualInsetRightDip As Single = 1.5F
        Friend Const TreeScrollWheelStepRows As Single = 3.0F
        Friend Const TreeContainerWashAlpha As Byte = 28
        Friend Const TreeExpanderAlpha As Byte = 190
        Friend Const TreeExpanderStrokeDip As Single = 1.45F
        Friend Const TreeExpanderArmDip As Single = 3.8F
        Friend Const TreeExpanderArmMinPx As Single = 3.0F

        Friend Const TileRowHeightDip As Single = 68.0F
        Friend Const TileIconLeftDip As Single = 12.0F
        Friend Const TileTextGapDip As Single = 10.0F
        Friend Const TileTextTopDip As Single = 8.0F
        Friend Const TileSubTextTopDip As Single = 30.0F
        Friend Const TileBottomPadDip As Single = 6.0F

        ''' <summary>
        ''' Large icon tiles are square at 104 by 104. The 64 icon, 5 top pad, 2 gap, 20 text height
        ''' and 4 bottom pad add up to 95 of that height.
        ''' </summary>
        Friend Const LargeIconTileWidthDip As Single = 104.0F
        Friend Const LargeIconTileHeightDip As Single = 104.0F
        Friend Const LargeIconTilePadDip As Single = 4.0F
        Friend Const LargeIconTopPadDip As Single = 5.0F
        Friend Const LargeIconTextGapDip As Single = 2.0F
        Friend Const LargeIconTextSidePadDip As Single = 8.0F
        Friend Const LargeIconTextHeightDip As Single = 20.0F
        Friend Const LargeIconTextBottomPadDip As Single = 4.0F

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Passes Small, Medium and Large through unchanged and maps any other value to Medium,
        ''' including an integer cast to the enum that names no member. This gives the lookups below
        ''' a defined answer for every input.
        ''' </summary>
        Friend Shared Function NormalizeMode(mode As DRAVOLIOListTreeIconSizeMode) As DRAVOLIOListTreeIconSizeMode
            Select Case mode
                Case DRAVOLIOListTreeIconSizeMode.Small,
                     DRAVOLIOListTreeIconSizeMode.Medium,
                     DRAVOLIOListTreeIconSizeMode.Large
                    Return mode

                Case Else
                    Return DRAVOLIOListTreeIconSizeMode.Medium

            End Select
        End Function

        ''' <summary>
        ''' Looks up the DIP row height for the normalized mode: Small 32, Medium 40, Large 46.
        ''' </summary>
        Friend Shared Function RowHeightDip(mode As DRAVOLIOListTreeIconSizeMode) As Single
            Select Case NormalizeMode(mode)
                Case DRAVOLIOListTreeIconSizeMode.Small
                    Return SmallRowHeightDip

                Case DRAVOLIOListTreeIconSizeMode.Medium
                    Return MediumRowHeightDip

                Case DRAVOLIOListTreeIconSizeMode.Large
                    Return LargeRowHeightDip

                Case Else
                    Return MediumRowHeightDip

            End Select
        End Function

        ''' <summary>
        ''' Converts the mode's DIP row height with PixelSnap.ToPx at the given dpi, and any
        ''' conversion result below 1 is raised to 1.
        ''' </summary>
        Friend Shared Function RowHeightPx(mode As DRAVOLIOListTreeIconSizeMode,
                                           dpi As Single) As Single

            Return Math.Max(1.0F, PixelSnap.ToPx(RowHeightDip(mode), dpi))
        End Function

        ''' <summary>
        ''' Returns value unchanged when it is a finite number at or above minimumDip. NaN, either
        ''' infinity and anything smaller fall back to the row height of fallbackMode, and there is
        ''' no upper bound. For example, 20 with the default minimum of 28 and a Large fallback
        ''' returns 46, while 28 itself is kept.
        ''' </summary>
        Friend Shared Function ClampRowHeightDip(value As Single,
                                                 fallbackMode As DRAVOLIOListTreeIconSizeMode,
                                                 Optional minimumDip As Single = CollectionTokens.RowMinHeightDip) As Single

            If Single.IsNaN(value) OrElse
               Single.IsInfinity(value) OrElse
               value < minimumDip Then

                Return RowHeightDip(fallbackMode)
            End If

            Return value
        End Function

        ''' <summary>
        ''' Maps an interaction state to a row film alpha: Hover 20, Selected 30, Pressed 24. Every
        ''' other state gets 0, which is fully transparent.
        ''' </summary>
        Friend Shared Function RowInteractionFilmAlpha(state As General.DRAVOLIOVisualInteractionState) As Integer
            Select Case state
                Case General.DRAVOLIOVisualInteractionState.Hover
                    Return RowHoverFilmAlpha

                Case General.DRAVOLIOVisualInteractionState.Selected
                    Return RowSelectedFilmAlpha

                Case General.DRAVOLIOVisualInteractionState.Pressed
                    Return RowPressedFilmAlpha

                Case Else
                    Return 0

            End Select
        End Function

        ''' <summary>
        ''' Looks up the DIP icon size for the normalized mode: Small 16, Medium 22, Large 28.
        ''' </summary>
        Friend Shared Function IconSizeDip(mode As DRAVOLIOListTreeIconSizeMode) As Single
            Select Case NormalizeMode(mode)
                Case DRAVOLIOListTreeIconSizeMode.Small
                    Return SmallIconSizeDip

                Case DRAVOLIOListTreeIconSizeMode.Medium
                    Return MediumIconSizeDip

                Case DRAVOLIOListTreeIconSizeMode.Large
                    Return LargeIconSizeDip

                Case Else
                    Return MediumIconSizeDip

            End Select
        End Function

        ''' <summary>
        ''' Same conversion as RowHeightPx, applied to the icon size, with the same floor of 1.
        ''' </summary>
        Friend Shared Function IconSizePx(mode As DRAVOLIOListTreeIconSizeMode,
                                          dpi As Single) As Single

            Return Math.Max(1.0F, PixelSnap.ToPx(IconSizeDip(mode), dpi))
        End Function

        ''' <summary>
        ''' Unlike ClampRowHeightDip, this clamp treats the two ends differently. NaN, infinity or a
        ''' value below 12 falls back to the mode's icon size, while a value above 96 is capped at
        ''' 96 rather than replaced. So 10 with a Medium fallback gives 22, and 120 gives 96.
        ''' </summary>
        Friend Shared Function ClampIconSizeDip(value As Single,
                                                fallbackMode As DRAVOLIOListTreeIconSizeMode) As Single

            If Single.IsNaN(value) OrElse
               Single.IsInfinity(value) OrElse
               value < IconMinSizeDip Then

                Return IconSizeDip(fallbackMode)
            End If

            If value > IconMaxSizeDip Then
                Return IconMaxSizeDip
            End If

            Return value
        End Function

        ''' <summary>
        ''' Converts the 8 DIP surface padding and floors it at 0, so SafeContentRect never receives
        ''' a negative inset.
        ''' </summary>
        Friend Shared Function SurfacePaddingPx(dpi As Single) As Single
            Return Math.Max(0.0F, PixelSnap.ToPx(SurfaceInnerPaddingDip, dpi))
        End Function

        ''' <summary>
        ''' Returns the interaction-safe area for row content.
        ''' Low DPI/tiny visual hosts must not collapse content into an empty band.
        ''' </summary>
        Friend Shared Function SafeContentRect(host As SkiaSharp.SKRect, dpi As Single) As SkiaSharp.SKRect
            ' Rejects a host without usable area before any padding is computed.
            If Not PixelSnap.HasArea(host, 1.0F) Then
                Return SkiaSharp.SKRect.Empty
            End If

            Dim padding As Single = SurfacePaddingPx(dpi)
            Dim content As SkiaSharp.SKRect = PixelSnap.InsetAll(host, padding)

            ' Padding can consume a small host entirely. This second check then returns Empty, so
            ' the result is either Empty or a rectangle that passed the same area test.
            If Not PixelSnap.HasArea(content, 1.0F) Then
                Return SkiaSharp.SKRect.Empty
            End If

            Return content
        End Function

    End Class
End Namespace
