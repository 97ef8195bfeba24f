' Holds the parsed filter tokens as a read-only list. It answers whether filtering is active,
' whether any token applies across all columns, and whether a given column has its own token. The
' shared Empty plan has no tokens and is never active.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace ZenleNor.Components
	Friend NotInheritable Class DRAVOLIODataViewFilterPlan

		Private ReadOnly _tokens As IReadOnlyList(Of DRAVOLIODataViewFilterToken)

		Friend Shared ReadOnly Empty As New DRAVOLIODataViewFilterPlan(Array.Empty(Of DRAVOLIODataViewFilterToken)())

		''' <summary>
		''' Null tokens and tokens with a blank value are dropped, so a plan built only from such
		''' tokens is not active.
		''' </summary>
		Friend Sub New(ByVal tokens As IEnumerable(Of DRAVOLIODataViewFilterToken))
			Dim filteredTokens As New List(Of DRAVOLIODataViewFilterToken)()
			If tokens IsNot Nothing Then
				For Each token As DRAVOLIODataViewFilterToken In tokens
					If token Is Nothing OrElse String.IsNullOrWhiteSpace(token.ValueText) Then Continue For
					filteredTokens.Add(token)
				Next
			End If

			_tokens = New ReadOnlyCollection(Of DRAVOLIODataViewFilterToken)(filteredTokens)
		End Sub

		Friend ReadOnly Property Tokens() As IReadOnlyList(Of DRAVOLIODataViewFilterToken)
			Get
				Return _tokens
			End Get
		End Property

		Friend ReadOnly Property IsActive() As Boolean
			Get
				Return _tokens.Count > 0
			End Get
		End Property

		Friend ReadOnly Property HasGeneralToken() As Boolean
			Get
				For Each token As DRAVOLIODataViewFilterToken In _tokens
					If token Is Nothing Then Continue For
					If token.IsColumnScoped = False Then Return True
				Next

				Return False
			End Get
		End Property

		''' <summary>
		''' The key is normalized as the parser normalizes token keys and then compared ignoring
		''' case. A blank key returns False, and general tokens never match.
		''' </summary>
		Friend Function HasColumnToken(ByVal columnKey As String) As Boolean
			Dim normalizedKey As String = DRAVOLIODataGridColumn.NormalizeKey(columnKey)
			If normalizedKey.Length = 0 Then Return False

			For Each token As DRAVOLIODataViewFilterToken In _tokens
				If token Is Nothing OrElse token.IsColumnScoped = False Then Continue For
				If String.Equals(token.ColumnKey, normalizedKey, StringComparison.OrdinalIgnoreCase) Then
					Return True
				End If
			Next

			Return False
		End Function

	End Class
End Namespace
