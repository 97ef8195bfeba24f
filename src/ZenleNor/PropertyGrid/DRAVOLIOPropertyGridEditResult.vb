' Carries the outcome of one property edit as an immutable value: a success flag, the property
' name, the values before and after, and a message. The constructor trims the name and message
' through the text helper's Normalize, so neither is Nothing. Three shared factories cover the
' changed, unchanged and failed outcomes, each with a fixed message or a caller's message.
Namespace ZenleNor.PropertyGrid

    ''' <summary>
    ''' Internal result object for DRAVOLIO PropertyGrid editing flows.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPropertyGridEditResult

        Private ReadOnly _Success As Boolean
        Private ReadOnly _PropertyName As String
        Private ReadOnly _OldValue As Object
        Private ReadOnly _NewValue As Object
        Private ReadOnly _Message As String

        ''' <summary>
        ''' Old and new values are stored exactly as passed, with no comparison or conversion. Only
        ''' the two strings are normalized, so Nothing or whitespace becomes an empty string.
        ''' </summary>
        Friend Sub New(success As Boolean, propertyName As String, oldValue As Object, newValue As Object, message As String)
            _Success = success
            _PropertyName = DRAVOLIOPropertyGridText.Normalize(propertyName, String.Empty)
            _OldValue = oldValue
            _NewValue = newValue
            _Message = DRAVOLIOPropertyGridText.Normalize(message, String.Empty)
        End Sub

        Friend ReadOnly Property Success As Boolean
            Get
                Return _Success
            End Get
        End Property

        Friend ReadOnly Property PropertyName As String
            Get
                Return _PropertyName
            End Get
        End Property

        Friend ReadOnly Property OldValue As Object
            Get
                Return _OldValue
            End Get
        End Property

        Friend ReadOnly Property NewValue As Object
            Get
                Return _NewValue
            End Get
        End Property

        Friend ReadOnly Property Message As String
            Get
                Return _Message
            End Get
        End Property

        Friend Shared Function Changed(propertyName As String, oldValue As Object, newValue As Object) As DRAVOLIOPropertyGridEditResult
            Return New DRAVOLIOPropertyGridEditResult(True, propertyName, oldValue, newValue, "Value changed.")
        End Function

        ''' <summary>
        ''' This counts as a success, and the same object is stored as both the old and the new
        ''' value.
        ''' </summary>
        Friend Shared Function Unchanged(propertyName As String, value As Object) As DRAVOLIOPropertyGridEditResult
            Return New DRAVOLIOPropertyGridEditResult(True, propertyName, value, value, "Value unchanged.")
        End Function

        ''' <summary>
        ''' Both values are left as Nothing, and a blank message stays empty after normalization.
        ''' </summary>
        Friend Shared Function Failed(propertyName As String, message As String) As DRAVOLIOPropertyGridEditResult
            Return New DRAVOLIOPropertyGridEditResult(False, propertyName, Nothing, Nothing, message)
        End Function

    End Class

End Namespace
