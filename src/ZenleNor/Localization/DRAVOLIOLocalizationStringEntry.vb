' Holds one localization key with its English, German and Arabic texts. The constructor trims each
' value and turns Nothing into an empty string, so no property ever returns Nothing.
Namespace ZenleNor.Localization
Friend NotInheritable Class DRAVOLIOLocalizationStringEntry
    Friend Sub New(ByVal key As String, ByVal englishText As String, ByVal germanText As String, ByVal arabicText As String)
        Me.Key = Normalize(key)
        Me.EnglishText = Normalize(englishText)
        Me.GermanText = Normalize(germanText)
        Me.ArabicText = Normalize(arabicText)
    End Sub

    Friend ReadOnly Property Key As String

    Friend ReadOnly Property EnglishText As String

    Friend ReadOnly Property GermanText As String

    Friend ReadOnly Property ArabicText As String

    ''' <summary>
    ''' Counts as complete only when the key and all three texts are non-empty after trimming, so a
    ''' whitespace-only text counts as missing.
    ''' </summary>
    Friend ReadOnly Property IsComplete As Boolean
        Get
            Return Me.Key.Length > 0 AndAlso
            Me.EnglishText.Length > 0 AndAlso
            Me.GermanText.Length > 0 AndAlso
            Me.ArabicText.Length > 0
        End Get
    End Property

    Private Shared Function Normalize(ByVal value As String) As String
        Return If(value, String.Empty).Trim()
    End Function
End Class
End Namespace
