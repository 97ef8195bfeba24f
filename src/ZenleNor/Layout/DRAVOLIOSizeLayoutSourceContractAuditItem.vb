' Records one audited area of the size-layout source contract: its surface, its status, its owner,
' its policy text and optional evidence.
Namespace ZenleNor.Layout
    Friend NotInheritable Class DRAVOLIOSizeLayoutSourceContractAuditItem
        Friend ReadOnly Property Area As String
        Friend ReadOnly Property Surface As DRAVOLIOSizeLayoutSourceContractSurface
        Friend ReadOnly Property Status As DRAVOLIOSizeLayoutSourceContractStatus
        Friend ReadOnly Property Owner As String
        Friend ReadOnly Property Policy As String
        Friend ReadOnly Property Evidence As String

        ''' <summary>
        ''' Each string argument that is Nothing, including the optional evidence, is stored as an
        ''' empty string. The surface and status are kept without validation.
        ''' </summary>
        Friend Sub New(area As String,
                       surface As DRAVOLIOSizeLayoutSourceContractSurface,
                       status As DRAVOLIOSizeLayoutSourceContractStatus,
                       owner As String,
                       policy As String,
                       Optional evidence As String = "")
            Me._Area = If(area, String.Empty)
            Me._Surface = surface
            Me._Status = status
            Me._Owner = If(owner, String.Empty)
            Me._Policy = If(policy, String.Empty)
            Me._Evidence = If(evidence, String.Empty)
        End Sub

    End Class

End Namespace
