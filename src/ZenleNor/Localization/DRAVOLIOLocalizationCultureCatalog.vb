' Builds read-only culture rows for three fixed cultures, taking names, the decimal separator and
' the short date pattern from the framework's CultureInfo data. Text direction and layout flow are
' not read from that data but passed in per culture. ResolveCulture looks a name up in a freshly
' built list and falls back to a new en-US row.
Imports System
Imports System.Collections.Generic
Imports System.Globalization

Namespace ZenleNor.Localization
''' <summary>
''' Product-owned culture fact factory.
'''
''' The factory converts the framework-supported cultures into ZenleNor-owned
''' snapshot rows. It does not mutate Thread.CurrentCulture.
''' </summary>
Friend NotInheritable Class DRAVOLIOLocalizationCultureCatalog
    ''' <summary>
    ''' The private constructor keeps the class to its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function CreateCultures() As IReadOnlyList(Of DRAVOLIOLocalizationCultureEntry)
        Return New List(Of DRAVOLIOLocalizationCultureEntry) From {
            CreateCulture("en-US", DRAVOLIOLocalizationTextDirection.LeftToRight, DRAVOLIOLocalizationLayoutFlow.Standard),
            CreateCulture("de-DE", DRAVOLIOLocalizationTextDirection.LeftToRight, DRAVOLIOLocalizationLayoutFlow.Standard),
            CreateCulture("ar-SY", DRAVOLIOLocalizationTextDirection.RightToLeft, DRAVOLIOLocalizationLayoutFlow.Mirrored)
        }.AsReadOnly()
    End Function

    ''' <summary>
    ''' The name is trimmed and matched ignoring case, so " de-de " finds de-DE. Null, empty or
    ''' unknown names get the en-US row. Every call rebuilds all three rows.
    ''' </summary>
    Friend Shared Function ResolveCulture(cultureName As String) As DRAVOLIOLocalizationCultureEntry
        Dim normalized = If(cultureName, String.Empty).Trim()
        For Each culture In CreateCultures()
            If String.Equals(culture.CultureName, normalized, StringComparison.OrdinalIgnoreCase) Then Return culture
        Next
        Return CreateCulture("en-US", DRAVOLIOLocalizationTextDirection.LeftToRight, DRAVOLIOLocalizationLayoutFlow.Standard)
    End Function

    ''' <summary>
    ''' GetCultureInfo throws CultureNotFoundException for a name the platform does not know, so
    ''' only known culture names may be passed.
    ''' </summary>
    Private Shared Function CreateCulture(cultureName As String, direction As DRAVOLIOLocalizationTextDirection, layoutFlow As DRAVOLIOLocalizationLayoutFlow) As DRAVOLIOLocalizationCultureEntry
        Dim info = CultureInfo.GetCultureInfo(cultureName)
        Return New DRAVOLIOLocalizationCultureEntry(
            info.Name,
            info.EnglishName,
            info.NativeName,
            info.DisplayName,
            direction,
            layoutFlow,
            info.NumberFormat.NumberDecimalSeparator,
            info.DateTimeFormat.ShortDatePattern)
    End Function
End Class
End Namespace
