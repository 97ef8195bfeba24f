' Defines a fixed spacing scale from Ss at 1 up to Xl at 24, with Xs 6, Sm 10, Md 14 and Lg 18
' between them.
Imports System.Diagnostics.CodeAnalysis

Namespace JalriRex.Values
Friend NotInheritable Class CoreSpacingTokens
    Friend Const Ss As Single = 1.0F
    Friend Const Xs As Single = 6.0F
    Friend Const Sm As Single = 10.0F
    Friend Const Md As Single = 14.0F
    Friend Const Lg As Single = 18.0F
    Friend Const Xl As Single = 24.0F

    Private Sub New()
    End Sub
End Class
End Namespace
