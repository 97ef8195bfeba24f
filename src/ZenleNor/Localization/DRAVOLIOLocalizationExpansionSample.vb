' Holds one key translated into a source and a target culture, and measures how much longer the
' target text is. Pairs whose growth is large enough are flagged as needing a layout that can
' stretch.
Namespace ZenleNor.Localization

    Friend NotInheritable Class DRAVOLIOLocalizationExpansionSample

        Friend Sub New(ByVal key As String, ByVal sourceCultureName As String, ByVal targetCultureName As String, ByVal sourceText As String, ByVal targetText As String)
            ' Every value is trimmed and Nothing becomes an empty string, so the length checks
            ' below never meet a null.
            _Key = Normalize(key)
            _SourceCultureName = Normalize(sourceCultureName)
            _TargetCultureName = Normalize(targetCultureName)
            _SourceText = Normalize(sourceText)
            _TargetText = Normalize(targetText)
        End Sub

        Friend ReadOnly Property Key As String

        Friend ReadOnly Property SourceCultureName As String

        Friend ReadOnly Property TargetCultureName As String

        Friend ReadOnly Property SourceText As String

        Friend ReadOnly Property TargetText As String

        Friend ReadOnly Property ExpansionRatio As Double
            Get
                ' An empty source gives a ratio of 0 instead of dividing by zero, so such a sample
                ' is never flagged.
                If SourceText.Length = 0 Then Return 0
                Return CDbl(TargetText.Length) / CDbl(SourceText.Length)
            End Get
        End Property

        Friend ReadOnly Property RequiresFlexibleLayout As Boolean
            Get
                ' With a 20-character source, a 27-character target gives exactly 1.35 and is
                ' flagged; a 26-character target gives 1.3 and is not.
                Return ExpansionRatio >= 1.35R
            End Get
        End Property

        Private Shared Function Normalize(ByVal value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class

End Namespace
