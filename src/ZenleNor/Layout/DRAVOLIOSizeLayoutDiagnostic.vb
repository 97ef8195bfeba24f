' Holds one immutable layout diagnostic, made up of a severity, a code, a message and an optional
' detail.
Namespace ZenleNor.Layout
    Friend NotInheritable Class DRAVOLIOSizeLayoutDiagnostic
        Friend ReadOnly Property Severity As DRAVOLIOSizeLayoutDiagnosticSeverity
        Friend ReadOnly Property Code As String
        Friend ReadOnly Property Message As String
        Friend ReadOnly Property Detail As String

        ''' <summary>
        ''' A Nothing passed for any string is stored as an empty string, so readers never need null
        ''' checks.
        ''' </summary>
        Friend Sub New(severity As DRAVOLIOSizeLayoutDiagnosticSeverity, code As String, message As String, Optional detail As String = "")
            Me._Severity = severity
            Me._Code = If(code, String.Empty)
            Me._Message = If(message, String.Empty)
            Me._Detail = If(detail, String.Empty)
        End Sub

    End Class

End Namespace
