' Builds a fixed table of control types, giving each a category label and the set of size/layout
' surfaces it is expected to carry, then checks each entry against the interfaces the type really
' implements. AuditFinalControlMigration calls AddControl once per type. AddControl asks
' ResolveActualSurfaces for the surfaces the type implements, uses MissingSurfaces to find
' expected bits that are absent, and appends an item marked Complete or Incomplete with a note.
' The finished list is handed, in call order, to a new DRAVOLIOSizeLayoutMigrationAuditReport. No
' state is kept between calls, so each audit reflects the types as loaded at that moment.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports ZenleNor.Components
Imports ZenleNor.Components.DropDownMenu
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.FloatRuntime
Imports ZenleNor.Rendering

Namespace ZenleNor.Layout
''' <summary>
''' Holds only shared members. The checks read Type metadata through IsAssignableFrom and never
''' create a control instance.
''' </summary>
Friend NotInheritable Class DRAVOLIOSizeLayoutMigrationAuditor

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated, since every member is
    ''' Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Entries are added in groups by category, and the report keeps that order. Most types expect
    ''' IntrinsicSize together with CompositionLayoutParticipant, and some categories add
    ''' ScrollContent, FloatSurface or SurfaceLayout. A type is judged only against its own expected
    ''' flags, so extra interfaces it implements never make it Incomplete.
    ''' </summary>
    Friend Shared Function AuditFinalControlMigration() As DRAVOLIOSizeLayoutMigrationAuditReport
        Dim items As New List(Of DRAVOLIOSizeLayoutMigrationAuditItem)()

        ' Reference group: each of these types is reported Complete only if it implements both
        ' IMASIntrinsicSizeContract and the composition IMASLayoutParticipant.
        AddControl(items, GetType(DRAVOLIOButton), "Reference", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        AddControl(items, GetType(DRAVOLIOProgressBar), "Reference", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        AddControl(items, GetType(DRAVOLIOTabControl), "Reference", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        AddControl(items, GetType(DRAVOLIOComboBox), "Reference", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        AddControl(items, GetType(DRAVOLIOLabel), "Reference", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        AddControl(items, GetType(DRAVOLIOTitle), "Reference", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)

        AddControl(items, GetType(DRAVOLIOCheckBox), "Core interaction", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        AddControl(items, GetType(DRAVOLIOToggleSwitch), "Core interaction", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        AddControl(items, GetType(DRAVOLIORadioButton), "Core interaction", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        AddControl(items, GetType(GlyphButton), "Core interaction", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        AddControl(items, GetType(DRAVOLIOSegmentedControl), "Core interaction", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        AddControl(items, GetType(DRAVOLIOSelectorItemControl), "Core interaction", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)

        AddControl(items, GetType(DRAVOLIOInputBoxSkiaBase), "Core input", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)

        ' Scroll content types add the ScrollContent flag, so they must also implement
        ' IMASScrollContentSizeContract.
        AddControl(items, GetType(DRAVOLIOListBox), "Scroll content", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.ScrollContent _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        AddControl(items, GetType(DRAVOLIOListView), "Scroll content", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.ScrollContent _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        AddControl(items, GetType(DRAVOLIOTreeView), "Scroll content", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.ScrollContent _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        AddControl(items, GetType(DRAVOLIOTileBox), "Scroll content", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.ScrollContent _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)

        ' The FilePicker and FileExplorer views are checked for three surfaces, while the float
        ' content types further down expect FloatSurface alone.
        AddControl(items, GetType(DRAVOLIOFilePickerControl), "Float surface", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.FloatSurface _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        AddControl(items, GetType(DRAVOLIOFileExplorerView), "Float surface", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.FloatSurface _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        ' These float content entries expect only FloatSurface. They are Complete as soon as
        ' IMASFloatSurfaceSizeContract is implemented, whether or not the intrinsic or participant
        ' interfaces are present.
        AddControl(items, GetType(DropDownMenuFloatContent), "Float surface", DRAVOLIOSizeLayoutMigrationAuditSurface.FloatSurface)
        AddControl(items, GetType(DRAVOLIOTooltipFloatContent), "Float surface", DRAVOLIOSizeLayoutMigrationAuditSurface.FloatSurface)
        AddControl(items, GetType(DRAVOLIOToastFloatContent), "Float surface", DRAVOLIOSizeLayoutMigrationAuditSurface.FloatSurface)
        AddControl(items, GetType(DRAVOLIOMessageBoxFloatContent), "Float surface", DRAVOLIOSizeLayoutMigrationAuditSurface.FloatSurface)

        AddControl(items, GetType(DRAVOLIOCard), "Surface", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.SurfaceLayout _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        AddControl(items, GetType(DRAVOLIOGroupBox), "Surface", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.SurfaceLayout _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        AddControl(items, GetType(DRAVOLIOColorPicker), "Surface", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.SurfaceLayout _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        ' Unlike the other Surface entries, the panel shell spec is expected to carry
        ' SurfaceLayout only.
        AddControl(items, GetType(DRAVOLIOPanelShellSpec), "Surface", DRAVOLIOSizeLayoutMigrationAuditSurface.SurfaceLayout)
        AddControl(items, GetType(DRAVOLIOOperationProgressBox), "Surface composition", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        AddControl(items, GetType(DRAVOLIOTooltip), "Feedback utility", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        AddControl(items, GetType(DRAVOLIOToolbar), "Toolbar", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        AddControl(items, GetType(DRAVOLIOToolbarSeparator), "Toolbar", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        AddControl(items, GetType(DRAVOLIOToolbarSpacer), "Toolbar", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        AddControl(items, GetType(DRAVOLIOPathDisplayBox), "Toolbar", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        ' Listed under its own category, but expected to carry the same three surfaces as the
        ' scroll content group.
        AddControl(items, GetType(DRAVOLIOFileBrowser), "Internal file browser", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.ScrollContent _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        AddControl(items, GetType(DRAVOLIOFileExplorerSplitterControl), "Internal splitter", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)
        ' The PanelShell host expects the same three flags as the Surface group: intrinsic size,
        ' surface layout and composition participation.
        AddControl(items, GetType(DRAVOLIOPanelShellFloatHost), "PanelShell runtime host", DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.SurfaceLayout _
                   Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant)

        ' AddControl never skips an entry, so each call above yields exactly one item in the
        ' report.
        Return New DRAVOLIOSizeLayoutMigrationAuditReport(items)
    End Function

    ''' <summary>
    ''' Records one audit item for a type. Example: the expected set is IntrinsicSize Or
    ''' CompositionLayoutParticipant, but the type implements only IMASIntrinsicSizeContract. Then
    ''' actual is IntrinsicSize and missing is CompositionLayoutParticipant, so the status is
    ''' Incomplete and the note ends with that flag's name.
    ''' </summary>
    Private Shared Sub AddControl(items As IList(Of DRAVOLIOSizeLayoutMigrationAuditItem),
                                  type As Type,
                                  category As String,
                                  expected As DRAVOLIOSizeLayoutMigrationAuditSurface)
        ' The actual surfaces come only from interface checks on the given type.
        Dim actual = ResolveActualSurfaces(type)
        Dim missing = MissingSurfaces(expected, actual)
        ' The status is Complete only when no expected bit is absent. Bits present in actual but
        ' not expected do not affect the outcome.
        Dim status = If(missing = DRAVOLIOSizeLayoutMigrationAuditSurface.None,
                        DRAVOLIOSizeLayoutMigrationAuditStatus.Complete,
                        DRAVOLIOSizeLayoutMigrationAuditStatus.Incomplete)
        ' The note names the missing flags through the enum's ToString, so it follows any change
        ' to the expected set or to the implemented interfaces without further edits.
        Dim note = If(status = DRAVOLIOSizeLayoutMigrationAuditStatus.Complete,
                      "Expected DRAVOLIOSize/DRAVOLIOLayout contracts are present.",
                      "Missing expected surfaces: " & missing.ToString())
        items.Add(New DRAVOLIOSizeLayoutMigrationAuditItem(type.Name,
                                                      category,
                                                      expected,
                                                      actual,
                                                      status,
                                                      note))
    End Sub

    ''' <summary>
    ''' Adds an item whose expected set is None and whose status is fixed at RuntimeOwned, so
    ''' nothing is compared. The actual surfaces are still resolved and stored, and the caller
    ''' supplies the note text.
    ''' </summary>
    Private Shared Sub AddRuntimeOwned(items As IList(Of DRAVOLIOSizeLayoutMigrationAuditItem),
                                       type As Type,
                                       category As String,
                                       note As String)
        items.Add(New DRAVOLIOSizeLayoutMigrationAuditItem(type.Name,
                                                      category,
                                                      DRAVOLIOSizeLayoutMigrationAuditSurface.None,
                                                      ResolveActualSurfaces(type),
                                                      DRAVOLIOSizeLayoutMigrationAuditStatus.RuntimeOwned,
                                                      note))
    End Sub

    ''' <summary>
    ''' Maps each implemented interface to one flag and ORs the flags together. IsAssignableFrom
    ''' also counts interfaces that come through base classes or derived interfaces. A Nothing type
    ''' yields None.
    ''' </summary>
    Private Shared Function ResolveActualSurfaces(type As Type) As DRAVOLIOSizeLayoutMigrationAuditSurface
        If type Is Nothing Then
            Return DRAVOLIOSizeLayoutMigrationAuditSurface.None
        End If

        ' Starts from None, so a type with none of the five interfaces reports an empty set.
        Dim surfaces = DRAVOLIOSizeLayoutMigrationAuditSurface.None
        If GetType(IMASIntrinsicSizeContract).IsAssignableFrom(type) Then
            surfaces = surfaces Or DRAVOLIOSizeLayoutMigrationAuditSurface.IntrinsicSize
        End If
        If GetType(IMASScrollContentSizeContract).IsAssignableFrom(type) Then
            surfaces = surfaces Or DRAVOLIOSizeLayoutMigrationAuditSurface.ScrollContent
        End If
        If GetType(IMASFloatSurfaceSizeContract).IsAssignableFrom(type) Then
            surfaces = surfaces Or DRAVOLIOSizeLayoutMigrationAuditSurface.FloatSurface
        End If
        If GetType(IMASSurfaceLayoutContract).IsAssignableFrom(type) Then
            surfaces = surfaces Or DRAVOLIOSizeLayoutMigrationAuditSurface.SurfaceLayout
        End If
        ' Qualified with ZenleNor.Composition, so the check targets that namespace's
        ' IMASLayoutParticipant.
        If GetType(ZenleNor.Composition.IMASLayoutParticipant).IsAssignableFrom(type) Then
            surfaces = surfaces Or DRAVOLIOSizeLayoutMigrationAuditSurface.CompositionLayoutParticipant
        End If
        Return surfaces
    End Function

    ''' <summary>
    ''' Returns the expected flags that actual lacks. An empty expected set always yields None.
    ''' </summary>
    Private Shared Function MissingSurfaces(expected As DRAVOLIOSizeLayoutMigrationAuditSurface,
                                            actual As DRAVOLIOSizeLayoutMigrationAuditSurface) As DRAVOLIOSizeLayoutMigrationAuditSurface
        ' Works on integer values. Not CInt(actual) clears every bit that actual has, and And
        ' keeps only the expected bits that remain. For example, expected IntrinsicSize Or
        ' ScrollContent against actual IntrinsicSize leaves ScrollContent.
        Return CType(CInt(expected) And Not CInt(actual), DRAVOLIOSizeLayoutMigrationAuditSurface)
    End Function

End Class
End Namespace
