Namespace ZenleNor.Localization
''' <summary>
''' Holds sample text as given, trimmed, with null stored as empty. IsComplete needs the culture
''' name and all four samples non-empty after trimming.
''' </summary>
Friend NotInheritable Class DRAVOLIOLocalizationFormatSample
    ''' <summary>
    ''' An incomplete sample still constructs, because nothing is rejected here; callers learn about
    ''' gaps from IsComplete instead.
    ''' </summary>
    Friend Sub New(ByVal cultureName As String, ByVal numberSample As String, ByVal currencySample As String, ByVal percentSample As String, ByVal dateSample As String)
        Me.CultureName = Normalize(cultureName)
        Me.NumberSample = Normalize(numberSample)
        Me.CurrencySample = Normalize(currencySample)
        Me.PercentSample = Normalize(percentSample)
        Me.DateSample = Normalize(dateSample)
    End Sub

    Friend ReadOnly Property CultureName As String
    Friend ReadOnly Property NumberSample As String
    Friend ReadOnly Property CurrencySample As String
    Friend ReadOnly Property PercentSample As String
    Friend ReadOnly Property DateSample As String

    Friend ReadOnly Property IsComplete As Boolean
        Get
            ' AndAlso stops at the first empty field; for example, a percentSample of "  " is
            ' stored as empty, so this returns False even when the other four are filled.
            Return Me.CultureName.Length > 0 AndAlso
            Me.NumberSample.Length > 0 AndAlso
            Me.CurrencySample.Length > 0 AndAlso
            Me.PercentSample.Length > 0 AndAlso
            Me.DateSample.Length > 0
        End Get
    End Property

    ''' <summary>
    ''' Same rule as the culture entry's Normalize, kept as a separate private copy, so changing one
    ''' does not change the other.
    ''' </summary>
    Private Shared Function Normalize(ByVal value As String) As String
        Return If(value, String.Empty).Trim()
    End Function
End Class
End Namespace
