Namespace ZenleNor.Values
    ' ── TagInput widget token set ──
    Friend NotInheritable Class TagInputTokens
        ''' <summary>
        ''' The private constructor keeps the class from being instantiated, so it serves only as a
        ''' holder of shared constants.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Const MinWidthDip As Single = 240.0F
        Friend Const PreferredMinWidthDip As Single = 360.0F
        Friend Const PreferredMaxWidthDip As Single = 720.0F
        ''' <summary>
        ''' 7 + 28 + 7 = 42, so one row of tags exactly fills the minimum height.
        ''' </summary>
        Friend Const MinHeightDip As Single = 42.0F
        ''' <summary>
        ''' Three rows measure 7 + 28 + 6 + 28 + 6 + 28 + 7 = 110 DIP and fit under 112; a fourth
        ''' row would need 144.
        ''' </summary>
        Friend Const MaxMeasuredHeightDip As Single = 112.0F
        Friend Const PaddingHorizontalDip As Single = 10.0F
        ''' <summary>
        ''' PaddingVerticalDip, RowGapDip and TagHeightDip are the terms of the height sums above,
        ''' so changing any of them changes those totals: raising RowGapDip to 8 makes three rows 7
        ''' + 28 + 8 + 28 + 8 + 28 + 7 = 114 DIP, which no longer fits under MaxMeasuredHeightDip.
        ''' </summary>
        Friend Const PaddingVerticalDip As Single = 7.0F
        Friend Const TagGapDip As Single = 6.0F
        Friend Const RowGapDip As Single = 6.0F
        ''' <summary>
        ''' The tag width bounds span 34 to 180 DIP, so TagMinWidthDip must stay no larger than
        ''' TagMaxWidthDip.
        ''' </summary>
        Friend Const TagMinWidthDip As Single = 34.0F
        Friend Const TagMaxWidthDip As Single = 180.0F
        Friend Const TagHeightDip As Single = 28.0F
        Friend Const TagPaddingHorizontalDip As Single = 11.0F
        Friend Const TagRemoveWidthDip As Single = 18.0F
        Friend Const TagRemoveGapDip As Single = 5.0F
        Friend Const RadiusDip As Single = 13.0F
        Friend Const TagRadiusDip As Single = 12.0F
        Friend Const FocusStrokeDip As Single = 1.6F

        Friend Const PlaceholderText As String = "Add tags"
        Friend Const RemoveText As String = "×"
        Friend Const CapacityText As String = "Maximum tags reached"
        ''' <summary>
        ''' Two characters: a comma and a semicolon.
        ''' </summary>
        Friend Const InputSeparatorCharacters As String = ",;"
        ''' <summary>
        ''' MaxTags and PendingInputMaxLength are integer counts rather than DIP sizes.
        ''' </summary>
        Friend Const MaxTags As Integer = 64
        Friend Const PendingInputMaxLength As Integer = 96

        ''' <summary>
        ''' Every alpha constant is typed as Byte, so each value must stay between 0 and 255; a
        ''' larger literal fails to compile rather than wrapping.
        ''' </summary>
        Friend Const SurfaceFillAlpha As Byte = 28
        Friend Const SurfaceBorderAlpha As Byte = 48
        Friend Const TagFillAlpha As Byte = 34
        Friend Const TagHoverAlpha As Byte = 54
        Friend Const TagPressedAlpha As Byte = 76
        Friend Const TagSelectedAlpha As Byte = 95
        Friend Const PendingTagAlpha As Byte = 24
        Friend Const PendingTextAlpha As Byte = 185
        Friend Const CapacityTextAlpha As Byte = 168
        Friend Const TextAlpha As Byte = 226
        Friend Const PlaceholderAlpha As Byte = 142
        Friend Const RemoveAlpha As Byte = 182
        Friend Const DisabledAlpha As Byte = 92
        Friend Const FocusAlpha As Byte = 170
    End Class
End Namespace
