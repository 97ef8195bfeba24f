' Defines a grid column model, plus the enums and event-argument types that say what a change
' touches. DRAVOLIODataGridColumn keeps its settings in private fields. Its setters go through
' SetField or SetResolvedKey, which raise Changed only when the value really differs and tag the
' event with layout, rendering, projection and summary flags. The width-related setters then call
' ApplyWidthToParentLayout, so a hosting DRAVOLIODataGrid that tracks column widths can reapply
' its policy. The Effective* members clamp the raw width settings for layout use and never write
' the clamped values back.
Imports System.ComponentModel

Namespace ZenleNor.Components

    Public Enum DRAVOLIODataGridSortDirection
        None = 0
        Ascending
        Descending
    End Enum

    ''' <summary>
    ''' SetEffectiveWidthMode treats Auto through Last as the valid range, so any value cast outside
    ''' it falls back to Auto.
    ''' </summary>
    Public Enum DRAVOLIODataGridColumnWidthMode
        Auto = 0
        Fixed
        Last
    End Enum

    Public Enum DRAVOLIODataGridControlRowHeightMode
        FollowDefault = 0
        CustomSingleLine
        CustomAutoSizeRow
    End Enum

    Public Enum DRAVOLIODataGridRendererKind
        Base = 0
        Text
        TextEdit
        Number
        NumberEdit
    End Enum

    Public Enum DRAVOLIODataGridColumnSummaryOperation
        None = 0
        Avg
        Sum
        Count
        Diff
    End Enum

    ''' <summary>
    ''' None has no symbol of its own; DRAVOLIODataView.ResolveFilterOperatorText writes it, like
    ''' any unlisted value, as ':'.
    ''' </summary>
    Friend Enum DRAVOLIODataViewFilterOperator
        None = 0
        [Equals]
        NotEquals
        GreaterThan
        GreaterThanOrEqual
        LessThan
        LessThanOrEqual
    End Enum

    ''' <summary>
    ''' Carried by DRAVOLIODataGridColumn.Changed, where each flag tells a listener which cached
    ''' work to redo. DRAVOLIODataView, for example, marks its visible projection dirty only on
    ''' AffectsProjection and drops summary data on AffectsSummary.
    ''' </summary>
    Public Class DRAVOLIODataGridColumnChangedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' AffectsSummary defaults to False, so only callers that pass it explicitly make listeners
        ''' drop summary data.
        ''' </summary>
        Public Sub New(affectsLayout As Boolean, affectsRendering As Boolean, affectsProjection As Boolean, Optional affectsSummary As Boolean = False)
            Me.AffectsLayout = affectsLayout
            Me.AffectsRendering = affectsRendering
            Me.AffectsProjection = affectsProjection
            Me.AffectsSummary = affectsSummary
        End Sub

        Public ReadOnly Property AffectsLayout As Boolean
        Public ReadOnly Property AffectsRendering As Boolean
        Public ReadOnly Property AffectsProjection As Boolean
        Public ReadOnly Property AffectsSummary As Boolean

    End Class

    ''' <summary>
    ''' Describes a row change. ColumnKey is empty when the change is not tied to one column, and
    ''' DRAVOLIODataView then treats a value change as possibly affecting the projection.
    ''' </summary>
    Public Class DRAVOLIODataGridRowChangedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' When affectsSummary is Nothing it is derived from the other two flags: (True, False)
        ''' gives AffectsSummary True and (False, False) gives False. An explicit value always wins.
        ''' </summary>
        Public Sub New(affectsValues As Boolean, affectsModifiedState As Boolean, Optional affectsSummary As Boolean? = Nothing)
            Me.ColumnKey = String.Empty
            Me.AffectsValues = affectsValues
            Me.AffectsModifiedState = affectsModifiedState
            Me.AffectsSummary = If(affectsSummary, affectsValues OrElse affectsModifiedState)
        End Sub

        Public Sub New(columnKey As String, affectsValues As Boolean, affectsModifiedState As Boolean, Optional affectsSummary As Boolean? = Nothing)
            ' A Nothing key is stored as an empty string, so readers of ColumnKey never see
            ' Nothing.
            Me.ColumnKey = If(columnKey, String.Empty)
            Me.AffectsValues = affectsValues
            Me.AffectsModifiedState = affectsModifiedState
            Me.AffectsSummary = If(affectsSummary, affectsValues OrElse affectsModifiedState)
        End Sub

        Public ReadOnly Property ColumnKey As String
        Public ReadOnly Property AffectsValues As Boolean
        Public ReadOnly Property AffectsModifiedState As Boolean
        Public ReadOnly Property AffectsSummary As Boolean

    End Class

    <TypeConverter(GetType(ExpandableObjectConverter))>
    <DesignTimeVisible(False)>
    Public NotInheritable Class DRAVOLIODataGridColumn
        Inherits DRAVOLIOComponent

        ''' <summary>
        ''' One shared list returned by Items for every column instance, so whatever is added to it
        ''' is seen through every column.
        ''' </summary>
        Private Shared ReadOnly EMPTY_COLUMNS As New List(Of DRAVOLIODataGridColumn)()

        ''' <summary>
        ''' Empty only after the parameterless constructor; every other write goes through
        ''' NormalizeKey, so the key is then trimmed and never blank.
        ''' </summary>
        Private m_key As String
        Private m_headerText As String
        Private m_dataType As DRAVOLIOControlType
        Private m_width As Single
        Private m_widthMode As DRAVOLIODataGridColumnWidthMode
        Private m_displayFormat As String
        Private m_embeddedNullValueText As String
        Private m_minimumWidth As Single
        ''' <summary>
        ''' Zero means no upper bound; EffectiveMaximumWidth then reports Single.MaxValue.
        ''' </summary>
        Private m_maximumWidth As Single
        Private m_isReadOnly As Boolean
        Private m_allowResize As Boolean
        Private m_canSort As Boolean
        Private m_canFilter As Boolean
        Private m_isVisible As Boolean
        Private m_isModified As Boolean
        Private m_includeInSummary As Boolean
        Private m_cellRendererKind As DRAVOLIODataGridRendererKind
        Private m_cellEditorKind As DRAVOLIODataGridRendererKind

        Public Event Changed As EventHandler(Of DRAVOLIODataGridColumnChangedEventArgs)

        ''' <summary>
        ''' Looks up the row entry under this column's current key, so renaming Key changes which
        ''' value is returned for the same rowIndex.
        ''' </summary>
        Default Public ReadOnly Property Item(rowIndex As Integer) As Object
            Get
                Dim grid As DRAVOLIODataGrid

                grid = Me.DataGrid

                ' DRAVOLIODataGridColumn의 collection property Access pattern을 위한 member
                ' column["column name"][row index]로 접근 가능
                If grid IsNot Nothing Then
                    Return grid.Rows(rowIndex).Item(m_key)
                End If

                ' A column that is not hosted in a DRAVOLIODataGrid has no row data, so every
                ' index gives EMPTY_STRING.
                Return EMPTY_STRING

            End Get
        End Property

        ''' <summary>
        ''' Writes the fields directly instead of through the properties, so construction never
        ''' raises Changed or touches a parent layout. Defaults: width 100 in Auto mode, minimum 20,
        ''' no maximum, read-only, resizable, sortable, filterable, visible, counted in summaries,
        ''' Text data type.
        ''' </summary>
        Public Sub New()
            Cursor = Cursors.VRESIZE

            m_key = String.Empty
            m_headerText = String.Empty
            m_width = 100
            m_displayFormat = String.Empty
            m_widthMode = DRAVOLIODataGridColumnWidthMode.Auto
            m_embeddedNullValueText = String.Empty
            m_minimumWidth = 20
            m_maximumWidth = 0
            m_isReadOnly = True
            m_allowResize = True
            m_canSort = True
            m_canFilter = True
            m_isVisible = True
            m_dataType = DRAVOLIOControlType.Text
            m_includeInSummary = True
            m_cellRendererKind = DRAVOLIODataGridRendererKind.Base
            m_cellEditorKind = DRAVOLIODataGridRendererKind.Base
        End Sub

        ''' <summary>
        ''' A blank or Nothing key becomes "Column", and a Nothing header becomes empty.
        ''' </summary>
        Public Sub New(key As String, headerText As String)
            Me.New()

            m_key = NormalizeKey(key)
            m_headerText = If(headerText, String.Empty)
        End Sub

        ''' <summary>
        ''' Giving a width pins the column to Fixed mode, and a negative width is stored as 0; for
        ''' example, -15 gives 0.
        ''' </summary>
        Public Sub New(key As String, headerText As String, width As Single)
            Me.New(key, headerText)

            m_width = Math.Max(0, width)
            m_widthMode = DRAVOLIODataGridColumnWidthMode.Fixed
        End Sub

        ''' <summary>
        ''' DisplayFormat is set through its property after construction, so a Nothing format is
        ''' stored as empty. The Changed it raises has no subscribers yet, because the instance has
        ''' not been returned.
        ''' </summary>
        Public Shared Function WithFormat(key As String, headerText As String, format As String) As DRAVOLIODataGridColumn
            Return New DRAVOLIODataGridColumn(key, headerText) With {
                .DisplayFormat = format
            }
        End Function

        ''' <summary>
        ''' Same as the three-argument constructor, so the result is always in Fixed mode.
        ''' </summary>
        Public Shared Function WithFixedWidth(key As String, headerText As String, width As Single) As DRAVOLIODataGridColumn
            Return New DRAVOLIODataGridColumn(key, headerText, width)
        End Function

        <Browsable(False)>
        Friend ReadOnly Property DataGrid As DRAVOLIODataGrid
            Get
                ' Nothing whenever the parent is absent or is not a DRAVOLIODataGrid. In that case
                ' Index, Item and ApplyWidthToParentLayout all take their detached path.
                Return TryCast(ParentControl, DRAVOLIODataGrid)
            End Get
        End Property

        <Browsable(False)>
        Friend ReadOnly Property [Index] As Integer
            Get
                Dim grid As DRAVOLIODataGrid

                grid = Me.DataGrid

                If grid Is Nothing Then
                    ' -1 marks a column with no hosting grid.
                    Return -1
                End If

                Return grid.Columns.IndexOf(Me)

            End Get
        End Property

        <Browsable(False)>
        Public ReadOnly Property Items As List(Of DRAVOLIODataGridColumn)
            Get
                ' designer collection edit 편의를 위한 멤버변수 가리기
                Return EMPTY_COLUMNS
            End Get
        End Property

        <Browsable(True)>
        <AttributeProvider(GetType(IListSource))>
        <Localizable(True)>
        <Category("Behavior")>
        <Bindable(True)>
        <DefaultValue(GetType(String), "DRAVOLIODataGridColumn")>
        Public Property Key As String
            Get
                Return m_key
            End Get
            Set(value As String)
                ' Only normalizes the key. The uniqueness renaming done by
                ' DRAVOLIODataView.AddColumn is not applied here, and a real change raises Changed
                ' with all four flags set.
                SetResolvedKey(value, notifyChange:=True)
            End Set
        End Property

        <Browsable(True)>
        <AttributeProvider(GetType(IListSource))>
        <Localizable(True)>
        <Category("Data")>
        <Bindable(True)>
        <DefaultValue(GetType(String), "Column")>
        Public Property HeaderText As String
            Get
                Return m_headerText
            End Get
            Set(value As String)
                SetField(m_headerText, value)
            End Set
        End Property

        ''' <summary>
        ''' Falls back to NEW_ROW when no text is set. The setter turns Nothing into empty, so the
        ''' empty check covers both cases.
        ''' </summary>
        Friend Function GetEffectiveEmbeddedNullValueText() As String
            If String.IsNullOrEmpty(m_embeddedNullValueText) Then
                Return NEW_ROW
            End If

            Return m_embeddedNullValueText
        End Function

        <Browsable(True)>
        <Category("Data")>
        <DefaultValue(GetType(DRAVOLIOControlType), "Text")>
        Public Property DataType As DRAVOLIOControlType
            Get
                Return m_dataType
            End Get
            Set(value As DRAVOLIOControlType)
                SetField(m_dataType, value)
            End Set
        End Property

        <Browsable(True)>
        <Category("Data")>
        <DefaultValue(GetType(Single), "100.0")>
        Public Property Width As Single
            Get
                Return m_width
            End Get
            Set(value As Single)
                ' Negative widths clamp to 0, and the change is flagged as affecting projection.
                ' ApplyWidthToParentLayout is called even when the value did not change.
                SetField(m_width, Math.Max(0, value), True)
                ApplyWidthToParentLayout()
            End Set
        End Property

        <Browsable(True)>
        <Category("Behavior")>
        <DefaultValue(GetType(DRAVOLIODataGridColumnWidthMode), "Auto")>
        Public Property WidthMode As DRAVOLIODataGridColumnWidthMode
            Get
                Return m_widthMode
            End Get
            Set(value As DRAVOLIODataGridColumnWidthMode)
                ' Also flagged as affecting projection. SetEffectiveWidthMode is the path that
                ' changes the mode without calling back into the grid's width policy.
                SetField(m_widthMode, value, True)
                ApplyWidthToParentLayout()
            End Set
        End Property

        <Browsable(True)>
        <DefaultValue(GetType(String), "")>
        <Category("Appearance")>
        Public Property DisplayFormat As String
            Get
                Return m_displayFormat
            End Get
            Set(value As String)
                SetField(m_displayFormat, If(value, String.Empty))
            End Set
        End Property

        <Browsable(True)>
        <DefaultValue(GetType(String), vbNullString)>
        <Category("Behavior")>
        Public Property EmbeddedNullValueText As String
            Get
                Return m_embeddedNullValueText
            End Get
            Set(value As String)
                SetField(m_embeddedNullValueText, If(value, String.Empty))
            End Set
        End Property

        <Browsable(True)>
        <DefaultValue(GetType(Single), "20.0")>
        <Category("Layout")>
        Public Property MinimumWidth As Single
            Get
                Return m_minimumWidth
            End Get
            Set(value As Single)
                ' Clamped to MaximumWidth when one is set, then floored at LAYOUT_MINIMUM_SIZE.
                ' For example, with MaximumWidth 80 a request of 120 becomes 80, as long as 80 is
                ' not below that floor. With no maximum, only the floor applies.
                Dim newMinimum As Single = Math.Max(LAYOUT_MINIMUM_SIZE, Math.Min(value, If(m_maximumWidth > 0, m_maximumWidth, Single.MaxValue)))
                ' Projection is flagged only for non-Fixed columns whose EffectiveWidth differs
                ' from the new bound by more than 0.5. For example, width 100 and a new minimum of
                ' 100.4 count as matching, so no projection flag is raised.
                Dim affectsProjection As Boolean = Me.WidthMode <> DRAVOLIODataGridColumnWidthMode.Fixed AndAlso Not DesiredWidthMatchesSize(newMinimum)

                SetField(m_minimumWidth, newMinimum, affectsProjection)
                ApplyWidthToParentLayout()
            End Set
        End Property

        <Browsable(True)>
        <DefaultValue(GetType(Single), "0.0")>
        <Category("Layout")>
        Public Property MaximumWidth As Single
            Get
                Return m_maximumWidth
            End Get
            Set(value As Single)
                ' Negative values become 0, which means unbounded. The new maximum is not checked
                ' against MinimumWidth here; EffectiveMinimumWidth reconciles the two when it is
                ' read.
                Dim newMaximum As Single = Math.Max(0, value)
                Dim affectsProjection As Boolean = Me.WidthMode <> DRAVOLIODataGridColumnWidthMode.Fixed AndAlso Not DesiredWidthMatchesSize(newMaximum)

                SetField(m_maximumWidth, newMaximum, affectsProjection)
                ApplyWidthToParentLayout()
            End Set
        End Property

        <Browsable(True)>
        <DefaultValue(GetType(Boolean), "True")>
        <Category("Appearance")>
        Public Property IsReadOnly As Boolean
            Get
                Return m_isReadOnly
            End Get
            Set(value As Boolean)
                SetField(m_isReadOnly, value)
            End Set
        End Property

        <Browsable(True)>
        <DefaultValue(GetType(Boolean), "True")>
        <Category("Behavior")>
        Public Property AllowResize As Boolean
            Get
                Return m_allowResize
            End Get
            Set(value As Boolean)
                ' Passes False explicitly because resize permission changes only need a repaint.
                SetField(m_allowResize, value, False)
            End Set
        End Property

        <Browsable(True)>
        <DefaultValue(GetType(Boolean), "True")>
        <Category("Behavior")>
        Public Property CanSort As Boolean
            Get
                Return m_canSort
            End Get
            Set(value As Boolean)
                ' If sorting is turned off while the view is sorted by this column,
                ' DRAVOLIODataView.OnColumnChanged drops that sort.
                SetField(m_canSort, value)
            End Set
        End Property

        <Browsable(True)>
        <DefaultValue(GetType(Boolean), "True")>
        <Category("Behavior")>
        Public Property CanFilter As Boolean
            Get
                Return m_canFilter
            End Get
            Set(value As Boolean)
                SetField(m_canFilter, value)
            End Set
        End Property

        Friend Function GetDisplayFormat() As String
            Return If(m_displayFormat, String.Empty)
        End Function

        ''' <summary>
        ''' Floored at LAYOUT_MINIMUM_SIZE, so layout never receives the 0 that Width itself may
        ''' hold.
        ''' </summary>
        Friend ReadOnly Property EffectiveWidth As Single
            Get
                Return Math.Max(LAYOUT_MINIMUM_SIZE, m_width)
            End Get
        End Property

        Friend ReadOnly Property EffectiveMinimumWidth As Single
            Get
                ' If MinimumWidth exceeds the effective maximum, the maximum wins. For example,
                ' minimum 150 with maximum 120 yields 120, and then the LAYOUT_MINIMUM_SIZE floor
                ' applies.
                Return Math.Max(LAYOUT_MINIMUM_SIZE, Math.Min(m_minimumWidth, EffectiveMaximumWidth))
            End Get
        End Property

        Friend ReadOnly Property EffectiveMaximumWidth As Single
            Get
                ' A positive maximum is floored at LAYOUT_MINIMUM_SIZE, while zero means no limit
                ' and reads as Single.MaxValue.
                Return If(m_maximumWidth > 0, Math.Max(LAYOUT_MINIMUM_SIZE, m_maximumWidth), Single.MaxValue)
            End Get
        End Property

        Friend ReadOnly Property EffectiveWidthMode As DRAVOLIODataGridColumnWidthMode
            Get
                Return m_widthMode
            End Get
        End Property

        ''' <summary>
        ''' Changes the mode without ApplyWidthToParentLayout and without a projection flag, raising
        ''' only layout and rendering. An unchanged mode raises nothing.
        ''' </summary>
        Friend Sub SetEffectiveWidthMode(mode As DRAVOLIODataGridColumnWidthMode)
            Dim resolvedMode As DRAVOLIODataGridColumnWidthMode = mode

            ' A value cast from outside the enum's range, such as 7, is stored as Auto.
            If resolvedMode < DRAVOLIODataGridColumnWidthMode.Auto OrElse resolvedMode > DRAVOLIODataGridColumnWidthMode.Last Then
                resolvedMode = DRAVOLIODataGridColumnWidthMode.Auto
            End If

            If m_widthMode <> resolvedMode Then
                m_widthMode = resolvedMode
                NotifyChanged(affectsLayout:=True, affectsRendering:=True, affectsProjection:=False)
            End If
        End Sub

        Private Function DesiredWidthMatchesSize(width As Single) As Boolean
            ' Allows half a pixel of tolerance, so 100 and 100.5 match while 100 and 100.6 do not.
            Return Math.Abs(EffectiveWidth - width) <= 0.5F
        End Function

        Private Sub ApplyWidthToParentLayout()
            Dim grid As DRAVOLIODataGrid

            grid = Me.DataGrid

            ' Returns early for a column with no grid, or when the grid is not tracking column
            ' widths, so width setters on a standalone column change only the column.
            If grid Is Nothing OrElse Not grid.IsTrackingColumnWidth Then
                Return
            End If

            grid.ApplySingleColumnWidthPolicy(Me)
        End Sub

        <Browsable(True)>
        <DefaultValue(GetType(Boolean), "True")>
        <Category("Appearance")>
        Public Property IsVisible As Boolean
            Get
                Return m_isVisible
            End Get
            Set(value As Boolean)
                SetField(m_isVisible, value)
            End Set
        End Property

        <Browsable(False)>
        <DefaultValue(GetType(Boolean), "True")>
        Public Property IsModified As Boolean
            Get
                Return m_isModified
            End Get
            Set(value As Boolean)
                SetField(m_isModified, value)
            End Set
        End Property

        <Browsable(True)>
        <DefaultValue(GetType(Boolean), "TRUE")>
        <Category("Behavior")>
        Public Property IncludeInSummary As Boolean
            Get
                Return m_includeInSummary
            End Get
            Set(value As Boolean)
                ' The only setter that flags AffectsSummary through SetField, so listeners drop
                ' summary data when a column joins or leaves the totals.
                SetField(m_includeInSummary, value, affectsSummary:=True)
            End Set
        End Property

        <Browsable(True)>
        <DefaultValue(GetType(DRAVOLIODataGridRendererKind), "Base")>
        <Category("Appearance")>
        Public Property CellRendererKind As DRAVOLIODataGridRendererKind
            Get
                Return m_cellRendererKind
            End Get
            Set(value As DRAVOLIODataGridRendererKind)
                SetField(m_cellRendererKind, value)
            End Set
        End Property

        <Browsable(True)>
        <DefaultValue(GetType(DRAVOLIODataGridRendererKind), "Base")>
        <Category("Behavior")>
        Public Property CellEditorKind As DRAVOLIODataGridRendererKind
            Get
                Return m_cellEditorKind
            End Get
            Set(value As DRAVOLIODataGridRendererKind)
                SetField(m_cellEditorKind, value)
            End Set
        End Property

        <Browsable(False)>
        Public ReadOnly Property CellRenderer As DRAVOLIODataGridRendererKind
            Get
                Return CellRendererKind
            End Get
        End Property

        <Browsable(False)>
        Public ReadOnly Property CellEditor As DRAVOLIODataGridRendererKind
            Get
                Return CellEditorKind
            End Get
        End Property

        ''' <summary>
        ''' This overload does not raise Changed. DRAVOLIODataView calls it in AddColumn before
        ''' attaching its handler.
        ''' </summary>
        Friend Sub SetResolvedKey(value As String)
            SetResolvedKey(value, notifyChange:=False)
        End Sub

        ''' <summary>
        ''' The comparison is ordinal, so a case-only rename such as "price" to "Price" still
        ''' updates the key. When notifying, it raises Changed with all four flags.
        ''' </summary>
        Private Sub SetResolvedKey(value As String, notifyChange As Boolean)
            Dim normalizedKey As String = NormalizeKey(value)

            If String.Equals(m_key, normalizedKey, StringComparison.Ordinal) Then
                Return
            End If

            m_key = normalizedKey

            If notifyChange Then
                NotifyChanged(affectsLayout:=True, affectsRendering:=True, affectsProjection:=True, affectsSummary:=True)
            End If
        End Sub

        Friend Shared Function NormalizeKey(value As String) As String
            ' Trims the value and maps Nothing or whitespace to "Column": "  Price " becomes
            ' "Price" and "   " becomes "Column". Letter case is left unchanged.
            Dim trimmed As String = If(value, String.Empty).Trim()

            Return If(trimmed.Length = 0, "Column", trimmed)
        End Function

        Private Sub SetField(Of T)(ByRef field As T, newValue As T, Optional affectsProjection As Boolean = False, Optional affectsSummary As Boolean = False)
            ' Uses the default equality comparer for T, so assigning an equal value raises
            ' nothing. Every change made through here reports rendering but never layout.
            If EqualityComparer(Of T).Default.Equals(field, newValue) Then
                Return
            End If

            field = newValue
            NotifyChanged(affectsLayout:=False, affectsRendering:=True, affectsProjection:=affectsProjection, affectsSummary:=affectsSummary)
        End Sub

        Private Sub NotifyChanged(affectsLayout As Boolean, affectsRendering As Boolean, affectsProjection As Boolean, Optional affectsSummary As Boolean = False)
            ' A new args object is created for each change, and handlers run before the setter
            ' returns.
            RaiseEvent Changed(Me, New DRAVOLIODataGridColumnChangedEventArgs(affectsLayout, affectsRendering, affectsProjection, affectsSummary))
        End Sub

    End Class

End Namespace
