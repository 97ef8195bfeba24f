' Defines three immutable result types for a render verification run: a progress report, a
' per-scenario comparison result, and a snapshot that aggregates those results. Every constructor
' is Friend, so instances are built only inside this assembly, and each one turns null strings
' into empty strings. An entry stores paths to baseline, current and difference image files and
' decodes them with SkiaSharp only when asked. The snapshot takes a copied list of entries, counts
' them by outcome and derives an overall pass or approval state.
Imports SkiaSharp

Namespace ZenleNor.Verification
Public NotInheritable Class DRAVOLIORenderVerificationProgressInfo

    Friend Sub New(
        completedScenarios As Integer,
        totalScenarios As Integer,
        statusText As String,
        currentTarget As String,
        currentScenario As String)
        ' NaN means no override, so Percent computes its value from the scenario counts instead.
        Me.New(completedScenarios, totalScenarios, statusText, currentTarget, currentScenario, Double.NaN)
    End Sub

    Friend Sub New(
        completedScenarios As Integer,
        totalScenarios As Integer,
        statusText As String,
        currentTarget As String,
        currentScenario As String,
        percentOverride As Double)
        ' Negative counts become zero, but completed is not capped at total. A report of 7 of 5
        ' gives 140 in Percent, which its upper clamp reduces to 100.
        _CompletedScenarios = Math.Max(0, completedScenarios)
        _TotalScenarios = Math.Max(0, totalScenarios)
        _StatusText = If(statusText, String.Empty)
        _CurrentTarget = If(currentTarget, String.Empty)
        _CurrentScenario = If(currentScenario, String.Empty)
        ' The override is stored as given, including NaN or values outside 0 to 100, because
        ' clamping happens in Percent.
        _PercentOverride = percentOverride
    End Sub

    Public ReadOnly Property CompletedScenarios As Integer

    Public ReadOnly Property TotalScenarios As Integer

    Public ReadOnly Property StatusText As String

    Public ReadOnly Property CurrentTarget As String

    Public ReadOnly Property CurrentScenario As String

    Public ReadOnly Property PercentOverride As Double

    ''' <summary>
    ''' For example, 3 of 8 gives 37.5. An override of 120 gives 100, and -5 gives 0. A total of
    ''' zero gives 0 whatever the completed count is.
    ''' </summary>
    Public ReadOnly Property Percent As Double
        Get
            If Not Double.IsNaN(PercentOverride) Then
                Return Math.Max(0.0, Math.Min(100.0, PercentOverride))
            End If

            If TotalScenarios <= 0 Then
                Return 0.0
            End If

            Return Math.Max(0.0, Math.Min(100.0, CompletedScenarios / CDbl(TotalScenarios) * 100.0))
        End Get
    End Property

End Class

''' <summary>
''' Holds the outcome of one scenario together with its image paths and pixel metrics. The numbers
''' are stored without any range checks.
''' </summary>
Public NotInheritable Class DRAVOLIORenderVerificationEntry

    Private ReadOnly _baselineImagePath As String
    Private ReadOnly _currentImagePath As String
    Private ReadOnly _differenceImagePath As String

    Friend Sub New(
        targetId As String,
        targetName As String,
        scenarioId As String,
        displayName As String,
        componentKey As String,
        stateKey As String,
        themeKey As String,
        dpiScale As Single,
        widthPx As Integer,
        heightPx As Integer,
        baselineImagePath As String,
        currentImagePath As String,
        differenceImagePath As String,
        outcome As DRAVOLIORenderVerificationOutcome,
        pixelCount As Integer,
        differentPixelCount As Integer,
        maxChannelDelta As Integer,
        differenceRatio As Double,
        message As String)
        _TargetId = If(targetId, String.Empty)
        _TargetName = If(targetName, String.Empty)
        _ScenarioId = If(scenarioId, String.Empty)
        _DisplayName = If(displayName, String.Empty)
        _ComponentKey = If(componentKey, String.Empty)
        _StateKey = If(stateKey, String.Empty)
        _ThemeKey = If(themeKey, String.Empty)
        _DpiScale = dpiScale
        _WidthPx = widthPx
        _HeightPx = heightPx
        ' Image paths stay in private fields and are exposed through read-only properties.
        _baselineImagePath = If(baselineImagePath, String.Empty)
        _currentImagePath = If(currentImagePath, String.Empty)
        _differenceImagePath = If(differenceImagePath, String.Empty)
        _Outcome = outcome
        _PixelCount = pixelCount
        _DifferentPixelCount = differentPixelCount
        _MaxChannelDelta = maxChannelDelta
        _DifferenceRatio = differenceRatio
        _Message = If(message, String.Empty)
    End Sub

    Public ReadOnly Property TargetId As String

    Public ReadOnly Property TargetName As String

    Public ReadOnly Property ScenarioId As String

    Public ReadOnly Property DisplayName As String

    Public ReadOnly Property ComponentKey As String

    Public ReadOnly Property StateKey As String

    Public ReadOnly Property ThemeKey As String

    Public ReadOnly Property DpiScale As Single

    Public ReadOnly Property WidthPx As Integer

    Public ReadOnly Property HeightPx As Integer

    Public ReadOnly Property Outcome As DRAVOLIORenderVerificationOutcome

    Public ReadOnly Property PixelCount As Integer

    Public ReadOnly Property DifferentPixelCount As Integer

    Public ReadOnly Property MaxChannelDelta As Integer

    Public ReadOnly Property DifferenceRatio As Double

    Public ReadOnly Property Message As String

    Public ReadOnly Property BaselineImagePath As String
        Get
            Return _baselineImagePath
        End Get
    End Property

    Public ReadOnly Property CurrentImagePath As String
        Get
            Return _currentImagePath
        End Get
    End Property

    Public ReadOnly Property DifferenceImagePath As String
        Get
            Return _differenceImagePath
        End Get
    End Property

    ''' <summary>
    ''' Passed, RequiresApproval and Invalid can never be true together, because each compares
    ''' Outcome with a single different value. The Failed outcome has no flag here and is checked
    ''' directly by the snapshot.
    ''' </summary>
    Public ReadOnly Property Passed As Boolean
        Get
            Return Outcome = DRAVOLIORenderVerificationOutcome.Passed
        End Get
    End Property

    Public ReadOnly Property RequiresApproval As Boolean
        Get
            Return Outcome = DRAVOLIORenderVerificationOutcome.BaselineSeeded
        End Get
    End Property

    Public ReadOnly Property Invalid As Boolean
        Get
            Return Outcome = DRAVOLIORenderVerificationOutcome.Invalid
        End Get
    End Property

    ''' <summary>
    ''' File.Exists reads the disk on every access, so the result can change between two reads of
    ''' the same entry.
    ''' </summary>
    Public ReadOnly Property HasBaselineImage As Boolean
        Get
            Return IO.File.Exists(_baselineImagePath)
        End Get
    End Property

    Public ReadOnly Property HasCurrentImage As Boolean
        Get
            Return IO.File.Exists(_currentImagePath)
        End Get
    End Property

    Public ReadOnly Property HasDifferenceImage As Boolean
        Get
            Return IO.File.Exists(_differenceImagePath)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the file is absent. SKBitmap is disposable, so the caller owns the
    ''' returned bitmap and must dispose it.
    ''' </summary>
    Public Function CreateBaselineBitmap() As SKBitmap
        Return DecodeBitmap(_baselineImagePath)
    End Function

    Public Function CreateCurrentBitmap() As SKBitmap
        Return DecodeBitmap(_currentImagePath)
    End Function

    Public Function CreateDifferenceBitmap() As SKBitmap
        Return DecodeBitmap(_differenceImagePath)
    End Function

    ''' <summary>
    ''' The guard skips blank or missing paths before decoding. SKBitmap.Decode can still return
    ''' Nothing if the file is not a readable image.
    ''' </summary>
    Private Shared Function DecodeBitmap(path As String) As SKBitmap
        If String.IsNullOrWhiteSpace(path) OrElse Not IO.File.Exists(path) Then
            Return Nothing
        End If

        Return SKBitmap.Decode(path)
    End Function

End Class

''' <summary>
''' Groups a run's entries with the directories used for baseline, current and difference images.
''' </summary>
Public NotInheritable Class DRAVOLIORenderVerificationSnapshot

    Private ReadOnly _entries As IReadOnlyList(Of DRAVOLIORenderVerificationEntry)

    Friend Sub New(
        outputDirectory As String,
        baselineDirectory As String,
        currentDirectory As String,
        differenceDirectory As String,
        entries As IEnumerable(Of DRAVOLIORenderVerificationEntry))
        _OutputDirectory = If(outputDirectory, String.Empty)
        _BaselineDirectory = If(baselineDirectory, String.Empty)
        _CurrentDirectory = If(currentDirectory, String.Empty)
        _DifferenceDirectory = If(differenceDirectory, String.Empty)
        ' Records when the snapshot object is constructed, not when the images were rendered.
        _CapturedAtUtc = DateTime.UtcNow
        ' A null sequence becomes an empty list and null items are dropped. ToArray copies the
        ' entries, so later changes to the caller's source do not affect this snapshot.
        _entries = If(entries, Array.Empty(Of DRAVOLIORenderVerificationEntry)()).
            Where(Function(entry) entry IsNot Nothing).
            ToArray()
    End Sub

    Public ReadOnly Property OutputDirectory As String

    Public ReadOnly Property BaselineDirectory As String

    Public ReadOnly Property CurrentDirectory As String

    Public ReadOnly Property DifferenceDirectory As String

    Public ReadOnly Property CapturedAtUtc As DateTime

    Public ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIORenderVerificationEntry)
        Get
            Return _entries
        End Get
    End Property

    Public ReadOnly Property EntryCount As Integer
        Get
            Return _entries.Count
        End Get
    End Property

    ''' <summary>
    ''' Each count scans all entries again on every read, and nothing is cached.
    ''' </summary>
    Public ReadOnly Property PassedCount As Integer
        Get
            Return _entries.AsEnumerable().Count(Function(entry) entry.Passed)
        End Get
    End Property

    Public ReadOnly Property SeededCount As Integer
        Get
            Return _entries.AsEnumerable().Count(Function(entry) entry.RequiresApproval)
        End Get
    End Property

    Public ReadOnly Property FailedCount As Integer
        Get
            Return _entries.AsEnumerable().Count(Function(entry) entry.Outcome = DRAVOLIORenderVerificationOutcome.Failed)
        End Get
    End Property

    Public ReadOnly Property InvalidCount As Integer
        Get
            Return _entries.AsEnumerable().Count(Function(entry) entry.Invalid)
        End Get
    End Property

    ''' <summary>
    ''' The three counts cannot overlap because each matches a different outcome. An entry with any
    ''' other outcome falls into none of them.
    ''' </summary>
    Public ReadOnly Property ReviewCount As Integer
        Get
            Return SeededCount + FailedCount + InvalidCount
        End Get
    End Property

    ''' <summary>
    ''' A single seeded baseline is enough to make the whole snapshot need approval, even if other
    ''' entries failed.
    ''' </summary>
    Public ReadOnly Property RequiresApproval As Boolean
        Get
            Return SeededCount > 0
        End Get
    End Property

    ''' <summary>
    ''' An empty snapshot never passes. For example, 5 entries with 4 passed and 1 seeded give
    ''' ReviewCount 1 and a result of False. The PassedCount check also rejects outcomes that
    ''' ReviewCount does not count.
    ''' </summary>
    Public ReadOnly Property Passed As Boolean
        Get
            Return EntryCount > 0 AndAlso ReviewCount = 0 AndAlso PassedCount = EntryCount
        End Get
    End Property

    ''' <summary>
    ''' True as soon as any entry has both a baseline file and a current file on disk, and the
    ''' difference image is not required. Any stops at the first match, but each entry it checks
    ''' costs two file lookups.
    ''' </summary>
    Public ReadOnly Property HasPreviewImages As Boolean
        Get
            Return _entries.Any(Function(entry) entry.HasBaselineImage AndAlso entry.HasCurrentImage)
        End Get
    End Property

End Class

End Namespace
