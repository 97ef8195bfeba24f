' Turns free filter text into a filter plan. Tokenize splits the text on whitespace outside double
' quotes. ParseToken makes each piece either a column-scoped token such as key>=value or a general
' contains token. Parse collects the results and returns the shared Empty plan when nothing is
' left. Quote characters are removed, so color:"red car" becomes the single piece "color:red car".
Imports System.Collections.Generic
Imports System.Text

Namespace ZenleNor.Components
	Friend NotInheritable Class DRAVOLIODataViewFilterParser

		''' <summary>
		''' Two-character operators come before their one-character prefixes, so age&gt;=30 matches
		''' "&gt;=" with value 30 rather than "&gt;" with value "=30".
		''' </summary>
		Private Shared ReadOnly Operators() As String = _
		{">=", "<=", "!=", "=", ">", "<", ":"}

		Private Sub New()
		End Sub

		Friend Shared Function Parse(ByVal filterText As String) As DRAVOLIODataViewFilterPlan
			Dim normalized As String = If(filterText, String.Empty).Trim()
			If normalized.Length = 0 Then
				Return DRAVOLIODataViewFilterPlan.Empty
			End If

			Dim tokens As New List(Of DRAVOLIODataViewFilterToken)()
			For Each rawToken As String In Tokenize(normalized)
				Dim token As DRAVOLIODataViewFilterToken = ParseToken(rawToken)
				If token Is Nothing Then Continue For
				tokens.Add(token)
			Next

			If tokens.Count = 0 Then
				Return DRAVOLIODataViewFilterPlan.Empty
			End If

			Return New DRAVOLIODataViewFilterPlan(tokens)
		End Function

		Private Shared Function ParseToken(ByVal rawToken As String) As DRAVOLIODataViewFilterToken
			Dim normalized As String = If(rawToken, String.Empty).Trim()
			If normalized.Length = 0 Then Return Nothing

			For Each operatorText As String In Operators
				Dim index As Integer = normalized.IndexOf(operatorText, StringComparison.Ordinal)
				If index <= 0 OrElse index + operatorText.Length >= normalized.Length Then
					Continue For
				End If

				Dim keyText As String = normalized.Substring(0, index).Trim()
				Dim valueText As String = normalized.Substring(index + operatorText.Length).Trim()
				If keyText.Length = 0 OrElse valueText.Length = 0 Then
					Continue For
				End If

				If LooksLikeColumnKey(keyText) = False Then
					Continue For
				End If

				If String.Equals(operatorText, ":", StringComparison.Ordinal) AndAlso valueText.StartsWith("//", StringComparison.Ordinal) Then
					Continue For
				End If

				Return New DRAVOLIODataViewFilterToken( _
					DRAVOLIODataGridColumn.NormalizeKey(keyText), _
					valueText, _
					ResolveOperator(operatorText), _
					True)
			Next

			Return New DRAVOLIODataViewFilterToken(String.Empty, normalized, DRAVOLIODataViewFilterOperator.Contains, False)
		End Function

		''' <summary>
		''' A key starts with a letter or underscore and continues with letters, digits, underscore,
		''' hyphen or dot, so order.total and _id pass while 2nd fails.
		''' </summary>
		Private Shared Function LooksLikeColumnKey(ByVal value As String) As Boolean
			Dim normalized As String = If(value, String.Empty).Trim()
			If normalized.Length = 0 Then Return False

			Dim firstChar As Char = normalized.Chars(0)
			If Char.IsLetter(firstChar) = False AndAlso firstChar <> "_"c Then
				Return False
			End If

			For Each ch As Char In normalized
				If Char.IsLetterOrDigit(ch) = False AndAlso ch <> "_"c AndAlso ch <> "-"c AndAlso ch <> "."c Then
					Return False
				End If
			Next

			Return True
		End Function

		Private Shared Function ResolveOperator(ByVal operatorText As String) As DRAVOLIODataViewFilterOperator
			Select Case operatorText
				Case ":"
					Return DRAVOLIODataViewFilterOperator.Contains
				Case "="
					Return DRAVOLIODataViewFilterOperator.Equals
				Case "!="
					Return DRAVOLIODataViewFilterOperator.NotEquals
				Case ">"
					Return DRAVOLIODataViewFilterOperator.GreaterThan
				Case ">="
					Return DRAVOLIODataViewFilterOperator.GreaterThanOrEqual
				Case "<"
					Return DRAVOLIODataViewFilterOperator.LessThan
				Case "<="
					Return DRAVOLIODataViewFilterOperator.LessThanOrEqual
				Case Else
					Return DRAVOLIODataViewFilterOperator.Contains
			End Select
		End Function

		''' <summary>
		''' A quote toggles quoting and is dropped, and whitespace outside quotes ends the current
		''' piece. An unclosed quote keeps the rest of the text, spaces included, in one piece.
		''' </summary>
		Private Shared Function Tokenize(ByVal text As String) As IEnumerable(Of String)
			Dim tokens As New List(Of String)()
			Dim current As New StringBuilder()
			Dim insideQuotes As Boolean

			For Each ch As Char In text
				If ch = """"c Then
					insideQuotes = Not insideQuotes
					Continue For
				End If

				If Char.IsWhiteSpace(ch) AndAlso insideQuotes = False Then
					AddToken(tokens, current)
					Continue For
				End If

				current.Append(ch)
			Next

			AddToken(tokens, current)
			Return tokens
		End Function

		''' <summary>
		''' Trims the piece and skips it if empty, so runs of spaces add nothing; the builder is
		''' then cleared for the next piece.
		''' </summary>
		Private Shared Sub AddToken(ByVal tokens As IList(Of String), _
				 ByVal current As StringBuilder)
			If current Is Nothing Then Return

			Dim value As String = current.ToString().Trim()
			If value.Length > 0 Then
				tokens.Add(value)
			End If

			current.Clear()
		End Sub

	End Class
End Namespace
