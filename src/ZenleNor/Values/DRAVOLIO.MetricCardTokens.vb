' Supplies the constant sizes, alpha bytes and default text for a metric card, with separate
' values for the header, value, subtitle, trend pill, sparkline and accent rail. The class only
' holds constants and cannot be instantiated.
Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Values

    Friend NotInheritable Class MetricCardTokens
        Friend Const MinWidthDip As Single = 210.0F
        Friend Const PreferredWidthDip As Single = 300.0F
        Friend Const MaxWidthDip As Single = 620.0F
        Friend Const MinHeightDip As Single = 112.0F
        Friend Const ContractMinWidthDip As Single = 140.0F
        Friend Const ContractMinHeightDip As Single = 72.0F
        Friend Const PreferredHeightDip As Single = 142.0F
        ''' <summary>
        ''' CompactHeightDip, at 102, lies below MinHeightDip (112) but above ContractMinHeightDip
        ''' (72).
        ''' </summary>
        Friend Const CompactHeightDip As Single = 102.0F
        Friend Const PaddingDip As Single = 16.0F
        Friend Const HeaderHeightDip As Single = 24.0F
        ''' <summary>
        ''' Header 24, value 42 and subtitle 22 plus two paddings of 16 add up to 120, which leaves
        ''' 22 of the 142 preferred height.
        ''' </summary>
        Friend Const ValueHeightDip As Single = 42.0F
        Friend Const SubtitleHeightDip As Single = 22.0F
        Friend Const TrendPillHeightDip As Single = 24.0F
        Friend Const TrendPillMinWidthDip As Single = 56.0F
        Friend Const TrendPillRadiusDip As Single = 12.0F
        Friend Const SparklineHeightDip As Single = 24.0F
        Friend Const AccentRailWidthDip As Single = 3.0F
        Friend Const FocusStrokeDip As Single = 2.0F
        Friend Const TitleTextAlpha As Byte = 178
        Friend Const ValueTextAlpha As Byte = 238
        Friend Const SubtitleTextAlpha As Byte = 160
        Friend Const TrendTextAlpha As Byte = 230
        Friend Const AccentAlpha As Byte = 218
        Friend Const AccentWashAlpha As Byte = 28
        Friend Const PillFillAlpha As Byte = 32
        Friend Const SparklineAlpha As Byte = 190
        Friend Const SparklineFillAlpha As Byte = 22
        Friend Const DividerAlpha As Byte = 38
        Friend Const DefaultTitle As String = "Metric"
        ''' <summary>
        ''' The default value is a digit held as a string, not a number.
        ''' </summary>
        Friend Const DefaultValueText As String = "0"

        Private Sub New()
        End Sub
    End Class

End Namespace
