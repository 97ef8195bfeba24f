Option Explicit On
Option Strict On
Option Infer Off

Namespace ZenleNor.Localization

    Friend NotInheritable Class DRAVOLIOLocalizationSnapshotBuilder

        ''' <summary>
        ''' The private, empty constructor keeps the class from being instantiated, so callers reach
        ''' it only through the shared Build function.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Format samples are built from the same culture list that goes into the snapshot.
        ''' </summary>
        Friend Shared Function Build() As DRAVOLIOLocalizationSnapshot
            Dim cultures As IReadOnlyList(Of DRAVOLIOLocalizationCultureEntry) = DRAVOLIOLocalizationCultureCatalog.CreateCultures()
            Dim strings As IReadOnlyList(Of DRAVOLIOLocalizationStringEntry) = DRAVOLIOLocalizationStringCatalog.CreateStrings()
            ' This call must come after the culture list is created, because that list is its only
            ' input.
            Dim samples As IReadOnlyList(Of DRAVOLIOLocalizationFormatSample) = DRAVOLIOLocalizationFormatPreviewBuilder.CreateSamples(cultures)
            Dim expansionSamples As IReadOnlyList(Of DRAVOLIOLocalizationExpansionSample) = DRAVOLIOLocalizationStringCatalog.CreateExpansionSamples()

            ' The snapshot takes the current contract version, then the four lists in this fixed
            ' order: cultures, strings, format samples and expansion samples.
            Return New DRAVOLIOLocalizationSnapshot(DRAVOLIOLocalizationContractVersion.Current, cultures, strings, samples, expansionSamples)
        End Function

    End Class

End Namespace
