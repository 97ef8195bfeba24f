Imports SkiaSharp
Imports ZenleNor.Layout

Namespace ZenleNor.Components

    ''' <summary>
    ''' Intrinsic size of DRAVOLIOPivotTable in DIP: it prefers the size at which its layout plan
    ''' shows the full tier, shrinks to the minimal tier and may grow without bound.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPivotTableSizePolicy

        Private Sub New()
        End Sub

        Friend Shared ReadOnly Intrinsic As DRAVOLIOIntrinsicControlSizeSpec = New DRAVOLIOIntrinsicControlSizeSpec(
            New SKSize(Values.PivotTableTokens.PreferredWidthDip, Values.PivotTableTokens.PreferredHeightDip),
            New SKSize(280.0F, 170.0F),
            New SKSize(Single.PositiveInfinity, Single.PositiveInfinity))

    End Class

End Namespace
