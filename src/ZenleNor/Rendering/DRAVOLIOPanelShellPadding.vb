' Holds per-side content padding in dip, where any negative value means "use the density default
' from the theme". The constructor normalizes each side, so NaN, infinite and negative inputs all
' become the -1 sentinel; All and Symmetric are shorthands over the constructor.
Namespace ZenleNor.Rendering

    Friend Structure DRAVOLIOPanelShellPadding

        ''' <summary>
        ''' The default value of this structure is all zeros, which the layout engine reads as
        ''' explicit zero padding, not as theme default.
        ''' </summary>
        Friend Shared ReadOnly ThemeDefault As New DRAVOLIOPanelShellPadding(-1.0F, -1.0F, -1.0F, -1.0F)

        Friend ReadOnly LeftDip As Single
        Friend ReadOnly TopDip As Single

        Friend ReadOnly RightDip As Single
        Friend ReadOnly BottomDip As Single

        Friend Sub New(leftDip As Single, topDip As Single, rightDip As Single, bottomDip As Single)
            Me.LeftDip = DRAVOLIOPanelShellValueNormalizer.NormalizePaddingDip(leftDip)
            Me.TopDip = DRAVOLIOPanelShellValueNormalizer.NormalizePaddingDip(topDip)
            Me.RightDip = DRAVOLIOPanelShellValueNormalizer.NormalizePaddingDip(rightDip)
            Me.BottomDip = DRAVOLIOPanelShellValueNormalizer.NormalizePaddingDip(bottomDip)
        End Sub

        Friend Shared Function All(valueDip As Single) As DRAVOLIOPanelShellPadding
            Return New DRAVOLIOPanelShellPadding(valueDip, valueDip, valueDip, valueDip)
        End Function

        Friend Shared Function Symmetric(horizontalDip As Single, verticalDip As Single) As DRAVOLIOPanelShellPadding
            Return New DRAVOLIOPanelShellPadding(horizontalDip, verticalDip, horizontalDip, verticalDip)
        End Function

    End Structure

End Namespace
