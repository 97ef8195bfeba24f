' Holds the index and display text of an applied filter whose removal was requested; a null text
' becomes an empty string.
Option Strict On
Option Explicit On

Namespace ZenleNor.Components
    Public NotInheritable Class DRAVOLIOAppliedFilterRemoveRequestedEventArgs
        Inherits EventArgs

        Public ReadOnly Property Index As Integer
        Public ReadOnly Property DisplayText As String

        Friend Sub New(index As Integer, displayText As String)
            Me.Index = index
            Me.DisplayText = If(displayText, String.Empty)
        End Sub
    End Class
End Namespace
