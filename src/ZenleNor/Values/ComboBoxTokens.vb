Namespace ZenleNor.Values
    Friend NotInheritable Class ComboBoxTokens

        ' Floor for the dropdown panel when the trigger is narrow. The actual panel
        ' width always matches the control's laid-out width; this avoids a handful of
        ' pixel-wide popups on a compact control.
        Friend Const DropMinWidthL As Single = 120.0F

        ''' <summary>
        ''' Dropdown height stays between 80 and 260 DIP; keep the minimum below the maximum.
        ''' </summary>
        Friend Const DropMaxHeightDip As Single = 260.0F

        Friend Const DropMinHeightDip As Single = 80.0F
        Friend Const DropGapDip As Single = 6.0F

        Friend Const DefaultWidth As Single = 192.0F
        ''' <summary>
        ''' MinWidth sits just under 112, below both DefaultWidth 192 and DropMinWidthL 120.
        ''' </summary>
        Friend Const MinWidth As Single = 111.99999F

        Friend Const TextRightPadDip As Single = 4.0F

        Friend Const DropdownMaxMeasuredItems As Integer = 250

        Friend Const DropdownScrollSafetyPadDip As Single = 8.0F
        Friend Const DropdownRowChromeSafetyPadDip As Single = 14.0F

        Friend Const KeyboardSearchResetMilliseconds As Integer = 900

        Private Sub New()
        End Sub

    End Class
End Namespace
