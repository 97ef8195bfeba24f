' Captures the visible columns of a grid once so that filter tokens can be matched to columns.
' Create copies the non-null visible columns into a list and a key lookup, and afterwards the
' instance only reads them. VisibleColumns exposes that list read-only, and ResolveColumn finds a
' column by key.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace ZenleNor.Components
	Friend NotInheritable Class DRAVOLIODataViewFilterEvaluationContext

		Private ReadOnly _visibleColumns As List(Of DRAVOLIODataGridColumn)
		Private ReadOnly _columnsByKey As Dictionary(Of String, DRAVOLIODataGridColumn)
		Private ReadOnly _visibleColumnsView As IReadOnlyList(Of DRAVOLIODataGridColumn)

		Private Sub New(ByVal visibleColumns As List(Of DRAVOLIODataGridColumn), _
				 ByVal columnsByKey As Dictionary(Of String, DRAVOLIODataGridColumn))
			_visibleColumns = visibleColumns
			_columnsByKey = columnsByKey
			_visibleColumnsView = New ReadOnlyCollection(Of DRAVOLIODataGridColumn)(_visibleColumns)
		End Sub

		''' <summary>
		''' The lookup is keyed by NormalizeKey and ignores case. When keys collide, the first
		''' visible column keeps the key, although every such column stays in VisibleColumns. A null
		''' sequence gives an empty context.
		''' </summary>
		Friend Shared Function Create(ByVal columns As IEnumerable(Of DRAVOLIODataGridColumn)) As DRAVOLIODataViewFilterEvaluationContext
			Dim visibleColumns As New List(Of DRAVOLIODataGridColumn)()
			Dim columnsByKey As New Dictionary(Of String, DRAVOLIODataGridColumn)(StringComparer.OrdinalIgnoreCase)

			If columns IsNot Nothing Then
				For Each column As DRAVOLIODataGridColumn In columns
					If column Is Nothing OrElse column.IsVisible = False Then Continue For

					visibleColumns.Add(column)
					Dim key As String = DRAVOLIODataGridColumn.NormalizeKey(column.Key)
					If columnsByKey.ContainsKey(key) = False Then
						columnsByKey.Add(key, column)
					End If
				Next
			End If

			Return New DRAVOLIODataViewFilterEvaluationContext(visibleColumns, columnsByKey)
		End Function

		Friend ReadOnly Property VisibleColumns() As IReadOnlyList(Of DRAVOLIODataGridColumn)
			Get
				Return _visibleColumnsView
			End Get
		End Property

		''' <summary>
		''' True when no column was visible when the context was created.
		''' </summary>
		Friend ReadOnly Property IsEmpty() As Boolean
			Get
				Return _visibleColumns.Count = 0
			End Get
		End Property

		''' <summary>
		''' The key is normalized the same way as in Create; an unknown key returns Nothing.
		''' </summary>
		Friend Function ResolveColumn(ByVal columnKey As String) As DRAVOLIODataGridColumn
			Dim normalizedKey As String = DRAVOLIODataGridColumn.NormalizeKey(columnKey)
			Dim column As DRAVOLIODataGridColumn = Nothing
			If _columnsByKey.TryGetValue(normalizedKey, column) Then
				Return column
			End If

			Return Nothing
		End Function

	End Class
End Namespace
