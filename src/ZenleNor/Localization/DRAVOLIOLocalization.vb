' Gives callers one entry point to the localization features: snapshots, the culture and string
' catalogs, text lookup and readiness. Each shared member passes the call to a catalog, builder or
' readiness gate. The only logic of its own is the right-to-left check.
Imports System.Globalization
Imports ZenleNor.Application
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Localization

    Friend NotInheritable Class DRAVOLIOLocalization

        ''' <summary>
        ''' The private constructor keeps the class purely shared, so it is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function CreateSnapshot() As DRAVOLIOLocalizationSnapshot
            Return DRAVOLIOLocalizationSnapshotBuilder.Build()
        End Function

        Friend Shared Function GetCultures() As IReadOnlyList(Of DRAVOLIOLocalizationCultureEntry)
            Return DRAVOLIOLocalizationCultureCatalog.CreateCultures()
        End Function

        Friend Shared Function ResolveCulture(ByVal cultureName As String) As DRAVOLIOLocalizationCultureEntry
            Return DRAVOLIOLocalizationCultureCatalog.ResolveCulture(cultureName)
        End Function

        Friend Shared Function GetStrings() As IReadOnlyList(Of DRAVOLIOLocalizationStringEntry)
            Return DRAVOLIOLocalizationStringCatalog.CreateStrings()
        End Function

        ''' <summary>
        ''' When fallbackText is omitted it is Nothing; it is passed to the string catalog
        ''' unchanged.
        ''' </summary>
        Friend Shared Function ResolveText(ByVal key As String,
                                           ByVal cultureName As String,
                                           Optional ByVal fallbackText As String = Nothing) As String
            Return DRAVOLIOLocalizationStringCatalog.ResolveText(key, cultureName, fallbackText)
        End Function

        ''' <summary>
        ''' The lookup uses the name of the UI culture only; the formatting culture is not
        ''' considered here.
        ''' </summary>
        Friend Shared Function ResolveCurrentCulture() As DRAVOLIOLocalizationCultureEntry
            Return ResolveCulture(CultureInfo.CurrentUICulture.Name)
        End Function

        ''' <summary>
        ''' A catalog entry marked right-to-left wins at once. A missing or left-to-right entry
        ''' falls back to the .NET TextInfo of both the formatting and UI cultures, and either one
        ''' being right-to-left is enough. Any exception goes to the silencer and is reported as
        ''' left-to-right.
        ''' </summary>
        Friend Shared Function IsCurrentRightToLeft() As Boolean
            Try
                Dim currentCulture = ResolveCurrentCulture()
                If currentCulture IsNot Nothing AndAlso currentCulture.IsRightToLeft Then Return True

                Return CultureInfo.CurrentCulture.TextInfo.IsRightToLeft OrElse
                       CultureInfo.CurrentUICulture.TextInfo.IsRightToLeft
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOLocalization.IsCurrentRightToLeft")
                Return False
            End Try
        End Function

        Friend Shared Function EvaluateReadiness() As DRAVOLIOLocalizationReadinessReport
            Return DRAVOLIOLocalizationReadinessGate.Evaluate()
        End Function

    End Class

End Namespace
