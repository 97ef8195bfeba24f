' Wraps a predicate over a field's read value together with a rule kind and a message. Field
' states call each rule's Validate and turn a false result into a message. Required is the only
' factory here, and it checks that a value is present.
Imports System

Namespace ZenleNor.FormValidation

    Friend NotInheritable Class DRAVOLIOFormValidationRule

        Private Sub New(kind As DRAVOLIOFormValidationRuleKind,
                        message As String,
                        validator As Func(Of Object, Boolean))

            Me.Kind = kind
            Me.Message = If(message, String.Empty).Trim()
            _validator = validator

        End Sub

        Friend ReadOnly Property Kind As DRAVOLIOFormValidationRuleKind

        Friend ReadOnly Property Message As String

        Private ReadOnly _validator As Func(Of Object, Boolean)

        ''' <summary>
        ''' A rule without a predicate always passes, and a predicate that throws is treated as a
        ''' failure rather than propagated.
        ''' </summary>
        Friend Function Validate(value As Object) As Boolean

            If _validator Is Nothing Then
                Return True
            End If

            Try
                Return _validator(value)
            Catch
                Return False
            End Try

        End Function

        Friend Shared Function Required(Optional message As String = "") As DRAVOLIOFormValidationRule

            Return New DRAVOLIOFormValidationRule(
                DRAVOLIOFormValidationRuleKind.Required,
                message,
                AddressOf IsPresent)

        End Function

        ''' <summary>
        ''' Nothing and DBNull are absent, and a string counts only if it has non-whitespace text,
        ''' so "  " fails. Any other value, including 0 or False, is present.
        ''' </summary>
        Private Shared Function IsPresent(value As Object) As Boolean

            If value Is Nothing OrElse value Is DBNull.Value Then
                Return False
            End If

            Dim text = TryCast(value, String)
            If text IsNot Nothing Then
                Return text.Trim().Length > 0
            End If

            Return True

        End Function

    End Class

End Namespace
