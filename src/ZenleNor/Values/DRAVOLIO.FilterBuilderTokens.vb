' Gathers the constant sizes, alpha bytes, row limits and placeholder captions of a filter builder
' in one class that cannot be instantiated. It does no work and keeps no state, so every value is
' fixed at compile time.
Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Values

    Friend NotInheritable Class FilterBuilderTokens
        Friend Const MinWidthDip As Single = 420.0F
        Friend Const PreferredWidthDip As Single = 640.0F
        Friend Const MaxWidthDip As Single = 980.0F
        Friend Const MinHeightDip As Single = 220.0F
        ''' <summary>
        ''' A lower floor below MinWidthDip and MinHeightDip: 240 by 150, compared with 420 by 220.
        ''' </summary>
        Friend Const ContractMinWidthDip As Single = 240.0F
        Friend Const ContractMinHeightDip As Single = 150.0F
        Friend Const PreferredHeightDip As Single = 320.0F
        Friend Const PaddingDip As Single = 16.0F
        Friend Const HeaderHeightDip As Single = 34.0F
        Friend Const RowHeightDip As Single = 38.0F
        Friend Const RowGapDip As Single = 6.0F
        Friend Const ActionButtonHeightDip As Single = 28.0F
        Friend Const ActionButtonMinWidthDip As Single = 68.0F
        Friend Const ActionButtonRadiusDip As Single = 12.0F
        Friend Const RowRadiusDip As Single = 14.0F
        Friend Const FooterHeightDip As Single = 28.0F
        ''' <summary>
        ''' Five visible rows of 38 with four gaps of 6 take 5×38 + 4×6 = 214, while up to 64 rules
        ''' may be stored.
        ''' </summary>
        Friend Const MaxVisibleRows As Integer = 5
        Friend Const MaxStoredRules As Integer = 64
        Friend Const TextAlpha As Byte = 232
        Friend Const MutedTextAlpha As Byte = 164
        Friend Const EmptyTextAlpha As Byte = 132
        ''' <summary>
        ''' Row alphas climb from fill 24 through hover 36 and pressed 58 to selected 82. Button
        ''' alphas follow the same pattern with 34, 58 and 84.
        ''' </summary>
        Friend Const RowFillAlpha As Byte = 24
        Friend Const RowStrokeAlpha As Byte = 54
        Friend Const RowHoverAlpha As Byte = 36
        Friend Const RowPressedAlpha As Byte = 58
        Friend Const RowSelectedAlpha As Byte = 82
        Friend Const ButtonFillAlpha As Byte = 34
        Friend Const ButtonHoverAlpha As Byte = 58
        Friend Const ButtonPressedAlpha As Byte = 84
        Friend Const PillFillAlpha As Byte = 32
        Friend Const DefaultTitle As String = "Filter builder"
        Friend Const DefaultFieldName As String = "Field"
        Friend Const DefaultValueText As String = "Value"
        Friend Const EmptyRulesText As String = "No filters added"

        Private Sub New()
        End Sub
    End Class

End Namespace
