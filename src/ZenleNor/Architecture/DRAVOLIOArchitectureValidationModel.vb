' Holds the output of architecture validation. Each issue is immutable and tagged with a severity
' and the component type it concerns, and issues are collected into a result that only grows
' through AddIssue.
Namespace ZenleNor.Architecture
    Friend NotInheritable Class DRAVOLIOArchitectureValidationIssue

        Friend ReadOnly Property Severity As DRAVOLIOArchitectureValidationSeverity
        Friend ReadOnly Property ComponentType As Type
        Friend ReadOnly Property Message As String

        Friend Sub New(severity As DRAVOLIOArchitectureValidationSeverity,
                       componentType As Type,
                       message As String)
            Me.Severity = severity
            Me.ComponentType = componentType
            Me.Message = message
        End Sub

        Public Overrides Function ToString() As String
            Dim name = If(ComponentType Is Nothing, "<unknown>", ComponentType.FullName)
            ' Formats as [Severity] FullName -> Message. For example, an Error issue whose
            ' ComponentType is Nothing prints as [Error] <unknown> -> followed by the message.
            Return "[" & Severity.ToString() & "] " & name & " -> " & Message
        End Function

    End Class

    Friend NotInheritable Class DRAVOLIOArchitectureValidationResult

        Private ReadOnly _issues As List(Of DRAVOLIOArchitectureValidationIssue)

        Friend Sub New()
            _issues = New List(Of DRAVOLIOArchitectureValidationIssue)()
        End Sub

        ''' <summary>
        ''' The backing list is returned through a read-only interface, so outside code reads issues
        ''' while AddIssue stays the way to add them.
        ''' </summary>
        Friend ReadOnly Property Issues As IReadOnlyList(Of DRAVOLIOArchitectureValidationIssue)
            Get
                Return _issues
            End Get
        End Property

        Friend ReadOnly Property HasErrors As Boolean
            Get
                ' True only when some issue has Error severity; a result holding only other
                ' severities reports no errors.
                Return _issues.Any(Function(x) x.Severity = DRAVOLIOArchitectureValidationSeverity.Error)
            End Get
        End Property

        Friend Sub AddIssue(severity As DRAVOLIOArchitectureValidationSeverity,
                            componentType As Type,
                            message As String)
            _issues.Add(New DRAVOLIOArchitectureValidationIssue(severity, componentType, message))
        End Sub

    End Class
End Namespace
