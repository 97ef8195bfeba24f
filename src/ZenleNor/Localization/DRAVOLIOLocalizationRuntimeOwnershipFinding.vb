' Immutable description of one runtime-ownership check result, carrying a severity, a code, the
' subject it concerns and a message. The constructor is private, so instances come only from the
' Info, Warning and Error factories. Each factory fixes the severity and passes the three texts
' through the same trimming. ToString flattens all four parts into one pipe-separated line, which
' the report uses for its detail listings.
Option Explicit On
Option Strict On
Option Infer Off

Namespace ZenleNor.Localization

    Friend NotInheritable Class DRAVOLIOLocalizationRuntimeOwnershipFinding

        Private ReadOnly _Severity As DRAVOLIOLocalizationRuntimeOwnershipFindingSeverity
        Private ReadOnly _Code As String
        Private ReadOnly _Subject As String
        Private ReadOnly _Message As String

        ''' <summary>
        ''' Each text is normalized independently, so a finding may hold empty strings.
        ''' </summary>
        Private Sub New(severity As DRAVOLIOLocalizationRuntimeOwnershipFindingSeverity, code As String, subject As String, message As String)
            Me._Severity = severity
            Me._Code = NormalizeText(code)
            Me._Subject = NormalizeText(subject)
            Me._Message = NormalizeText(message)
        End Sub

        Friend ReadOnly Property Severity As DRAVOLIOLocalizationRuntimeOwnershipFindingSeverity
            Get
                Return Me._Severity
            End Get
        End Property

        Friend ReadOnly Property Code As String
            Get
                Return Me._Code
            End Get
        End Property

        Friend ReadOnly Property Subject As String
            Get
                Return Me._Subject
            End Get
        End Property

        Friend ReadOnly Property Message As String
            Get
                Return Me._Message
            End Get
        End Property

        Friend Shared Function Info(code As String, subject As String, message As String) As DRAVOLIOLocalizationRuntimeOwnershipFinding
            Return New DRAVOLIOLocalizationRuntimeOwnershipFinding(DRAVOLIOLocalizationRuntimeOwnershipFindingSeverity.Info, code, subject, message)
        End Function

        Friend Shared Function Warning(code As String, subject As String, message As String) As DRAVOLIOLocalizationRuntimeOwnershipFinding
            Return New DRAVOLIOLocalizationRuntimeOwnershipFinding(DRAVOLIOLocalizationRuntimeOwnershipFindingSeverity.Warning, code, subject, message)
        End Function

        ''' <summary>
        ''' The brackets are needed because Error is a reserved word in Visual Basic.
        ''' </summary>
        Friend Shared Function [Error](code As String, subject As String, message As String) As DRAVOLIOLocalizationRuntimeOwnershipFinding
            Return New DRAVOLIOLocalizationRuntimeOwnershipFinding(DRAVOLIOLocalizationRuntimeOwnershipFindingSeverity.Error, code, subject, message)
        End Function

        ''' <summary>
        ''' The severity prints as its enum name. For example, Warning with code "C1", subject
        ''' "Grid" and message "Too long" gives "Warning | C1 | Grid | Too long"; empty parts still
        ''' keep their separators.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Me.Severity.ToString() & " | " & Me.Code & " | " & Me.Subject & " | " & Me.Message
        End Function

        ''' <summary>
        ''' Null becomes an empty string, and surrounding whitespace is removed.
        ''' </summary>
        Private Shared Function NormalizeText(value As String) As String
            Return (If(value, String.Empty)).Trim()
        End Function

    End Class

End Namespace
