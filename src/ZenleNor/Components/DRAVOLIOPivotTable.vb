' Declares the pivot table control's base type, its layout interfaces, and the per-instance state
' that the rest of the class reads and mutates. That state covers ordered row and column lists
' with parallel key lookups, sparse cell values, cached totals with their revision counters, and
' selection, hover, press and scroll state.
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports SkiaSharp
Imports ZenleNor.Controls
Imports ZenleNor.Composition
Imports ZenleNor.Values
Imports ZenleNor.Architecture

Namespace ZenleNor.Components
    Public NotInheritable Class DRAVOLIOPivotTable
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements ZenleNor.Layout.IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type and shared by all instances; it is passed to card drawing and
        ''' the focus policies.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPivotTable))
        Private ReadOnly _primitives As New Rendering.DRAVOLIOVisualPrimitivesPainter

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Writes _title directly after NormalizeTitle, bypassing the setter, so no layout refresh
        ''' or repaint is requested at construction.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing) As DRAVOLIOPivotTable
            Return New DRAVOLIOPivotTable() With {
                ._title = DRAVOLIOPivotTablePolicy.NormalizeTitle(title)
            }
        End Function

        ''' <summary>
        ''' List order is display order; the lookup and index dictionaries below must stay in
        ''' agreement with these lists.
        ''' </summary>
        Private ReadOnly _columns As New List(Of PivotColumnState)
        Private ReadOnly _rows As New List(Of PivotRowState)
        Private ReadOnly _rowLookup As New Dictionary(Of String, PivotRowState)(StringComparer.Ordinal)
        Private ReadOnly _columnLookup As New Dictionary(Of String, PivotColumnState)(StringComparer.Ordinal)
        Private ReadOnly _rowIndexByKey As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Private ReadOnly _columnIndexByKey As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        ''' <summary>
        ''' Holds only nonzero cells, keyed by BuildCellKey.
        ''' </summary>
        Private ReadOnly _values As New Dictionary(Of String, Decimal)(StringComparer.Ordinal)
        Private ReadOnly _rowTotals As New Dictionary(Of String, Decimal)(StringComparer.Ordinal)
        Private ReadOnly _columnTotals As New Dictionary(Of String, Decimal)(StringComparer.Ordinal)
        Private ReadOnly _cellHits As New List(Of PivotCellHit)()
        Private _grandTotal As Decimal
        Private _summaryRevision As Integer
        ''' <summary>
        ''' Starts at -1 so the first totals read rebuilds even though _summaryRevision starts at 0.
        ''' </summary>
        Private _summaryCacheRevision As Integer = -1

        Private _title As String = "Pivot table"
        Private _selectedRowKey As String = String.Empty
        Private _selectedColumnKey As String = String.Empty
        Private _hoverRowKey As String = String.Empty
        Private _hoverColumnKey As String = String.Empty
        Private _pressedRowKey As String = String.Empty
        Private _pressedColumnKey As String = String.Empty
        Private _topRowIndex As Integer
        Private _leftColumnIndex As Integer
        ''' <summary>
        ''' Starts at the token maximum until the first paint measures how many rows and columns
        ''' actually fit.
        ''' </summary>
        Private _rowViewportCapacity As Integer = PivotTableTokens.MaxVisibleRows
        Private _columnViewportCapacity As Integer = PivotTableTokens.MaxVisibleColumns
        Private _contentRect As SKRect = SKRect.Empty
        Private _gridRect As SKRect = SKRect.Empty
        Private _lastDpi As Single = 1.0F
    End Class
End Namespace
