Option Strict On
Option Explicit On

Imports System.ComponentModel

Namespace ZenleNor.Composition

    ''' <summary>
    ''' Single layout message with severity, code, message and optional detail. Every text property
    ''' is non-null after construction.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOLayoutDiagnostic

        Private _Severity As DRAVOLIOLayoutDiagnosticSeverity
        Private _Code As String
        Private _Message As String
        Private _Detail As String

        Friend Sub New(severity As DRAVOLIOLayoutDiagnosticSeverity,
                       code As String,
                       message As String,
                       Optional detail As String = "")
            Me._Severity = severity
            ' A null code becomes "DRAVOLIOLayout.Unknown". A null message or detail becomes an empty
            ' string. An empty code string is kept as it is.
            Me._Code = If(code, "DRAVOLIOLayout.Unknown")
            Me._Message = If(message, "")
            Me._Detail = If(detail, "")
        End Sub

        Public ReadOnly Property Severity As DRAVOLIOLayoutDiagnosticSeverity
            Get
                Return Me._Severity
            End Get
        End Property

        Public ReadOnly Property Code As String
            Get
                Return Me._Code
            End Get
        End Property

        Public ReadOnly Property Message As String
            Get
                Return Me._Message
            End Get
        End Property

        Public ReadOnly Property Detail As String
            Get
                Return Me._Detail
            End Get
        End Property

        Public Shared Function [Error](code As String, message As String, Optional detail As String = "") As DRAVOLIOLayoutDiagnostic
            Return New DRAVOLIOLayoutDiagnostic(DRAVOLIOLayoutDiagnosticSeverity.Error, code, message, detail)
        End Function

        Public Shared Function Warning(code As String, message As String, Optional detail As String = "") As DRAVOLIOLayoutDiagnostic
            Return New DRAVOLIOLayoutDiagnostic(DRAVOLIOLayoutDiagnosticSeverity.Warning, code, message, detail)
        End Function

        Public Overrides Function ToString() As String
            ' Detail is appended after a space only when it contains non-whitespace text. For
            ' example: "Error: DRAVOLIOLayout.NullChild - A layout child was Nothing and was ignored.
            ' Node=Row; ChildIndex=1".
            If String.IsNullOrWhiteSpace(Me.Detail) Then
                Return $"{Me.Severity}: {Me.Code} - {Me.Message}"
            End If
            Return $"{Me.Severity}: {Me.Code} - {Me.Message} {Me.Detail}"
        End Function

    End Class

End Namespace
