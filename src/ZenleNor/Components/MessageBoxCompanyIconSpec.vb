' Describes an optional company icon for a message box, shown either as an image or as fallback
' text depending on Mode.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.Components

    Friend NotInheritable Class MessageBoxCompanyIconSpec

        Friend Property Mode As MessageBoxCompanyIconMode = MessageBoxCompanyIconMode.None
        Friend Property Image As SKImage = Nothing
        Friend Property FallbackText As String = String.Empty

        Friend Function HasVisual() As Boolean
            Select Case Me.Mode
                Case MessageBoxCompanyIconMode.ShowImage
                    Return Me.Image IsNot Nothing
                Case MessageBoxCompanyIconMode.ShowFallback
                    Return Not String.IsNullOrWhiteSpace(Me.FallbackText)
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Space is reserved whenever Mode is not None, even when HasVisual is False, for example
        ''' ShowImage with Image left Nothing.
        ''' </summary>
        Friend Function RequiresLayoutReservation() As Boolean
            Return Me.Mode <> MessageBoxCompanyIconMode.None
        End Function

    End Class

End Namespace
