' Turns a clicked button into a MessageBoxResult. An explicit result in request.ButtonResults at
' the button's index wins unless it is None. Otherwise the label is trimmed, upper-cased and
' matched against known words. Unknown labels fall back to OK when the button is the default or
' the first one, and to None otherwise.
Option Strict On
Option Explicit On

Namespace ZenleNor.Components

    Friend NotInheritable Class MessageBoxResultResolver

        Private Sub New()
        End Sub

        Friend Shared Function Resolve(ByVal request As MessageBoxRequest,
                                       ByVal spec As DRAVOLIOButtonSpec,
                                       ByVal buttonIndex As Integer) As MessageBoxResult
            ' A null request or list, a negative index or an index past the list's end skips
            ' straight to label matching instead of failing.
            If request IsNot Nothing AndAlso
               request.ButtonResults IsNot Nothing AndAlso
               buttonIndex >= 0 AndAlso
               buttonIndex < request.ButtonResults.Count Then

                Dim explicitResult As MessageBoxResult = request.ButtonResults(buttonIndex)
                If explicitResult <> MessageBoxResult.None Then
                    Return explicitResult
                End If
            End If

            If spec Is Nothing Then
                Return MessageBoxResult.None
            End If

            ' For example, " yes " becomes "YES" and resolves to Yes. A null label becomes empty
            ' and falls through to Case Else.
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
                ' Accept and Delete both resolve to OK, so the result alone cannot tell them apart
                ' from a plain OK.
                Case "DELETE"
                    Return MessageBoxResult.OK
                Case Else
                    ' For example, a default "Save" button resolves to OK, and a non-default
                    ' "Later" button at index 1 resolves to None.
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
