' Holds the studio contract version constant and a set of immutable descriptor entries for themes,
' surface materials, material profiles, slots, roles and visual styles. Each entry sets its stored
' values once in its constructor. It normalizes text by turning Nothing into an empty string and
' trimming whitespace, so readers can compare strings without null checks. Numbers are kept as
' given except where clamped: theme group counts are floored at zero, and surface strength is held
' within 1 to 6. A material profile owns a private read-only copy of its assignments and reports
' whether any of them are native or theme-aware.
Imports System.ComponentModel

Namespace ZenleNor.ThemeStudio
    ''' <summary>
    ''' Advanced hides the type from default IntelliSense lists while keeping it usable from code.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class JalriRexStudioContractVersion
        Friend Const Current As Integer = 1
        Friend Const PhaseName As String = "Phase 5 - Theme Studio / Surface Designer Foundation"

        ''' <summary>
        ''' The private constructor stops code outside the class from creating instances.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class

    Friend NotInheritable Class JalriRexStudioThemeEntry
        ''' <summary>
        ''' Version and IsCurrent are stored unchecked, while negative group counts are raised to
        ''' zero: -3 becomes 0 and 5 stays 5.
        ''' </summary>
        Friend Sub New(id As String, displayName As String, version As Integer, isCurrent As Boolean, foundationGroupCount As Integer, familyGroupCount As Integer)
            Me.Id = Normalize(id)
            Me.DisplayName = Normalize(displayName)
            Me.Version = version
            Me.IsCurrent = isCurrent
            Me.FoundationGroupCount = Math.Max(0, foundationGroupCount)
            Me.FamilyGroupCount = Math.Max(0, familyGroupCount)
        End Sub

        Friend ReadOnly Property Id As String
        Friend ReadOnly Property DisplayName As String
        Friend ReadOnly Property Version As Integer
        Friend ReadOnly Property IsCurrent As Boolean
        Friend ReadOnly Property FoundationGroupCount As Integer
        Friend ReadOnly Property FamilyGroupCount As Integer

        ''' <summary>
        ''' Turns Nothing into an empty string and trims whitespace, so "  Ocean " becomes "Ocean".
        ''' Each entry class keeps its own copy of this helper.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOSurfaceDesignerMaterialEntry
        Friend Sub New(id As String, displayName As String, isNativeMaterial As Boolean)
            Me.Id = Normalize(id)
            Me.DisplayName = Normalize(displayName)
            Me.IsNativeMaterial = isNativeMaterial
        End Sub

        Friend ReadOnly Property Id As String
        Friend ReadOnly Property DisplayName As String
        Friend ReadOnly Property IsNativeMaterial As Boolean
        ''' <summary>
        ''' Derived as the opposite of IsNativeMaterial, so an entry is exactly one of native or
        ''' theme-aware.
        ''' </summary>
        Friend ReadOnly Property IsThemeAware As Boolean
            Get
                Return Not IsNativeMaterial
            End Get
        End Property

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry
        ''' <summary>
        ''' SlotValue is kept as passed, but SurfaceStrengthLevel is clamped into 1 to 6: 0 becomes
        ''' 1, 9 becomes 6 and 4 stays 4.
        ''' </summary>
        Friend Sub New(slotName As String, slotValue As Integer, materialId As String, materialDisplayName As String, isNativeMaterial As Boolean, frameKey As String, frameStrengthName As String, surfaceStrengthLevel As Integer)
            Me.SlotName = Normalize(slotName)
            Me.SlotValue = slotValue
            Me.MaterialId = Normalize(materialId)
            Me.MaterialDisplayName = Normalize(materialDisplayName)
            Me.IsNativeMaterial = isNativeMaterial
            Me.FrameKey = Normalize(frameKey)
            Me.FrameStrengthName = Normalize(frameStrengthName)
            Me.SurfaceStrengthLevel = Clamp(surfaceStrengthLevel, 1, 6)
        End Sub

        Friend ReadOnly Property SlotName As String
        Friend ReadOnly Property SlotValue As Integer
        Friend ReadOnly Property MaterialId As String
        Friend ReadOnly Property MaterialDisplayName As String
        Friend ReadOnly Property IsNativeMaterial As Boolean
        Friend ReadOnly Property FrameKey As String
        Friend ReadOnly Property FrameStrengthName As String
        Friend ReadOnly Property SurfaceStrengthLevel As Integer
        Friend ReadOnly Property IsThemeAware As Boolean
            Get
                Return Not IsNativeMaterial
            End Get
        End Property

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' Both bounds are inclusive, so values equal to either bound pass through unchanged.
        ''' </summary>
        Private Shared Function Clamp(value As Integer, minimum As Integer, maximum As Integer) As Integer
            If value < minimum Then Return minimum
            If value > maximum Then Return maximum
            Return value
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOSurfaceDesignerMaterialProfileEntry
        ''' <summary>
        ''' Assignments are copied at construction, so later changes to the caller's collection do
        ''' not reach this profile; passing Nothing gives an empty list.
        ''' </summary>
        Friend Sub New(id As String, displayName As String, assignments As IEnumerable(Of DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry), notes As String)
            Me.Id = Normalize(id)
            Me.DisplayName = Normalize(displayName)
            _assignments = CopyAssignments(assignments)
            Me.Notes = Normalize(notes)
        End Sub

        Friend ReadOnly Property Id As String
        Friend ReadOnly Property DisplayName As String
        ''' <summary>
        ''' Holds the read-only wrapper returned by CopyAssignments, and Assignments hands out this
        ''' same instance on each read.
        ''' </summary>
        Private ReadOnly _assignments As IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry)
        Friend ReadOnly Property Assignments As IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry)
            Get
                Return _assignments
            End Get
        End Property
        Friend ReadOnly Property Notes As String
        ''' <summary>
        ''' Counts Nothing entries too, since the copy keeps whatever the source sequence yielded.
        ''' </summary>
        Friend ReadOnly Property AssignmentCount As Integer
            Get
                Return Assignments.Count
            End Get
        End Property
        ''' <summary>
        ''' Stops at the first native entry and skips Nothing entries, so an empty or all-Nothing
        ''' list gives False. A profile that mixes both kinds reports True here and in
        ''' HasThemeAwareAssignments.
        ''' </summary>
        Friend ReadOnly Property HasNativeAssignments As Boolean
            Get
                For Each entry In Assignments
                    If entry IsNot Nothing AndAlso entry.IsNativeMaterial Then Return True
                Next
                Return False
            End Get
        End Property
        Friend ReadOnly Property HasThemeAwareAssignments As Boolean
            Get
                For Each entry In Assignments
                    If entry IsNot Nothing AndAlso entry.IsThemeAware Then Return True
                Next
                Return False
            End Get
        End Property

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' AddRange enumerates the source once, so a lazy sequence is evaluated here rather than on
        ''' later reads. AsReadOnly then wraps the private list so callers cannot add or remove
        ''' items.
        ''' </summary>
        Private Shared Function CopyAssignments(items As IEnumerable(Of DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry)) As IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry)
            Dim copy As New List(Of DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry)()
            If items IsNot Nothing Then copy.AddRange(items)
            Return copy.AsReadOnly()
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOSurfaceDesignerSlotEntry
        ''' <summary>
        ''' Value and ParticipatesInDesignerPreview are stored unchecked; only the two strings are
        ''' normalized.
        ''' </summary>
        Friend Sub New(name As String, value As Integer, roleName As String, participatesInDesignerPreview As Boolean)
            Me.Name = Normalize(name)
            Me.Value = value
            Me.RoleName = Normalize(roleName)
            Me.ParticipatesInDesignerPreview = participatesInDesignerPreview
        End Sub

        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Value As Integer
        Friend ReadOnly Property RoleName As String
        Friend ReadOnly Property ParticipatesInDesignerPreview As Boolean

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOSurfaceDesignerRoleEntry
        ''' <summary>
        ''' Like the slot entry, but without a role name.
        ''' </summary>
        Friend Sub New(name As String, value As Integer, participatesInDesignerPreview As Boolean)
            Me.Name = Normalize(name)
            Me.Value = value
            Me.ParticipatesInDesignerPreview = participatesInDesignerPreview
        End Sub

        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Value As Integer
        Friend ReadOnly Property ParticipatesInDesignerPreview As Boolean

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOSurfaceDesignerVisualStyleEntry
        ''' <summary>
        ''' The Uses flags are stored independently of the keys, so a flag can be True while its key
        ''' normalized to an empty string.
        ''' </summary>
        Friend Sub New(id As String, materialKey As String, frameKey As String, chromeKey As String, roleName As String, usesSurfaceMaterial As Boolean, usesSurfaceFrame As Boolean, usesSurfaceChrome As Boolean)
            Me.Id = Normalize(id)
            Me.MaterialKey = Normalize(materialKey)
            Me.FrameKey = Normalize(frameKey)
            Me.ChromeKey = Normalize(chromeKey)
            Me.RoleName = Normalize(roleName)
            Me.UsesSurfaceMaterial = usesSurfaceMaterial
            Me.UsesSurfaceFrame = usesSurfaceFrame
            Me.UsesSurfaceChrome = usesSurfaceChrome
        End Sub

        Friend ReadOnly Property Id As String
        Friend ReadOnly Property MaterialKey As String
        Friend ReadOnly Property FrameKey As String
        Friend ReadOnly Property ChromeKey As String
        Friend ReadOnly Property RoleName As String
        Friend ReadOnly Property UsesSurfaceMaterial As Boolean
        Friend ReadOnly Property UsesSurfaceFrame As Boolean
        Friend ReadOnly Property UsesSurfaceChrome As Boolean

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class
End Namespace
