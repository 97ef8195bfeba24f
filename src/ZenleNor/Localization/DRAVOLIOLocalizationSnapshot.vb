' Captures a fixed picture of the localization data: cultures, localized strings, format samples
' and text-expansion samples, together with the contract version they were produced under. The
' constructor copies each incoming sequence into its own read-only list. Items added to or removed
' from the source collections later do not reach the snapshot, and a sequence passed as Nothing
' becomes an empty list. The counts and flags are derived from those lists on every read.
' ReadyForProductLayer combines them into a single gate.
Namespace ZenleNor.Localization

    Friend NotInheritable Class DRAVOLIOLocalizationSnapshot

        Friend Sub New(ByVal contractVersion As Integer,
                       ByVal cultures As IEnumerable(Of DRAVOLIOLocalizationCultureEntry),
                       ByVal localizedStrings As IEnumerable(Of DRAVOLIOLocalizationStringEntry),
                       ByVal formatSamples As IEnumerable(Of DRAVOLIOLocalizationFormatSample),
                       ByVal expansionSamples As IEnumerable(Of DRAVOLIOLocalizationExpansionSample))
            ' The version is stored as given and compared with
            ' DRAVOLIOLocalizationContractVersion.Current only in ReadyForProductLayer, so an
            ' outdated snapshot can still be built and inspected.
            _ContractVersion = contractVersion
            _Cultures = CopyCultures(cultures)
            _LocalizedStrings = CopyStrings(localizedStrings)
            _FormatSamples = CopyFormatSamples(formatSamples)
            _ExpansionSamples = CopyExpansionSamples(expansionSamples)
        End Sub

        Friend ReadOnly Property ContractVersion As Integer

        Friend ReadOnly Property Cultures As IReadOnlyList(Of DRAVOLIOLocalizationCultureEntry)

        Friend ReadOnly Property LocalizedStrings As IReadOnlyList(Of DRAVOLIOLocalizationStringEntry)

        Friend ReadOnly Property FormatSamples As IReadOnlyList(Of DRAVOLIOLocalizationFormatSample)

        Friend ReadOnly Property ExpansionSamples As IReadOnlyList(Of DRAVOLIOLocalizationExpansionSample)

        ''' <summary>
        ''' The counts are read from the copied lists each time, so any sequence passed as Nothing
        ''' counts as 0.
        ''' </summary>
        Friend ReadOnly Property CultureCount As Integer
            Get
                Return Cultures.Count
            End Get
        End Property

        Friend ReadOnly Property LocalizedStringCount As Integer
            Get
                Return LocalizedStrings.Count
            End Get
        End Property

        Friend ReadOnly Property FormatSampleCount As Integer
            Get
                Return FormatSamples.Count
            End Get
        End Property

        Friend ReadOnly Property ExpansionSampleCount As Integer
            Get
                Return ExpansionSamples.Count
            End Get
        End Property

        ''' <summary>
        ''' The copy does not filter out null entries, so both culture checks skip them instead of
        ''' throwing.
        ''' </summary>
        Friend ReadOnly Property HasRightToLeftCulture As Boolean
            Get
                Return Cultures.Any(Function(culture) culture IsNot Nothing AndAlso culture.IsRightToLeft)
            End Get
        End Property

        Friend ReadOnly Property HasMirroredLayoutCulture As Boolean
            Get
                Return Cultures.Any(Function(culture) culture IsNot Nothing AndAlso culture.UsesMirroredLayout)
            End Get
        End Property

        Friend ReadOnly Property ReadyForProductLayer As Boolean
            Get
                ' Readiness needs all of these: the current contract version; at least 3 cultures, 3
                ' strings and 3 expansion samples; at least as many format samples as cultures,
                ' counted only and not matched per culture; at least one right-to-left culture and
                ' one mirrored-layout culture; and every string and format sample non-null and
                ' complete. The ratios of the expansion samples are not checked here. A single
                ' null string or format sample makes the whole snapshot not ready.
                Return ContractVersion = DRAVOLIOLocalizationContractVersion.Current AndAlso
                       CultureCount >= 3 AndAlso
                       LocalizedStringCount >= 3 AndAlso
                       FormatSampleCount >= CultureCount AndAlso
                       ExpansionSampleCount >= 3 AndAlso
                       HasRightToLeftCulture AndAlso
                       HasMirroredLayoutCulture AndAlso
                       LocalizedStrings.All(Function(entry) entry IsNot Nothing AndAlso entry.IsComplete) AndAlso
                       FormatSamples.All(Function(sample) sample IsNot Nothing AndAlso sample.IsComplete)
            End Get
        End Property

        ''' <summary>
        ''' All four copy helpers work the same way. They enumerate the source once into a new list,
        ''' so a lazy sequence is evaluated here at construction. They expose only a read-only
        ''' wrapper, so callers cannot add or remove entries afterwards.
        ''' </summary>
        Private Shared Function CopyCultures(ByVal items As IEnumerable(Of DRAVOLIOLocalizationCultureEntry)) As IReadOnlyList(Of DRAVOLIOLocalizationCultureEntry)
            Dim list As New List(Of DRAVOLIOLocalizationCultureEntry)()
            If items IsNot Nothing Then list.AddRange(items)
            Return list.AsReadOnly()
        End Function

        Private Shared Function CopyStrings(ByVal items As IEnumerable(Of DRAVOLIOLocalizationStringEntry)) As IReadOnlyList(Of DRAVOLIOLocalizationStringEntry)
            Dim list As New List(Of DRAVOLIOLocalizationStringEntry)()
            If items IsNot Nothing Then list.AddRange(items)
            Return list.AsReadOnly()
        End Function

        Private Shared Function CopyFormatSamples(ByVal items As IEnumerable(Of DRAVOLIOLocalizationFormatSample)) As IReadOnlyList(Of DRAVOLIOLocalizationFormatSample)
            Dim list As New List(Of DRAVOLIOLocalizationFormatSample)()
            If items IsNot Nothing Then list.AddRange(items)
            Return list.AsReadOnly()
        End Function

        Private Shared Function CopyExpansionSamples(ByVal items As IEnumerable(Of DRAVOLIOLocalizationExpansionSample)) As IReadOnlyList(Of DRAVOLIOLocalizationExpansionSample)
            Dim list As New List(Of DRAVOLIOLocalizationExpansionSample)()
            If items IsNot Nothing Then list.AddRange(items)
            Return list.AsReadOnly()
        End Function

    End Class

End Namespace
