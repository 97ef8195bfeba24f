' Holds one surface-treatment consumer's description as a record whose values are fixed at
' construction. Text arguments are trimmed and blank ones replaced with fixed fallbacks, so every
' text property except Notes is non-empty. Enum and boolean values are stored unchanged.
Option Strict On
Option Explicit On

Namespace ZenleNor.Rendering

Friend NotInheritable Class DRAVOLIOSurfaceTreatmentInventoryEntry

    Friend ReadOnly Property ConsumerKind As DRAVOLIOSurfaceTreatmentConsumerKind

    Friend ReadOnly Property ConsumerName As String

    Friend ReadOnly Property ArchitectureMaterialRoleName As String

    Friend ReadOnly Property CurrentMaterialSource As String

    Friend ReadOnly Property CurrentFrameSource As String

    Friend ReadOnly Property CurrentFrameStrengthSource As String

    Friend ReadOnly Property DefaultMaterialKey As String

    Friend ReadOnly Property DefaultFrameKey As String

    Friend ReadOnly Property ThemeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode

    Friend ReadOnly Property Status As DRAVOLIOSurfaceTreatmentOwnershipStatus

    Friend ReadOnly Property ConsumesVisualSurface As Boolean

    Friend ReadOnly Property RequiresCapturedMaterial As Boolean

    Friend ReadOnly Property RequiresMaterialFramePairing As Boolean

    Friend ReadOnly Property PreservesCurrentVisualShape As Boolean

    Friend ReadOnly Property Notes As String

    Friend Sub New(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                   consumerName As String,
                   architectureMaterialRoleName As String,
                   currentMaterialSource As String,
                   currentFrameSource As String,
                   currentFrameStrengthSource As String,
                   defaultMaterialKey As String,
                   defaultFrameKey As String,
                   themeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode,
                   status As DRAVOLIOSurfaceTreatmentOwnershipStatus,
                   consumesVisualSurface As Boolean,
                   requiresCapturedMaterial As Boolean,
                   requiresMaterialFramePairing As Boolean,
                   preservesCurrentVisualShape As Boolean,
                   notes As String)
        Me.ConsumerKind = consumerKind
        ' A blank name falls back to the enum's text, so Nothing passed with ToolbarSurface gives
        ' the name "ToolbarSurface".
        Me.ConsumerName = Normalize(consumerName, consumerKind.ToString())
        Me.ArchitectureMaterialRoleName = Normalize(architectureMaterialRoleName, "None")
        Me.CurrentMaterialSource = Normalize(currentMaterialSource, "Unknown")
        Me.CurrentFrameSource = Normalize(currentFrameSource, "Unknown")
        Me.CurrentFrameStrengthSource = Normalize(currentFrameStrengthSource, "Unknown")
        ' Blank defaults become "auto" and "platform.default". Given values are trimmed but keep
        ' their case, so "  Auto " is stored as "Auto".
        Me.DefaultMaterialKey = Normalize(defaultMaterialKey, "auto")
        Me.DefaultFrameKey = Normalize(defaultFrameKey, "platform.default")
        ' Both enum values are stored unchecked. Unlike the material profile constructor, a zero
        ' theme-influence mode is kept as zero.
        Me.ThemeInfluenceMode = themeInfluenceMode
        Me.Status = status
        Me.ConsumesVisualSurface = consumesVisualSurface
        Me.RequiresCapturedMaterial = requiresCapturedMaterial
        Me.RequiresMaterialFramePairing = requiresMaterialFramePairing
        Me.PreservesCurrentVisualShape = preservesCurrentVisualShape
        Me.Notes = Normalize(notes, String.Empty)
    End Sub

    ''' <summary>
    ''' Nothing, empty and whitespace-only input all count as missing. For example, Normalize("   ",
    ''' "Unknown") returns "Unknown" and Normalize(" x ", "Unknown") returns "x".
    ''' </summary>
    Private Shared Function Normalize(value As String, fallback As String) As String
        Dim normalizedValue As String = If(value, String.Empty).Trim()
        If normalizedValue.Length = 0 Then Return fallback
        Return normalizedValue
    End Function

End Class

End Namespace
