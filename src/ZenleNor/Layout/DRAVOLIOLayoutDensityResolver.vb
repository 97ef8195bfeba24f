' Maps a control density to two geometry values: a multiplier for gaps and insets, and a minimum
' touch-target size. Both are stateless lookups, and any density without its own case gets the
' neutral value, 1.0 for the gap scale and 40 for the touch target.
Namespace ZenleNor.Layout
    ''' <summary>
    ''' Internal SizeLayout resolver for density-driven geometry.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutDensityResolver
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The surface resolver multiplies content insets by this value; a 12 inset becomes 9.84
        ''' under Compact and 14.16 under TouchFriendly.
        ''' </summary>
        Friend Shared Function ResolveGapScale(density As DRAVOLIOControlDensity) As Single
            Select Case density
                Case DRAVOLIOControlDensity.Compact
                    Return 0.82F
                Case DRAVOLIOControlDensity.Comfortable
                    Return 1.08F
                Case DRAVOLIOControlDensity.TouchFriendly
                    Return 1.18F
                Case Else
                    Return 1.0F
            End Select
        End Function

        ''' <summary>
        ''' Comfortable has no case here, so it shares the 40 fallback with every other unlisted
        ''' density.
        ''' </summary>
        Friend Shared Function ResolveMinimumTouchTarget(density As DRAVOLIOControlDensity) As Single
            Select Case density
                Case DRAVOLIOControlDensity.Compact
                    Return 32.0F
                Case DRAVOLIOControlDensity.TouchFriendly
                    Return 48.0F
                Case Else
                    Return 40.0F
            End Select
        End Function
    End Class
End Namespace
