' An immutable filter term made of a column key, the value text, an operator and a flag for
' whether it is bound to a column. The parser creates it and the plan reads it.
Namespace ZenleNor.Components
	Friend NotInheritable Class DRAVOLIODataViewFilterToken

		Private _ColumnKey As String
		Private _ValueText As String
		Private _OperatorKind As DRAVOLIODataViewFilterOperator
		Private _IsColumnScoped As Boolean

		''' <summary>
		''' A Nothing key or value is stored as an empty string, so neither property returns
		''' Nothing.
		''' </summary>
		Friend Sub New(ByVal columnKey As String, _
						ByVal valueText As String, _
						ByVal operatorKind As DRAVOLIODataViewFilterOperator, _
						ByVal isColumnScoped As Boolean)
			_ColumnKey = If(columnKey, String.Empty)
			_ValueText = If(valueText, String.Empty)
			_OperatorKind = operatorKind
			_IsColumnScoped = isColumnScoped
		End Sub

		Friend ReadOnly Property ColumnKey() As String
			Get
				Return _ColumnKey
			End Get
		End Property

		Friend ReadOnly Property ValueText() As String
			Get
				Return _ValueText
			End Get
		End Property

		Friend ReadOnly Property OperatorKind() As DRAVOLIODataViewFilterOperator
			Get
				Return _OperatorKind
			End Get
		End Property

		Friend ReadOnly Property IsColumnScoped() As Boolean
			Get
				Return _IsColumnScoped
			End Get
		End Property

		''' <summary>
		''' Every operator except Contains counts as a comparison, so a plain word or a key:value
		''' token is not one.
		''' </summary>
		Friend ReadOnly Property IsComparison() As Boolean
			Get
				Return OperatorKind <> DRAVOLIODataViewFilterOperator.Contains
			End Get
		End Property

	End Class
End Namespace
