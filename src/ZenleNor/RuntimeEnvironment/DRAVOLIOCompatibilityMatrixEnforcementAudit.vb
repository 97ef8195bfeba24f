' Assembles the compatibility-matrix enforcement report from the current matrix and a fixed list
' of seven boundary entries. BuildCurrent is the only entry point. It passes the official name and
' id, the result of DRAVOLIOCompatibilityMatrixBuilder.BuildCurrent, and a list that CreateEntries
' rebuilds on every call. Every entry goes through Aligned, so each carries the Aligned status and
' a False flag, and the report's own checks then decide readiness.
Namespace ZenleNor.RuntimeEnvironment
    ''' <summary>
    ''' Internal audit entrypoint. It deliberately binds existing compatibility-matrix artifacts together,
    ''' so package, build, CI, benchmark and platform support cannot drift silently.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCompatibilityMatrixEnforcementAudit
        ''' <summary>
        ''' Passed as the report name and id; the report trims both and treats either one being
        ''' empty as not ready.
        ''' </summary>
        Friend Const OfficialReportName As String = "ZenleNor Compatibility Matrix Enforcement Hardening"
        Friend Const OfficialReportId As String = "DRAVOLIO-COMPATIBILITY-MATRIX-ENFORCEMENT-HARDENING-2026-06-21"

        ''' <summary>
        ''' The private constructor keeps the class from being instantiated, since all its members
        ''' are shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each call builds a fresh matrix and a fresh entry list, so no state carries over between
        ''' reports.
        ''' </summary>
        Friend Shared Function BuildCurrent() As DRAVOLIOCompatibilityMatrixEnforcementReport
            Return New DRAVOLIOCompatibilityMatrixEnforcementReport(
                OfficialReportName,
                OfficialReportId,
                DRAVOLIOCompatibilityMatrixBuilder.BuildCurrent(),
                CreateEntries())
        End Function

        ''' <summary>
        ''' Six of these boundary names are looked up by the report with an exact, case-insensitive
        ''' text match, so renaming one here makes readiness false. The list holds seven entries,
        ''' which meets the report's minimum of seven, so removing any entry drops below it.
        ''' </summary>
        Private Shared Function CreateEntries() As IEnumerable(Of DRAVOLIOCompatibilityMatrixEnforcementEntry)
            Return New List(Of DRAVOLIOCompatibilityMatrixEnforcementEntry) From {
                Aligned("Compatibility Matrix readiness",
                        "RuntimeEnvironmentSystem",
                        "DRAVOLIOCompatibilityMatrixBuilder.BuildCurrent",
                        "ReadyForDeterministicCommercialTesting",
                        "The matrix remains the single source for Windows desktop, .NET Framework 4.8, Release|x64, DPI, LTR, RTL, and unsupported v1 boundaries."),
                Aligned("Project target framework",
                        "ZenleNor.vbproj",
                        "TargetFrameworkVersion v4.8",
                        "ZenleNor project compiles against the official net48 envelope.",
                        "Project/package target framework proof is tied to the matrix instead of a narrative-only document."),
                Aligned("NuGet package net48",
                        "ZenleNor.nuspec",
                        "lib/net48 and dependency group net48",
                        "Package output and dependency group remain inside the supported .NET Framework 4.8 boundary.",
                        "Package metadata, package file paths, and dependency target group stay aligned to the same matrix row."),
                Aligned("buildTransitive net48 guard",
                        "buildTransitive/ZenleNor.targets",
                        "ZenleNorValidateSupportedTargetFramework",
                        "Consumer projects fail early outside .NET Framework 4.8/4.8.1.",
                        "The package import marks the supported target and does not copy native assets through a parallel path."),
                Aligned("CI Release|x64",
                        ".github/workflows/zenlenor-ci.yml",
                        "Build pipeline Configuration=Release Platform=x64",
                        "CI builds and commercial artifact proof use the same Release|x64 platform token.",
                        "The supported platform row is verified in CI before source-contract and SDK harness execution."),
                Aligned("Benchmark compatibility profile",
                        "PerformanceSystem",
                        "DRAVOLIOPerformanceBaselineBenchmarkBuilder.OfficialCompatibilityProfile",
                        "DRAVOLIOCompatibilityMatrixBuilder.OfficialBenchmarkCompatibilityProfile",
                        "Baseline benchmark rows consume the RuntimeEnvironmentSystem-owned profile instead of duplicating compatibility text."),
                Aligned("Unsupported v1 boundaries",
                        "RuntimeEnvironmentSystem + ProductBoundaries",
                        "macOS/Linux, .NET 6+/.NET Core, x86/AnyCPU release",
                        "Unsupported targets are explicit and commercially blocked until a dedicated future compatibility phase exists.",
                        "Unsupported targets cannot be implied by package dependencies or loose documentation wording.")
            }
        End Function

        ''' <summary>
        ''' Maps its five text arguments positionally onto the entry and inserts the Aligned status
        ''' and a fixed False between the required evidence and the rationale. An entry that needs
        ''' any other status cannot be made through this helper.
        ''' </summary>
        Private Shared Function Aligned(boundaryName As String,
                                        ownerSystem As String,
                                        enforcementPoint As String,
                                        requiredEvidence As String,
                                        rationale As String) As DRAVOLIOCompatibilityMatrixEnforcementEntry
            Return New DRAVOLIOCompatibilityMatrixEnforcementEntry(
                boundaryName,
                ownerSystem,
                enforcementPoint,
                requiredEvidence,
                DRAVOLIOCompatibilityMatrixEnforcementStatus.Aligned,
                False,
                rationale)
        End Function
    End Class
End Namespace
