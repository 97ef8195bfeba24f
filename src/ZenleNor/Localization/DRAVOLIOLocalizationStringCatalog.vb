' Holds a small fixed table of product strings in English, German and Arabic. It offers lookup by
' key, text resolution by culture name with fallback, and English-to-German and English-to-Arabic
' expansion pairs. Every method rebuilds the table through CreateStrings, so there is no shared
' mutable state and each call works on a fresh list.
Option Explicit On
Option Strict On
Option Infer Off

Namespace ZenleNor.Localization

    Friend NotInheritable Class DRAVOLIOLocalizationStringCatalog

        Private Sub New()

        End Sub

        ''' <summary>
        ''' The table has five entries with distinct keys, so a lookup matches at most one.
        ''' </summary>
        Friend Shared Function CreateStrings() As IReadOnlyList(Of DRAVOLIOLocalizationStringEntry)
            Return New List(Of DRAVOLIOLocalizationStringEntry) From {
                New DRAVOLIOLocalizationStringEntry("Product.Button.Apply", "Apply", "Anwenden", "تطبيق"),
                New DRAVOLIOLocalizationStringEntry("Product.Button.Cancel", "Cancel", "Abbrechen", "إلغاء"),
                New DRAVOLIOLocalizationStringEntry("Product.Theme.Current", "Current theme", "Aktuelles Design", "الثيم الحالي"),
                New DRAVOLIOLocalizationStringEntry("Product.DataGrid.Empty", "No rows to display", "Keine Zeilen zum Anzeigen", "لا توجد صفوف لعرضها"),
                New DRAVOLIOLocalizationStringEntry("Product.Localization.Direction", "Layout direction", "Layoutrichtung", "اتجاه التخطيط")
            }.AsReadOnly()
        End Function

        Friend Shared Function ResolveEntry(key As String) As DRAVOLIOLocalizationStringEntry
            ' Keys are trimmed and compared ignoring case, so " product.button.apply " finds
            ' Product.Button.Apply; a null or blank key finds nothing.
            Dim normalizedKey As String = (If(key, String.Empty)).Trim()
            If normalizedKey.Length = 0 Then
                Return Nothing
            End If

            ' A linear scan over a freshly built list on every lookup.
            For Each entry As DRAVOLIOLocalizationStringEntry In CreateStrings()
                If entry Is Nothing Then
                    Continue For
                End If
                If String.Equals(entry.Key, normalizedKey, StringComparison.OrdinalIgnoreCase) Then
                    Return entry
                End If
            Next

            Return Nothing
        End Function

        Friend Shared Function ResolveText(key As String, cultureName As String, fallbackText As String) As String
            Dim entry As DRAVOLIOLocalizationStringEntry = ResolveEntry(key)
            If entry Is Nothing Then
                ' Unknown keys never throw; they return the fallback or the key, as
                ' NormalizeFallback decides.
                Return NormalizeFallback(key, fallbackText)
            End If

            Dim normalizedCulture As String = (If(cultureName, String.Empty)).Trim()
            ' A blank culture name is treated as en-US, which resolves to English.
            If normalizedCulture.Length = 0 Then
                normalizedCulture = "en-US"
            End If

            ' Matching needs the hyphen: "de-AT" gives German, but a bare "de" does not match and
            ' falls through to English.
            If String.Equals(normalizedCulture, "de-DE", StringComparison.OrdinalIgnoreCase) OrElse normalizedCulture.StartsWith("de-", StringComparison.OrdinalIgnoreCase) Then
                Return entry.GermanText
            End If

            ' Likewise "ar-EG" gives Arabic; any other culture, such as fr-FR, gets the English
            ' text.
            If String.Equals(normalizedCulture, "ar-SY", StringComparison.OrdinalIgnoreCase) OrElse normalizedCulture.StartsWith("ar-", StringComparison.OrdinalIgnoreCase) Then
                Return entry.ArabicText
            End If

            Return entry.EnglishText
        End Function

        ''' <summary>
        ''' A non-blank fallback wins after trimming; otherwise the trimmed key itself is returned.
        ''' For example, key "Missing.Key" with fallback "  " gives "Missing.Key", and null for both
        ''' gives an empty string.
        ''' </summary>
        Private Shared Function NormalizeFallback(key As String, fallbackText As String) As String
            Dim normalizedFallback As String = (If(fallbackText, String.Empty)).Trim()
            If normalizedFallback.Length > 0 Then
                Return normalizedFallback
            End If

            Return (If(key, String.Empty)).Trim()
        End Function

        ''' <summary>
        ''' Each entry yields two pairs with English as the source, so the five entries give ten
        ''' samples, in entry order with German before Arabic.
        ''' </summary>
        Friend Shared Function CreateExpansionSamples() As IReadOnlyList(Of DRAVOLIOLocalizationExpansionSample)
            Dim samples As New List(Of DRAVOLIOLocalizationExpansionSample)()
            For Each entry As DRAVOLIOLocalizationStringEntry In CreateStrings()
                samples.Add(New DRAVOLIOLocalizationExpansionSample(entry.Key, "en-US", "de-DE", entry.EnglishText, entry.GermanText))
                samples.Add(New DRAVOLIOLocalizationExpansionSample(entry.Key, "en-US", "ar-SY", entry.EnglishText, entry.ArabicText))
            Next
            Return samples.AsReadOnly()
        End Function

    End Class

End Namespace
