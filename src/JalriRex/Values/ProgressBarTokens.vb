Imports System.Diagnostics.CodeAnalysis

Namespace JalriRex.Values
' Owner of ProgressBar control sizing and rendering.
Friend NotInheritable Class ProgressBarTokens
    ''' <summary>
    ''' The fixed bar height of 26 is the only token for ProgressBar.
    ''' </summary>
    Friend Const Height As Single = 26.0F

    Private Sub New()
    End Sub
End Class
End Namespace
