' Holds per-side panel padding in dip, built directly or through the All and Symmetric shortcuts.
Option Strict On
Option Explicit On

Imports JalriRex.Rendering
Imports JalriRex.Theming

Namespace JalriRex.Rendering
    Public Structure DRAVOLIOPanelShellPadding
        Public ReadOnly LeftDip As Single
        Public ReadOnly TopDip As Single
        Public ReadOnly RightDip As Single
        Public ReadOnly BottomDip As Single
        ''' <summary>
        ''' Negative values tell the layout engine to use its density-based default for that side,
        ''' so ThemeDefault leaves all four sides to the spec's density.
        ''' </summary>
        Public Shared ReadOnly ThemeDefault As New DRAVOLIOPanelShellPadding(-1.0F, -1.0F, -1.0F, -1.0F)

        Public Sub New(leftDip As Single, topDip As Single, rightDip As Single, bottomDip As Single)
            Me.LeftDip = leftDip
            Me.TopDip = topDip
            Me.RightDip = rightDip
            Me.BottomDip = bottomDip
        End Sub

        Public Shared Function All(valueDip As Single) As DRAVOLIOPanelShellPadding
            Return New DRAVOLIOPanelShellPadding(valueDip, valueDip, valueDip, valueDip)
        End Function

        Public Shared Function Symmetric(horizontalDip As Single, verticalDip As Single) As DRAVOLIOPanelShellPadding
            Return New DRAVOLIOPanelShellPadding(horizontalDip, verticalDip, horizontalDip, verticalDip)
        End Function
    End Structure
End Namespace
