' Holds one immutable diagnostic finding, pairing a severity and kind with a code and message, and
' renders it as a single line with the four fields separated by " | ".
Namespace ZenleNor.Performance
    Friend NotInheritable Class DRAVOLIOPerformanceDiagnosticsFinding
        Friend ReadOnly Property Severity As DRAVOLIOPerformanceDiagnosticsFindingSeverity
        Friend ReadOnly Property Kind As DRAVOLIOPerformanceDiagnosticsFindingKind
        Friend ReadOnly Property Code As String
        Friend ReadOnly Property Message As String

        Friend Sub New(severity As DRAVOLIOPerformanceDiagnosticsFindingSeverity, kind As DRAVOLIOPerformanceDiagnosticsFindingKind, code As String, message As String)
            Me.Severity = severity
            Me.Kind = kind
            ' A null code or message becomes an empty string and surrounding whitespace is
            ' dropped, so ToString never prints Nothing or padded text.
            Me.Code = If(code, String.Empty).Trim()
            Me.Message = If(message, String.Empty).Trim()
        End Sub

        Public Overrides Function ToString() As String
            Return Severity.ToString() & " | " & Kind.ToString() & " | " & Code & " | " & Message
        End Function
    End Class
End Namespace
