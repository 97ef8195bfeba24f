' Holds the settings for one modal message box and assembles them through a chained builder. Each
' With method changes a single private request and returns the builder. Build normalizes that same
' instance and returns it, so builder calls made after Build still change the returned object.
' Normalization replaces null strings and makes sure at least one button exists. It also
' regenerates ButtonResults when their count differs from Buttons and fills in default and escape
' results left as None. The preset methods set buttons, results, default and escape together.
Imports ZenleNor.Values
Imports ZenleNor.Theming

Namespace ZenleNor.Components

	''' <summary>
	''' internal normalized request model consumed by host-owned modal surfaces.
	''' keeps button-result association explicit instead of deriving it from strings.
	''' </summary>
	Friend NotInheritable Class MessageBoxRequest

		Friend Sub New()
		End Sub

		Friend Property Title As String = "Message"

		Friend Property Message As String = String.Empty

		Friend Property Detail As String = String.Empty

		Friend Property Kind As MessageBoxKind = MessageBoxKind.Information

		Friend Property Buttons As IReadOnlyList(Of DRAVOLIOButtonSpec) = MessageBoxPresets.OK()

		''' <summary>
		''' Read by index alongside Buttons; normalization forces both lists to the same count.
		''' </summary>
		Friend Property ButtonResults As IReadOnlyList(Of MessageBoxResult) = New List(Of MessageBoxResult) From {MessageBoxResult.OK}

		Friend Property DefaultResult As MessageBoxResult = MessageBoxResult.OK

		Friend Property EscapeResult As MessageBoxResult = MessageBoxResult.Close

		Friend Property AllowCloseButton As Boolean = True

		Friend Property AllowBackdropDismiss As Boolean = False

		Friend Property MetricsOverride As MessageBoxMetrics = Nothing

		Friend Property CompanyIcon As MessageBoxCompanyIconSpec = New MessageBoxCompanyIconSpec()

		Friend Property ShowCheckBox As Boolean

		Friend Property CheckBoxText As String = ""

		''' <summary>
		''' Normalization forces this to False whenever ShowCheckBox is False.
		''' </summary>
		Friend Property CheckBoxChecked As Boolean

	End Class

	''' <summary>
	''' fluent builder for explicit request assembly.
	''' normalizes inconsistent state before a modal surface threads it into the host service layer.
	''' </summary>
	Friend NotInheritable Class MessageBoxRequestBuilder

		''' <summary>
		''' One instance is shared by all builder calls and is handed out by Build without copying.
		''' </summary>
		Private ReadOnly _request As MessageBoxRequest

		Private Sub New(ByVal kind As MessageBoxKind)
			Me._request = New MessageBoxRequest()
			Me._request.Kind = kind
		End Sub

		Friend Shared Function Create(Optional ByVal kind As MessageBoxKind = MessageBoxKind.Information) As MessageBoxRequestBuilder
			Return New MessageBoxRequestBuilder(kind)
		End Function

		Friend Function WithTitle(ByVal value As String) As MessageBoxRequestBuilder
			Me._request.Title = If(value, String.Empty)
			Return Me
		End Function

		Friend Function WithMessage(ByVal value As String) As MessageBoxRequestBuilder
			Me._request.Message = If(value, String.Empty)
			Return Me
		End Function

		Friend Function WithDetail(ByVal value As String) As MessageBoxRequestBuilder
			Me._request.Detail = If(value, String.Empty)
			Return Me
		End Function

		Friend Function WithKind(ByVal value As MessageBoxKind) As MessageBoxRequestBuilder
			Me._request.Kind = value
			Return Me
		End Function

		''' <summary>
		''' Results are derived from the buttons here. A later WithButtonResults overrides them, but
		''' calling WithButtons after WithButtonResults discards the explicit results.
		''' </summary>
		Friend Function WithButtons(ByVal buttons As IReadOnlyList(Of DRAVOLIOButtonSpec)) As MessageBoxRequestBuilder
			Me._request.Buttons = buttons
			Me._request.ButtonResults = ResolveDefaultResultsForButtons(buttons)
			Return Me
		End Function

		''' <summary>
		''' Kept only if the count matches Buttons at Build; otherwise the results are regenerated
		''' from the buttons.
		''' </summary>
		Friend Function WithButtonResults(ByVal results As IReadOnlyList(Of MessageBoxResult)) As MessageBoxRequestBuilder
			Me._request.ButtonResults = results
			Return Me
		End Function

		Friend Function WithButtonsAndResults(ByVal buttons As IReadOnlyList(Of DRAVOLIOButtonSpec), ByVal results As IReadOnlyList(Of MessageBoxResult)) As MessageBoxRequestBuilder
			Me._request.Buttons = buttons
			Me._request.ButtonResults = results
			Return Me
		End Function

		Friend Function WithDefaultResult(ByVal value As MessageBoxResult) As MessageBoxRequestBuilder
			Me._request.DefaultResult = value
			Return Me
		End Function

		Friend Function WithEscapeResult(ByVal value As MessageBoxResult) As MessageBoxRequestBuilder
			Me._request.EscapeResult = value
			Return Me
		End Function

		Friend Function WithCloseButton(ByVal enabled As Boolean) As MessageBoxRequestBuilder
			Me._request.AllowCloseButton = enabled
			Return Me
		End Function

		Friend Function WithBackdropDismiss(ByVal enabled As Boolean) As MessageBoxRequestBuilder
			Me._request.AllowBackdropDismiss = enabled
			Return Me
		End Function

		Friend Function WithMetrics(ByVal metrics As MessageBoxMetrics) As MessageBoxRequestBuilder
			Me._request.MetricsOverride = metrics
			Return Me
		End Function

		Friend Function WithCompanyIconNone() As MessageBoxRequestBuilder
			' Each icon method recreates the spec if it is null and clears the fields its mode
			' does not use, so the last icon call wins.
			If Me._request.CompanyIcon Is Nothing Then Me._request.CompanyIcon = New MessageBoxCompanyIconSpec()
			Me._request.CompanyIcon.Mode = MessageBoxCompanyIconMode.None
			Me._request.CompanyIcon.Image = Nothing
			Me._request.CompanyIcon.FallbackText = String.Empty
			Return Me
		End Function

		Friend Function WithReservedCompanyIcon() As MessageBoxRequestBuilder
			If Me._request.CompanyIcon Is Nothing Then Me._request.CompanyIcon = New MessageBoxCompanyIconSpec()
			Me._request.CompanyIcon.Mode = MessageBoxCompanyIconMode.ReserveSpace
			Me._request.CompanyIcon.Image = Nothing
			Me._request.CompanyIcon.FallbackText = String.Empty
			Return Me
		End Function

		Friend Function WithCompanyIconFallback(ByVal text As String) As MessageBoxRequestBuilder
			If Me._request.CompanyIcon Is Nothing Then Me._request.CompanyIcon = New MessageBoxCompanyIconSpec()
			Me._request.CompanyIcon.Mode = MessageBoxCompanyIconMode.ShowFallback
			Me._request.CompanyIcon.FallbackText = If(text, String.Empty)
			Me._request.CompanyIcon.Image = Nothing
			Return Me
		End Function

		Friend Function WithCompanyIconImage(ByVal image As SkiaSharp.SKImage) As MessageBoxRequestBuilder
			If Me._request.CompanyIcon Is Nothing Then Me._request.CompanyIcon = New MessageBoxCompanyIconSpec()
			' A null image gives mode None rather than ShowImage with nothing to draw.
			If image Is Nothing Then
				Me._request.CompanyIcon.Mode = MessageBoxCompanyIconMode.None
			Else
				Me._request.CompanyIcon.Mode = MessageBoxCompanyIconMode.ShowImage
			End If
			Me._request.CompanyIcon.Image = image
			Me._request.CompanyIcon.FallbackText = String.Empty
			Return Me
		End Function

		''' <summary>
		''' Null text still shows the checkbox, with an empty label.
		''' </summary>
		Friend Function WithCheckBox(ByVal text As String, Optional ByVal isChecked As Boolean = False) As MessageBoxRequestBuilder
			Me._request.ShowCheckBox = True
			Me._request.CheckBoxText = If(text, String.Empty)
			Me._request.CheckBoxChecked = isChecked
			Return Me
		End Function

		Friend Function WithoutCheckBox() As MessageBoxRequestBuilder
			Me._request.ShowCheckBox = False
			Me._request.CheckBoxText = String.Empty
			Me._request.CheckBoxChecked = False
			Return Me
		End Function

		Friend Function WithButtonsOK() As MessageBoxRequestBuilder
			Me._request.Buttons = MessageBoxPresets.OK()
			Me._request.ButtonResults = New List(Of MessageBoxResult) From {MessageBoxResult.OK}
			Me._request.DefaultResult = MessageBoxResult.OK
			' With a single button, Escape maps to OK instead of the Close default.
			Me._request.EscapeResult = MessageBoxResult.OK
			Return Me
		End Function

		Friend Function WithButtonsOKCancel() As MessageBoxRequestBuilder
			Me._request.Buttons = MessageBoxPresets.OKCancel()
			Me._request.ButtonResults = New List(Of MessageBoxResult) From {MessageBoxResult.OK, MessageBoxResult.Cancel}
			Me._request.DefaultResult = MessageBoxResult.OK
			Me._request.EscapeResult = MessageBoxResult.Cancel
			Return Me
		End Function

		Friend Function WithButtonsYesNo() As MessageBoxRequestBuilder
			Me._request.Buttons = MessageBoxPresets.YesNo()
			Me._request.ButtonResults = New List(Of MessageBoxResult) From {MessageBoxResult.Yes, MessageBoxResult.No}
			Me._request.DefaultResult = MessageBoxResult.Yes
			Me._request.EscapeResult = MessageBoxResult.No
			Return Me
		End Function

		Friend Function WithButtonsYesNoCancel() As MessageBoxRequestBuilder
			Me._request.Buttons = MessageBoxPresets.YesNoCancel()
			Me._request.ButtonResults = New List(Of MessageBoxResult) From {MessageBoxResult.Yes, MessageBoxResult.No, MessageBoxResult.Cancel}
			Me._request.DefaultResult = MessageBoxResult.Yes
			Me._request.EscapeResult = MessageBoxResult.Cancel
			Return Me
		End Function

		Friend Function WithRetryCancel() As MessageBoxRequestBuilder
			Me._request.Buttons = MessageBoxPresets.RetryCancel()
			Me._request.ButtonResults = New List(Of MessageBoxResult) From {MessageBoxResult.Retry, MessageBoxResult.Cancel}
			Me._request.DefaultResult = MessageBoxResult.Retry
			Me._request.EscapeResult = MessageBoxResult.Cancel
			Return Me
		End Function

		Friend Function WithDeleteCancel() As MessageBoxRequestBuilder
			Me._request.Buttons = MessageBoxPresets.DeleteCancel()
			' The delete button reports OK, and DefaultResult is OK, so the primary action is the
			' destructive one.
			Me._request.ButtonResults = New List(Of MessageBoxResult) From {MessageBoxResult.OK, MessageBoxResult.Cancel}
			Me._request.DefaultResult = MessageBoxResult.OK
			Me._request.EscapeResult = MessageBoxResult.Cancel
			Return Me
		End Function

		Friend Function Build() As MessageBoxRequest
			NormalizeRequest(Me._request)
			Return Me._request
		End Function

		Private Shared Sub NormalizeRequest(ByVal request As MessageBoxRequest)
			If request Is Nothing Then Return

			request.Title = If(request.Title, String.Empty)
			request.Message = If(request.Message, String.Empty)
			request.Detail = If(request.Detail, String.Empty)

			If request.Buttons Is Nothing OrElse request.Buttons.Count = 0 Then request.Buttons = MessageBoxPresets.OK()
			' Example: three buttons with two results fails the count check, so all three results
			' are rebuilt from the buttons.
			If request.ButtonResults Is Nothing OrElse request.ButtonResults.Count <> request.Buttons.Count Then request.ButtonResults = ResolveDefaultResultsForButtons(request.Buttons)
			' Example: results {None, Cancel} make Cancel the default; if every result is None, OK
			' is used.
			If request.DefaultResult = MessageBoxResult.None Then request.DefaultResult = ResolveFirstNonNoneResult(request.ButtonResults, MessageBoxResult.OK)
			If request.EscapeResult = MessageBoxResult.None Then request.EscapeResult = MessageBoxResult.Close

			If request.CompanyIcon Is Nothing Then request.CompanyIcon = New MessageBoxCompanyIconSpec()
			request.CheckBoxText = If(request.CheckBoxText, String.Empty)
			' The checked state is dropped when no checkbox is shown, so a hidden box never
			' reports checked.
			If Not request.ShowCheckBox Then request.CheckBoxChecked = False
		End Sub

		Private Shared Function ResolveDefaultResultsForButtons(ByVal buttons As IReadOnlyList(Of DRAVOLIOButtonSpec)) As IReadOnlyList(Of MessageBoxResult)
			Dim results As New List(Of MessageBoxResult)()
			' Null or empty input yields a single OK result, matching the OK preset that
			' normalization substitutes.
			If buttons Is Nothing OrElse buttons.Count = 0 Then
				results.Add(MessageBoxResult.OK)
				Return results
			End If

			For index As Integer = 0 To buttons.Count - 1
				' Each result comes from the resolver with no first argument, the button spec and
				' its position, so identical specs at different indices can resolve differently.
				results.Add(MessageBoxResultResolver.Resolve(Nothing, buttons(index), index))
			Next

			Return results
		End Function

		Private Shared Function ResolveFirstNonNoneResult(ByVal results As IReadOnlyList(Of MessageBoxResult), ByVal fallback As MessageBoxResult) As MessageBoxResult
			If results IsNot Nothing Then
				For Each result As MessageBoxResult In results
					If result <> MessageBoxResult.None Then Return result
				Next
			End If

			' Reached for null input or when every entry is None.
			Return fallback
		End Function

	End Class

End Namespace
