' Public artifact kinds, from PlatformReadinessManifest 0 to OutputCapabilityCatalog 7; an unset
' value reads as the first.
Option Strict On
Option Explicit On

Namespace ZenleNor.Output
Public Enum DRAVOLIOOutputArtifactKind
    PlatformReadinessManifest = 0
    ChartFoundationManifest = 1
    ReportPreviewManifest = 2
    VisualCapture = 3
    ProductEvidenceBundle = 4
    PdfDocument = 5
    PrintJob = 6
    OutputCapabilityCatalog = 7
End Enum
End Namespace
