' Maps a pressed button to a MessageBoxResult. The request's ButtonResults entry at that index
' wins when it exists and is not None; otherwise the button's text decides. The text is trimmed
' and upper-cased first, so " cancel " matches CANCEL, and both ACCEPT and DELETE count as OK.
Option Strict Off
Option Explicit On

Namespace JalriRex.Components
''' <summary>
''' Translates request-owned semantic button results first, then falls back to
''' conservative normalization for simpler internal callers.
''' </summary>
Friend NotInheritable Class MessageBoxResultResolver

    Private Sub New()
    End Sub

    Public Shared Function Resolve(request As MessageBoxRequest,
                                   spec As DRAVOLIOButtonSpec,
                                   buttonIndex As Integer) As MessageBoxResult
        ' A negative or out-of-range index skips the request's results and goes straight to text
        ' matching.
        If request IsNot Nothing AndAlso
           request.ButtonResults IsNot Nothing AndAlso
           buttonIndex >= 0 AndAlso
           buttonIndex < request.ButtonResults.Count Then

            Dim requestResult As MessageBoxResult = request.ButtonResults(buttonIndex)
            ' A None entry falls through to text matching instead of being returned.
            If requestResult <> MessageBoxResult.None Then
                Return requestResult
            End If
        End If

        ' A null spec gives None, even for the default position at index 0.
        If spec Is Nothing Then
            Return MessageBoxResult.None
        End If

        Dim normalizedText As String = (If(spec.Text, String.Empty)).Trim().ToUpperInvariant()

        Select Case normalizedText
            Case "OK"
                Return MessageBoxResult.OK
            Case "ACCEPT"
                Return MessageBoxResult.OK
            Case "CANCEL"
                Return MessageBoxResult.Cancel
            Case "YES"
                Return MessageBoxResult.Yes
            Case "NO"
                Return MessageBoxResult.No
            Case "RETRY"
                Return MessageBoxResult.Retry
            Case "ABORT"
                Return MessageBoxResult.Abort
            Case "IGNORE"
                Return MessageBoxResult.Ignore
            Case "CLOSE"
                Return MessageBoxResult.Close
            Case "DELETE"
                Return MessageBoxResult.OK
            Case Else
                ' For unrecognised text, a default button or the first button reports OK, and any
                ' other button reports None; for example, "Save" at index 1 that is not default
                ' gives None.
                If spec.IsDefault Then
                    Return MessageBoxResult.OK
                End If

                If buttonIndex = 0 Then
                    Return MessageBoxResult.OK
                End If

                Return MessageBoxResult.None
        End Select
    End Function

End Class
End Namespace
