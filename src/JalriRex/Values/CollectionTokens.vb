' Holds the sizing, spacing and alpha constants for list and tree views, plus helpers that turn an
' icon-size mode into row and icon sizes. NormalizeMode sits under RowHeightDip and IconSizeDip,
' so any mode outside Small, Medium and Large resolves to the Medium values. The Px variants pass
' those results through PixelSnap.ToPx with the caller's dpi and floor them at 1. The Clamp
' functions keep a caller-supplied size unless it is NaN, infinite or below a floor, and then fall
' back to the mode-based size. SafeContentRect insets a host rectangle by the snapped surface
' padding and returns SKRect.Empty when PixelSnap.HasArea, with a threshold of 1, rejects either
' the host or the inset result.
Imports System.Diagnostics.CodeAnalysis
Imports JalriRex.General
Imports SkiaSharp

Namespace JalriRex.Values
''' <summary>
''' Has only shared members; the private constructor blocks instances and NotInheritable blocks
''' subclasses.
''' </summary>
Public NotInheritable Class CollectionTokens
    Private Sub New()
    End Sub

    ''' <summary>
    ''' These are Public constants, so their values are copied into referencing code at compile
    ''' time, and a change here reaches other assemblies only after they are rebuilt.
    ''' </summary>
    Public Const ScrollDragFriction As Single = 0.9F
    Public Const ContentLiftDip As Single = 3.0F

    ''' <summary>
    ''' RowHeightDip returns 32 for Small, 46 for Large, and 40 for Medium or any unrecognised mode.
    ''' </summary>
    Public Const SmallRowHeightDip As Single = 32.0F
    Public Const MediumRowHeightDip As Single = 40.0F
    Public Const LargeRowHeightDip As Single = 46.0F
    Public Const GroupHeaderRowHeightDip As Single = 30.0F
    Public Const HeaderHeightDip As Single = 32.0F
    ''' <summary>
    ''' This is the default floor in ClampRowHeightDip. A value below 28 is replaced by the mode
    ''' height rather than raised to 28.
    ''' </summary>
    Public Const RowMinHeightDip As Single = 28.0F
    ''' <summary>
    ''' This has the same 28 value as RowMinHeightDip; ClampRowHeightDip takes a different floor
    ''' only through its minimumDip argument.
    ''' </summary>
    Public Const TreeRowMinHeightDip As Single = 28.0F
    Public Const RowVisualInsetLeftDip As Single = 1.0F
    Public Const RowVisualInsetRightDip As Single = 1.0F
    Public Const RowBoundaryGutterDip As Single = 2.0F
    Public Const RowTextPadLeftDip As Single = 12.0F
    Public Const RowTextPadRightDip As Single = 8.0F
    Public Const RowInnerFilmInsetDip As Single = 0.9F
    Public Const RowInnerFilmStrokeDip As Single = 0.8F
    Public Const RowBorderStrokeDip As Single = 0.9F

    ''' <summary>
    ''' RowInteractionFilmAlpha returns these values. Selected (30) is the strongest, pressed (24)
    ''' sits between it and hover (20), and any other state gets 0.
    ''' </summary>
    Public Const RowHoverFilmAlpha As Integer = 20
    Public Const RowSelectedFilmAlpha As Integer = 30
    Public Const RowPressedFilmAlpha As Integer = 24

    ''' <summary>
    ''' IconSizeDip uses only the Small, Medium and Large sizes (16, 22, 28); the tile and
    ''' large-icon-view sizes are not reached by that switch.
    ''' </summary>
    Public Const SmallIconSizeDip As Single = 16.0F
    Public Const MediumIconSizeDip As Single = 22.0F
    Public Const LargeIconSizeDip As Single = 28.0F
    Public Const TileIconSizeDip As Single = 44.0F
    Public Const LargeIconViewIconSizeDip As Single = 64.0F
    ''' <summary>
    ''' ClampIconSizeDip range: a value below 12, NaN or infinite falls back to the mode size, and a
    ''' value above 96 is cut to 96.
    ''' </summary>
    Public Const IconMinSizeDip As Single = 12.0F
    Public Const IconMaxSizeDip As Single = 96.0F
    Public Const IconTextGapDip As Single = 7.0F
    ''' <summary>
    ''' SurfacePaddingPx converts this 8 through PixelSnap.ToPx, and SafeContentRect insets the host
    ''' by that result.
    ''' </summary>
    Public Const SurfaceInnerPaddingDip As Single = 8.0F
    Public Const DetailsCellPadLeftDip As Single = 8.0F
    Public Const DetailsCellPadRightDip As Single = 8.0F
    Public Const SeparatorMinInsetDip As Single = 8.0F
    Public Const SeparatorInnerInsetMultiplier As Single = 0.9F
    Public Const SortArrowRightInsetDip As Single = 6.0F
    Public Const SortArrowWidthDip As Single = 10.0F
    Public Const TreeContentPadLeftDip As Single = 8.0F
    Public Const TreeContentPadRightDip As Single = 8.0F
    Public Const TreeIndentWidthDip As Single = 16.0F
    Public Const TreeExpanderBoxDip As Single = 16.0F
    Public Const TreeExpanderGapDip As Single = 6.0F
    Public Const TreeIconTextGapDip As Single = 6.0F
    Public Const TreeRowVisualInsetLeftDip As Single = 3.0F
    Public Const TreeRowVisualInsetRightDip As Single = 1.5F
    Public Const TreeScrollWheelStepRows As Single = 3.0F
    ''' <summary>
    ''' These alphas are typed as Byte, unlike the Integer row film alphas, so the type itself
    ''' limits them to 0–255.
    ''' </summary>
    Public Const TreeContainerWashAlpha As Byte = 28
    Public Const TreeExpanderAlpha As Byte = 190
    Public Const TreeExpanderStrokeDip As Single = 1.45F
    Public Const TreeExpanderArmDip As Single = 3.8F
    Public Const TreeExpanderArmMinPx As Single = 3.0F

    Public Const TileRowHeightDip As Single = 68.0F
    Public Const TileIconLeftDip As Single = 12.0F
    Public Const TileTextGapDip As Single = 10.0F
    Public Const TileTextTopDip As Single = 8.0F
    Public Const TileSubTextTopDip As Single = 30.0F
    Public Const TileBottomPadDip As Single = 6.0F
    Public Const LargeIconTileWidthDip As Single = 112.0F
    Public Const LargeIconTileHeightDip As Single = 120.0F
    Public Const LargeIconTilePadDip As Single = 4.0F
    Public Const LargeIconTopPadDip As Single = 10.0F
    Public Const LargeIconTextGapDip As Single = 8.0F
    Public Const LargeIconTextSidePadDip As Single = 8.0F
    Public Const LargeIconTextBottomPadDip As Single = 6.0F

    ''' <summary>
    ''' Maps an enum value outside the three named sizes, for example one cast from an integer, to
    ''' Medium. Small, Medium and Large pass through unchanged.
    ''' </summary>
    Public Shared Function NormalizeMode(mode As DRAVOLIOListTreeIconSizeMode) As DRAVOLIOListTreeIconSizeMode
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
    ''' After NormalizeMode the input is one of three values, so Case Else covers Medium itself.
    ''' </summary>
    Public Shared Function RowHeightDip(mode As DRAVOLIOListTreeIconSizeMode) As Single
        Select Case NormalizeMode(mode)
            Case DRAVOLIOListTreeIconSizeMode.Small
                Return SmallRowHeightDip
            Case DRAVOLIOListTreeIconSizeMode.Large
                Return LargeRowHeightDip
            Case Else
                Return MediumRowHeightDip
        End Select
    End Function

    ''' <summary>
    ''' Math.Max keeps the result at least 1 even if ToPx returns zero or less.
    ''' </summary>
    Public Shared Function RowHeightPx(mode As DRAVOLIOListTreeIconSizeMode, dpi As Single) As Single
        Return Math.Max(1.0F, PixelSnap.ToPx(RowHeightDip(mode), dpi))
    End Function

    ''' <summary>
    ''' Example: a value of 20 with the default floor 28 and a Large fallback returns 46. A value of
    ''' 50 returns 50, because there is no upper bound.
    ''' </summary>
    Public Shared Function ClampRowHeightDip(value As Single, fallbackMode As DRAVOLIOListTreeIconSizeMode, Optional minimumDip As Single = RowMinHeightDip) As Single
        ' IsNaN is tested on its own because a comparison of NaN with minimumDip is False, so the
        ' less-than test alone would let NaN through.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < minimumDip Then
            Return RowHeightDip(fallbackMode)
        End If

        Return value
    End Function

    ''' <summary>
    ''' Maps an interaction state to the row film alpha. Any state other than Hover, Selected and
    ''' Pressed returns 0.
    ''' </summary>
    Friend Shared Function RowInteractionFilmAlpha(state As InteractionState) As Integer
        Select Case state
            Case InteractionState.Hover
                Return RowHoverFilmAlpha
            Case InteractionState.Selected
                Return RowSelectedFilmAlpha
            Case InteractionState.Pressed
                Return RowPressedFilmAlpha
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' This uses the same normalisation as RowHeightDip, so an unknown mode gives 22.
    ''' </summary>
    Public Shared Function IconSizeDip(mode As DRAVOLIOListTreeIconSizeMode) As Single
        Select Case NormalizeMode(mode)
            Case DRAVOLIOListTreeIconSizeMode.Small
                Return SmallIconSizeDip
            Case DRAVOLIOListTreeIconSizeMode.Large
                Return LargeIconSizeDip
            Case Else
                Return MediumIconSizeDip
        End Select
    End Function

    Public Shared Function IconSizePx(mode As DRAVOLIOListTreeIconSizeMode, dpi As Single) As Single
        Return Math.Max(1.0F, PixelSnap.ToPx(IconSizeDip(mode), dpi))
    End Function

    ''' <summary>
    ''' Unlike ClampRowHeightDip, this has a fixed floor and also an upper cap. Example: 8 with a
    ''' Small fallback returns 16, 120 returns 96, and 40 returns 40.
    ''' </summary>
    Public Shared Function ClampIconSizeDip(value As Single, fallbackMode As DRAVOLIOListTreeIconSizeMode) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < IconMinSizeDip Then
            Return IconSizeDip(fallbackMode)
        End If

        If value > IconMaxSizeDip Then
            Return IconMaxSizeDip
        End If

        Return value
    End Function

    ''' <summary>
    ''' The floor here is 0 rather than 1, so padding may snap to zero, unlike the row and icon
    ''' pixel sizes.
    ''' </summary>
    Public Shared Function SurfacePaddingPx(dpi As Single) As Single
        Return Math.Max(0.0F, PixelSnap.ToPx(SurfaceInnerPaddingDip, dpi))
    End Function

    Public Shared Function SafeContentRect(host As SKRect, dpi As Single) As SKRect
        ' The host is checked first, so a host without area returns Empty before any inset is
        ' computed.
        If Not PixelSnap.HasArea(host, 1.0F) Then
            Return SKRect.Empty
        End If

        Dim pad As Single = SurfacePaddingPx(dpi)
        Dim inner As SKRect = PixelSnap.InsetAll(host, pad)
        ' Padding can consume a small host entirely. In that case this second check returns Empty
        ' instead of the rectangle that HasArea rejected.
        If PixelSnap.HasArea(inner, 1.0F) Then
            Return inner
        End If

        Return SKRect.Empty
    End Function
End Class
End Namespace
