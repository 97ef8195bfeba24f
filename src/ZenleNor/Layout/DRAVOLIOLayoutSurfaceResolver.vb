' Produces content and visual-overflow insets for a layout surface role.
' DRAVOLIOLayoutSurfaceMetrics holds an inset pair whose fields are set only in its constructor.
' DRAVOLIOLayoutSurfaceResolver picks a pair by role and scales only the content inset by the
' density gap factor. Overflow insets stay the same at every density, and roles without a case get
' empty insets.
Namespace ZenleNor.Layout
    ''' <summary>
    ''' Resolves neutral layout surface geometry without depending on the Rendering Infrastructure role system.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutSurfaceMetrics
        Private _ContentInset As DRAVOLIOLayoutInset
        Private _VisualOverflowInset As DRAVOLIOLayoutInset

        Friend ReadOnly Property ContentInset As DRAVOLIOLayoutInset
            Get
                Return _ContentInset
            End Get
        End Property

        Friend ReadOnly Property VisualOverflowInset As DRAVOLIOLayoutInset
            Get
                Return _VisualOverflowInset
            End Get
        End Property

        Friend Sub New(contentInset As DRAVOLIOLayoutInset, visualOverflowInset As DRAVOLIOLayoutInset)
            _ContentInset = contentInset
            _VisualOverflowInset = visualOverflowInset
        End Sub

        ''' <summary>
        ''' A new instance is built on each access instead of being cached.
        ''' </summary>
        Friend Shared ReadOnly Property Empty As DRAVOLIOLayoutSurfaceMetrics
            Get
                Return New DRAVOLIOLayoutSurfaceMetrics(DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty)
            End Get
        End Property
    End Class

    Friend NotInheritable Class DRAVOLIOLayoutSurfaceResolver
        Private Sub New()
        End Sub

        Friend Shared Function Resolve(role As DRAVOLIOLayoutSurfaceRole, density As DRAVOLIOControlDensity) As DRAVOLIOLayoutSurfaceMetrics
            Dim gapScale = DRAVOLIOLayoutDensityResolver.ResolveGapScale(density)

            Select Case role
                Case DRAVOLIOLayoutSurfaceRole.Dialog, DRAVOLIOLayoutSurfaceRole.PanelShell, DRAVOLIOLayoutSurfaceRole.FilePicker
                    ' The 18 and 16 values are each multiplied by gapScale, becoming 14.76 and
                    ' 13.12 under Compact, while the overflow inset of 10 does not change with
                    ' density.
                    Return New DRAVOLIOLayoutSurfaceMetrics(New DRAVOLIOLayoutInset(18.0F * gapScale, 16.0F * gapScale, 18.0F * gapScale, 16.0F * gapScale), New DRAVOLIOLayoutInset(10.0F))
                Case DRAVOLIOLayoutSurfaceRole.Toast, DRAVOLIOLayoutSurfaceRole.DropDown, DRAVOLIOLayoutSurfaceRole.Popup, DRAVOLIOLayoutSurfaceRole.Card
                    ' Toast, DropDown, Popup and Card share one uniform content inset, 12 at
                    ' Default density and 9.84 under Compact, with a fixed overflow of 6.
                    Return New DRAVOLIOLayoutSurfaceMetrics(New DRAVOLIOLayoutInset(12.0F * gapScale), New DRAVOLIOLayoutInset(6.0F))
                Case DRAVOLIOLayoutSurfaceRole.Control
                    ' Controls get no content padding and an overflow of 1, and gapScale is not
                    ' applied.
                    Return New DRAVOLIOLayoutSurfaceMetrics(New DRAVOLIOLayoutInset(0.0F), New DRAVOLIOLayoutInset(1.0F))
                Case Else
                    ' This branch includes Unknown, the role the boundary audit exempts from its
                    ' inset check.
                    Return DRAVOLIOLayoutSurfaceMetrics.Empty
            End Select
        End Function
    End Class
End Namespace
