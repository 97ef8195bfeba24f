Namespace ZenleNor.Values
    Friend NotInheritable Class MediaViewportTokens

        ' Legacy name retained for compatibility. The control is chromeless by
        ' default; the visible outer margin belongs to the host parent, not to
        ' this control's padding.
        Friend Const StageInsetDip As Single = 0.0F
        ''' <summary>
        ''' The bottom inset of 7 is larger than the 3 used on the sides and top.
        ''' </summary>
        Friend Const ContentInsetSideDip As Single = 3.0F
        Friend Const ContentInsetTopDip As Single = 3.0F
        Friend Const ContentInsetBottomDip As Single = 7.0F
        Friend Const FrameSafeInsetDip As Single = 1.0F

        Private Sub New()
        End Sub

    End Class
End Namespace
