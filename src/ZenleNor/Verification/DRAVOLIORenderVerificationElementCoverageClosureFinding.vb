Namespace ZenleNor.Verification
    ''' <summary>
    ''' Immutable closure finding. It is created only through Info, Warning and Error because the
    ''' constructor is private. Code, subject and message are trimmed and never Nothing.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationElementCoverageClosureFinding

#Region "Constructors"
        ''' <summary>
        ''' Severity is stored unchanged, while code, subject and message each pass through
        ''' NormalizeText. For example, a code of "  W01 " is stored as "W01" and a Nothing message
        ''' is stored as an empty string.
        ''' </summary>
        Private Sub New(ByVal severity As DRAVOLIORenderVerificationElementCoverageClosureFindingSeverity,
                        ByVal code As String,
                        ByVal subject As String,
                        ByVal message As String)
            Me._Severity = severity
            Me._Code = NormalizeText(code)
            Me._Subject = NormalizeText(subject)
            Me._Message = NormalizeText(message)
        End Sub
#End Region

#Region "Properties"
        ''' <summary>
        ''' Auto-implemented read-only property whose backing field _Severity is assigned only in
        ''' the constructor, so it cannot change after creation.
        ''' </summary>
        Friend ReadOnly Property Severity As DRAVOLIORenderVerificationElementCoverageClosureFindingSeverity
#End Region

#Region "Code"
        Friend ReadOnly Property Code As String
#End Region

#Region "Properties"
        Friend ReadOnly Property Subject As String
#End Region

#Region "Message"
        Friend ReadOnly Property Message As String
#End Region

#Region "Component Diagnostics"
        ''' <summary>
        ''' Info, Warning and Error differ only in the severity they pass. Each call builds a new
        ''' instance, so two calls with equal arguments return distinct objects.
        ''' </summary>
        Friend Shared Function Info(ByVal code As String, ByVal subject As String, ByVal message As String) As DRAVOLIORenderVerificationElementCoverageClosureFinding
            Return New DRAVOLIORenderVerificationElementCoverageClosureFinding(DRAVOLIORenderVerificationElementCoverageClosureFindingSeverity.Info, code, subject, message)
        End Function
#End Region

#Region "Component Diagnostics"
        Friend Shared Function Warning(ByVal code As String, ByVal subject As String, ByVal message As String) As DRAVOLIORenderVerificationElementCoverageClosureFinding
            Return New DRAVOLIORenderVerificationElementCoverageClosureFinding(DRAVOLIORenderVerificationElementCoverageClosureFindingSeverity.Warning, code, subject, message)
        End Function
#End Region

#Region "Component Diagnostics"
        ''' <summary>
        ''' The brackets are needed because Error is a Visual Basic keyword.
        ''' </summary>
        Friend Shared Function [Error](ByVal code As String, ByVal subject As String, ByVal message As String) As DRAVOLIORenderVerificationElementCoverageClosureFinding
            Return New DRAVOLIORenderVerificationElementCoverageClosureFinding(DRAVOLIORenderVerificationElementCoverageClosureFindingSeverity.Error, code, subject, message)
        End Function
#End Region

#Region "Component Diagnostics"
        ''' <summary>
        ''' Severity appears by its enum name. Empty text fields keep their separators, so an empty
        ''' code gives "Info |  | Subject | Message".
        ''' </summary>
        Public Overrides Function ToString() As String
            ' Produces a line such as "Warning | CODE | Subject | Message".
            Return Me.Severity.ToString & " | " & Me.Code & " | " & Me.Subject & " | " & Me.Message
        End Function
#End Region

#Region "Private Helpers"
        ''' <summary>
        ''' If substitutes String.Empty before Trim runs, so Trim is never called on Nothing. A
        ''' value made only of whitespace ends up empty.
        ''' </summary>
        Private Shared Function NormalizeText(ByVal value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
#End Region
    End Class

End Namespace
