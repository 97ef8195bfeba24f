' Immutable record of one readiness problem: a code, a human-readable message and a severity. Both
' texts are trimmed, and null is turned into an empty string at construction, so consumers never
' see null text.
Option Explicit On
Option Strict On
Option Infer Off

Namespace ZenleNor.Localization

    Friend NotInheritable Class DRAVOLIOLocalizationReadinessFinding

        Private _Code As String
        Private _Message As String
        Private _Severity As DRAVOLIOLocalizationReadinessSeverity

        ''' <summary>
        ''' The severity is stored exactly as given.
        ''' </summary>
        Friend Sub New(code As String, message As String, severity As DRAVOLIOLocalizationReadinessSeverity)
            _Code = Normalize(code)
            _Message = Normalize(message)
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

        Friend ReadOnly Property Severity As DRAVOLIOLocalizationReadinessSeverity
            Get
                Return _Severity
            End Get
        End Property

        ''' <summary>
        ''' Null becomes an empty string, and " Code " becomes "Code".
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return (If(value, String.Empty)).Trim()
        End Function

    End Class

End Namespace
