' Defines one validation rule, made up of a kind, a message and an optional predicate. Instances
' come only from the Required and Custom factories because the constructor is Private. Validate
' picks its check by kind. Required rules ignore the predicate and test for presence through
' HasRequiredValue, while Custom rules run the caller's predicate. The message is trimmed, and
' Nothing becomes "".
Namespace ZenleNor.FormValidation
Friend NotInheritable Class DRAVOLIOFormValidationRule
    ''' <summary>
    ''' Stays Nothing for Required rules, because Required passes no predicate to the constructor.
    ''' </summary>
    Private ReadOnly _predicate As Func(Of Object, Boolean)
    Private _Kind As DRAVOLIOFormValidationRuleKind
    Private _Message As String

    Private Sub New(kind As DRAVOLIOFormValidationRuleKind,
                    message As String,
                    predicate As Func(Of Object, Boolean))
        _Kind = kind
        _Message = Normalize(message)
        _predicate = predicate
    End Sub

    Friend ReadOnly Property Kind As DRAVOLIOFormValidationRuleKind
        Get
            Return _Kind
        End Get
    End Property

    Friend ReadOnly Property Message As String
        Get
            Return _Message
        End Get
    End Property

    ''' <summary>
    ''' When the caller gives no message, the rule uses the built-in default text.
    ''' </summary>
    Friend Shared Function Required(Optional message As String = "This field is required.") As DRAVOLIOFormValidationRule
        Return New DRAVOLIOFormValidationRule(DRAVOLIOFormValidationRuleKind.Required, message, Nothing)
    End Function

    Friend Shared Function Custom(message As String, predicate As Func(Of Object, Boolean)) As DRAVOLIOFormValidationRule
        Return New DRAVOLIOFormValidationRule(DRAVOLIOFormValidationRuleKind.Custom, message, predicate)
    End Function

    Friend Function Validate(value As Object) As Boolean
        If Kind = DRAVOLIOFormValidationRuleKind.Required Then Return HasRequiredValue(value)
        ' A Custom rule built with a Nothing predicate passes every value.
        If _predicate Is Nothing Then Return True

        ' An exception from the predicate counts as a failed rule instead of reaching the caller.
        Try
            Return _predicate.Invoke(value)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Nothing and DBNull fail. A string passes only if it holds a non-whitespace character, so "
    ''' " fails. An enumerable passes only if it yields at least one item, so an empty array fails.
    ''' Any other value passes, including 0 and False.
    ''' </summary>
    Private Shared Function HasRequiredValue(value As Object) As Boolean
        If value Is Nothing OrElse value Is DBNull.Value Then Return False

        Dim text As String = TryCast(value, String)
        If text IsNot Nothing Then Return text.Trim().Length > 0

        Dim enumerable As System.Collections.IEnumerable = TryCast(value, System.Collections.IEnumerable)
        If enumerable IsNot Nothing AndAlso Not (TypeOf value Is String) Then
            Dim enumerator As System.Collections.IEnumerator = Nothing
            ' The Finally block disposes the enumerator whether MoveNext returns or throws.
            ' Exceptions from GetEnumerator or MoveNext are not caught here and reach the caller,
            ' unlike predicate exceptions in Validate.
            Try
                enumerator = enumerable.GetEnumerator()
                Return enumerator IsNot Nothing AndAlso enumerator.MoveNext()
            Finally
                Dim disposable As IDisposable = TryCast(enumerator, IDisposable)
                If disposable IsNot Nothing Then disposable.Dispose()
            End Try
        End If

        Return True
    End Function

    Private Shared Function Normalize(value As String) As String
        Return (If(value, String.Empty)).Trim()
    End Function

End Class
End Namespace
