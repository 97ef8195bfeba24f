' Turns a sequence of culture entries into one formatting preview per usable culture. Each preview
' renders the same fixed number, money amount, percentage and date through that culture's
' CultureInfo, so the outputs can be compared side by side. Entries that are null or have a blank
' culture name are skipped rather than producing empty samples.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Globalization

Namespace ZenleNor.Localization

    Friend NotInheritable Class DRAVOLIOLocalizationFormatPreviewBuilder

        Private Sub New()

        End Sub

        Friend Shared Function CreateSamples(cultures As IEnumerable(Of DRAVOLIOLocalizationCultureEntry)) As IReadOnlyList(Of DRAVOLIOLocalizationFormatSample)
            Dim samples As New List(Of DRAVOLIOLocalizationFormatSample)()
            ' A null sequence yields an empty read-only list instead of throwing.
            If cultures Is Nothing Then
                Return samples.AsReadOnly()
            End If

            Dim numberValue As Decimal = 12345.67D
            Dim moneyValue As Decimal = 1234.5D
            Dim percentValue As Double = 0.275R
            Dim dateValue As New Date(2026, 6, 13)

            For Each cultureEntry As DRAVOLIOLocalizationCultureEntry In cultures
                If cultureEntry Is Nothing OrElse String.IsNullOrWhiteSpace(cultureEntry.CultureName) Then
                    Continue For
                End If

                ' GetCultureInfo throws CultureNotFoundException for a name the runtime does not
                ' know, and that ends the whole call.
                Dim info As CultureInfo = CultureInfo.GetCultureInfo(cultureEntry.CultureName)
                ' For example, en-US gives "12,345.67" for N2 and de-DE gives "12.345,67"; P0
                ' shows 27.5 percent rounded to 28.
                samples.Add(New DRAVOLIOLocalizationFormatSample(
                            cultureEntry.CultureName,
                            numberValue.ToString("N2", info),
                            moneyValue.ToString("C", info),
                            percentValue.ToString("P0", info),
                            dateValue.ToString("d", info)))
            Next

            Return samples.AsReadOnly()
        End Function

    End Class

End Namespace
