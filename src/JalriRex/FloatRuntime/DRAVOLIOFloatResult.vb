' An immutable outcome of a float: a status, an optional value, and an error message that is never
' Nothing. The shared factories build the common cases; only Accepted carries a value, and only
' Failed carries a message.
Namespace JalriRex.FloatRuntime
    Public NotInheritable Class DRAVOLIOFloatResult
        ''' <summary>
        ''' One shared instance for the no-result case, reused on every access rather than rebuilt.
        ''' </summary>
        Public Shared ReadOnly Property None As DRAVOLIOFloatResult = New DRAVOLIOFloatResult(DRAVOLIOFloatResultStatus.None, Nothing, String.Empty)

        Public Shared Function Accepted(value As Object) As DRAVOLIOFloatResult
            Return New DRAVOLIOFloatResult(DRAVOLIOFloatResultStatus.Accepted, value, String.Empty)
        End Function

        Public Shared Function Cancelled() As DRAVOLIOFloatResult
            Return New DRAVOLIOFloatResult(DRAVOLIOFloatResultStatus.Cancelled, Nothing, String.Empty)
        End Function

        Public Shared Function Dismissed() As DRAVOLIOFloatResult
            Return New DRAVOLIOFloatResult(DRAVOLIOFloatResultStatus.Dismissed, Nothing, String.Empty)
        End Function

        Public Shared Function Failed(errorMessage As String) As DRAVOLIOFloatResult
            Return New DRAVOLIOFloatResult(DRAVOLIOFloatResultStatus.Failed, Nothing, errorMessage)
        End Function

        Public ReadOnly Property Status As DRAVOLIOFloatResultStatus
        Public ReadOnly Property Value As Object
        Public ReadOnly Property ErrorMessage As String

        ''' <summary>
        ''' The two-argument form passes an empty error message to the full constructor.
        ''' </summary>
        Public Sub New(status As DRAVOLIOFloatResultStatus, value As Object)
            Me.New(status, value, String.Empty)
        End Sub

        Public Sub New(status As DRAVOLIOFloatResultStatus, value As Object, errorMessage As String)
            Me._Status = status
            Me._Value = value
            ' Nothing becomes an empty string, so Failed(Nothing) gives an ErrorMessage of ""
            ' rather than Nothing.
            Me._ErrorMessage = If(errorMessage, String.Empty)
        End Sub
    End Class
End Namespace
