Namespace JalriRex.Architecture
''' <summary>
''' Holds no fields, so IsSupported gives the same answer for a given role on every call and needs
''' no setup first.
''' </summary>
Friend NotInheritable Class DRAVOLIOMaterialContractRegistry

#Region "State"

    ''' <summary>
    ''' Private, so the class cannot be instantiated and callers reach it only through the Shared
    ''' method.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region "Public API"

    ''' <summary>
    ''' Fixed allow-list of material roles. Any enum value not named here returns False.
    ''' </summary>
    Friend Shared Function IsSupported(ByVal role As DRAVOLIOMaterialRole) As Boolean
        Select Case role
            Case DRAVOLIOMaterialRole.Surface,
                 DRAVOLIOMaterialRole.Panel,
                 DRAVOLIOMaterialRole.Input,
                 DRAVOLIOMaterialRole.Container,
                 DRAVOLIOMaterialRole.Chrome,
                 DRAVOLIOMaterialRole.Control,
                 DRAVOLIOMaterialRole.Overlay,
                 DRAVOLIOMaterialRole.Menu,
                 DRAVOLIOMaterialRole.TitleBar,
                 DRAVOLIOMaterialRole.TitleBarText
                Return True

            ' Every other role lands here, including an integer cast to the enum that has no named
            ' member.
            Case Else
                Return False
        End Select
    End Function

#End Region

End Class

End Namespace
