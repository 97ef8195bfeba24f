' Builds the one fixed compatibility matrix that the report checks for commercial readiness.
' BuildCurrent adds thirteen rows in a fixed order through three helpers that differ only in the
' support status they stamp. The rows are ten supported or supported-with-boundary rows and three
' unsupported ones. Each readiness probe in the report looks up one of these rows by its axis and
' value text. Each row must also keep a distinct axis::value pair, or HasNoDuplicateRows fails.
Namespace ZenleNor.RuntimeEnvironment

    ''' <summary>
    ''' Builds the fixed compatibility matrix. The report's readiness check finds rows by their
    ''' exact axis and value text, so these strings must stay in step with the literals in
    ''' DRAVOLIOCompatibilityMatrixReport.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCompatibilityMatrixBuilder

        ''' <summary>
        ''' Passed to the report as its version. The report raises any value below 1 to 1, so 2
        ''' passes through unchanged.
        ''' </summary>
        Private Const CurrentVersion As Integer = 2

        ''' <summary>
        ''' Used as the value of the supported OperatingSystem row. HasWindowsDesktopSupport repeats
        ''' this text, matching it after trimming and ignoring case, so a change here alone makes
        ''' readiness false.
        ''' </summary>
        Friend Const OfficialOperatingSystemBoundary As String = "Windows desktop / WinForms"

        ''' <summary>
        ''' Used as the value of the supported Framework row, which HasDotNetFramework48Support
        ''' finds by repeating this same text.
        ''' </summary>
        Friend Const OfficialFrameworkBoundary As String = ".NET Framework 4.8"

        ''' <summary>
        ''' DRAVOLIOCompatibilityMatrixReport.OfficialTargetFrameworkMoniker returns this same text
        ''' as its own literal, so change both together.
        ''' </summary>
        Friend Const OfficialTargetFrameworkMoniker As String = "net48"

        ''' <summary>
        ''' Used as the value of the supported Platform row. HasX64ReleaseSupport looks it up by
        ''' repeating this text.
        ''' </summary>
        Friend Const OfficialPlatformBoundary As String = "x64 / Release|x64"

        ''' <summary>
        ''' Together with OfficialBuildPlatform, this holds one half of the "Release|x64" pair that
        ''' also appears inside OfficialPlatformBoundary.
        ''' </summary>
        Friend Const OfficialBuildConfiguration As String = "Release"

        Friend Const OfficialBuildPlatform As String = "x64"

        ''' <summary>
        ''' DRAVOLIOCompatibilityMatrixReport.OfficialBenchmarkCompatibilityProfile repeats this
        ''' text as a separate literal, so change both together.
        ''' </summary>
        Friend Const OfficialBenchmarkCompatibilityProfile As String = "Windows desktop / WinForms; .NET Framework 4.8; Release|x64; Compatibility Matrix DPI proof set"

        ''' <summary>
        ''' Private so that no instance is ever made; all work goes through the shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns a new report on every call, with rows kept in the order they are added here.
        ''' </summary>
        Friend Shared Function BuildCurrent() As DRAVOLIOCompatibilityMatrixReport
            ' The report copies this list in its constructor, so the report does not see changes
            ' made to the list after construction.
            Dim entries = New List(Of DRAVOLIOCompatibilityMatrixEntry)()

            entries.Add(Supported(
                "OperatingSystem",
                OfficialOperatingSystemBoundary,
                "Application + Framework host",
                "ZenleNor is a Windows desktop SDK hosted by WinForms and Skia/OpenTK native desktop dependencies."))
            entries.Add(Supported(
                "Framework",
                OfficialFrameworkBoundary,
                "Project + NuGet package",
                "The project targets net48 and packages ZenleNor.dll under lib/net48."))
            entries.Add(Supported(
                "Platform",
                OfficialPlatformBoundary,
                "Commercial Gate + package path",
                "Release artifacts are produced from the x64 configuration consumed by packaging, CI proof, and the SDK harness."))
            ' Four rows share the DPI axis. Their distinct value texts keep the axis::value keys
            ' unique, and HasDpiProofSet needs all four to be present and supported.
            entries.Add(Supported(
                "DPI",
                "96 dpi / 100%",
                "RenderVerification + RuntimeEnvironmentStamp",
                "The release proof set includes the 100% baseline profile and DPI revision is centralized by DRAVOLIORuntimeEnvironmentStamp."))
            entries.Add(Supported(
                "DPI",
                "120 dpi / 125%",
                "RenderVerification + RuntimeEnvironmentStamp",
                "The release proof set includes the 125% scaling profile and DPI revision is centralized by DRAVOLIORuntimeEnvironmentStamp."))
            entries.Add(Supported(
                "DPI",
                "144 dpi / 150%",
                "RenderVerification + RuntimeEnvironmentStamp",
                "The release proof set includes the 150% scaling profile and DPI revision is centralized by DRAVOLIORuntimeEnvironmentStamp."))
            entries.Add(Supported(
                "DPI",
                "192 dpi / 200%",
                "RenderVerification + RuntimeEnvironmentStamp",
                "The release proof set includes the 200% scaling profile and DPI revision is centralized by DRAVOLIORuntimeEnvironmentStamp."))
            ' HasLeftToRightSupport and HasRightToLeftSupport find these two rows by their exact
            ' value text.
            entries.Add(Supported(
                "TextDirection",
                "LTR / en-US and de-DE",
                "LocalizationSystem",
                "The supported localization snapshot includes English and German left-to-right product culture profiles."))
            entries.Add(Supported(
                "TextDirection",
                "RTL / ar-SY",
                "LocalizationSystem",
                "The supported localization snapshot includes an Arabic right-to-left profile with mirrored-layout intent."))
            ' SupportedWithKnownBoundary still counts as supported, because IsSupported is false
            ' only for Unsupported. No named probe looks for this row, but it does add to the
            ' entry count.
            entries.Add(SupportedWithBoundary(
                "CultureMutation",
                "No automatic thread-culture mutation",
                "LocalizationSystem + RuntimeEnvironmentStamp",
                "Localization facts are exposed as snapshots; ZenleNor does not mutate Thread.CurrentCulture or Thread.CurrentUICulture as a hidden side effect."))

            ' HasExplicitUnsupportedBoundaries requires all three unsupported rows, so dropping
            ' any one of them makes the report not ready. With them, the matrix holds 13 rows,
            ' above the minimum of 10.
            entries.Add(Unsupported(
                "OperatingSystem",
                "macOS / Linux",
                "Compatibility Matrix",
                "The v1 SDK boundary is Windows desktop; non-Windows hosts are outside the supported test and package envelope."))
            entries.Add(Unsupported(
                "Framework",
                ".NET 6+ / .NET Core",
                "Compatibility Matrix",
                "The current package and project boundary is .NET Framework 4.8; modern .NET targets require a future dedicated port."))
            entries.Add(Unsupported(
                "Platform",
                "x86 / AnyCPU release",
                "Compatibility Matrix",
                "Release and package proof are x64-only because native graphics dependencies and CI packaging are aligned to x64."))

            ' Supplies the matrix name. The readiness check needs this name to be non-empty after
            ' trimming.
            Return New DRAVOLIOCompatibilityMatrixReport(entries, "ZenleNor Compatibility Matrix", CurrentVersion)
        End Function

        ''' <summary>
        ''' The entry constructor trims all four strings and turns Nothing into empty text. An empty
        ''' argument then shows up later as an incomplete row.
        ''' </summary>
        Private Shared Function Supported(
                ByVal axis As String,
                ByVal value As String,
                ByVal proofOwner As String,
                ByVal rationale As String) As DRAVOLIOCompatibilityMatrixEntry

            Return New DRAVOLIOCompatibilityMatrixEntry(
                axis,
                value,
                DRAVOLIOCompatibilitySupportStatus.Supported,
                proofOwner,
                rationale)
        End Function

        ''' <summary>
        ''' Same as Supported, but stamps SupportedWithKnownBoundary.
        ''' </summary>
        Private Shared Function SupportedWithBoundary(
                ByVal axis As String,
                ByVal value As String,
                ByVal proofOwner As String,
                ByVal rationale As String) As DRAVOLIOCompatibilityMatrixEntry

            Return New DRAVOLIOCompatibilityMatrixEntry(
                axis,
                value,
                DRAVOLIOCompatibilitySupportStatus.SupportedWithKnownBoundary,
                proofOwner,
                rationale)
        End Function

        ''' <summary>
        ''' Same as Supported, but stamps Unsupported, which is the only status ContainsUnsupported
        ''' matches.
        ''' </summary>
        Private Shared Function Unsupported(
                ByVal axis As String,
                ByVal value As String,
                ByVal proofOwner As String,
                ByVal rationale As String) As DRAVOLIOCompatibilityMatrixEntry

            Return New DRAVOLIOCompatibilityMatrixEntry(
                axis,
                value,
                DRAVOLIOCompatibilitySupportStatus.Unsupported,
                proofOwner,
                rationale)
        End Function

    End Class

End Namespace
