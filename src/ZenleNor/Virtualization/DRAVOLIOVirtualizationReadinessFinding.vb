' Records one readiness finding as an immutable code, message and severity, and a report treats
' any finding with Error severity as blocking readiness. A Nothing code or message is stored as an
' empty string, so readers need no null check.
Namespace ZenleNor.Virtualization
    Friend NotInheritable Class DRAVOLIOVirtualizationReadinessFinding
        Private ReadOnly _Code As String
        Private ReadOnly _Message As String
        Private ReadOnly _Severity As DRAVOLIOVirtualizationFindingSeverity

        Friend Sub New(code As String, message As String, severity As DRAVOLIOVirtualizationFindingSeverity)
            _Code = If(code, String.Empty)
            _Message = If(message, String.Empty)
            _Severity = severity
        End Sub

        Friend ReadOnly Property Code As String
            Get
                Return _Code
            End Get
        End Property

        Friend ReadOnly Property Message As String
            Get
                Return _Message
            End Get
        End Property

        Friend ReadOnly Property Severity As DRAVOLIOVirtualizationFindingSeverity
            Get
                Return _Severity
            End Get
        End Property
    End Class
End Namespace
