' Lets code assemble a MessageBoxRequest through chained calls, each of which changes one private
' request and returns the same builder. The named presets set the buttons, their results, the
' default result and the escape result together. WithButtons instead derives results from the
' button text through MessageBoxResultResolver and leaves default and escape untouched. Build runs
' a normalization pass that replaces null texts, an empty button list, a result list of the wrong
' length and None default or escape values, then returns the instance the builder holds. Call
' order matters, because a later button call overwrites the results set by an earlier one.
Option Strict Off
Option Explicit On

Imports JalriRex.Theming

Namespace JalriRex.Components
''' <summary>
''' Fluent internal builder for MessageBoxRequest.
''' Gives in-project callers a cleaner construction path than configuring
''' the request record by hand.
''' </summary>
Friend NotInheritable Class MessageBoxRequestBuilder

    ''' <summary>
    ''' This single request receives every With call; it is created once in the constructor and
    ''' never replaced.
    ''' </summary>
    Private ReadOnly _request As MessageBoxRequest

    ''' <summary>
    ''' The kind is applied after the MessageBoxRequest constructor has set its defaults, so only
    ''' Kind differs from a plain new request.
    ''' </summary>
    Private Sub New(kind As MessageBoxKind)
        _request = New MessageBoxRequest() With {
            .Kind = kind
        }
    End Sub

    Public Shared Function Create(Optional kind As MessageBoxKind = MessageBoxKind.Information) As MessageBoxRequestBuilder
        Return New MessageBoxRequestBuilder(kind)
    End Function

    Public Function WithTitle(value As String) As MessageBoxRequestBuilder
        ' A null title becomes an empty string here, not the request's default "Message".
        _request.Title = If(value, String.Empty)
        Return Me
    End Function

    Public Function WithMessage(value As String) As MessageBoxRequestBuilder
        _request.Message = If(value, String.Empty)
        Return Me
    End Function

    Public Function WithDetail(value As String) As MessageBoxRequestBuilder
        _request.Detail = If(value, String.Empty)
        Return Me
    End Function

    Public Function WithKind(value As MessageBoxKind) As MessageBoxRequestBuilder
        _request.Kind = value
        Return Me
    End Function

    Public Function WithButtons(buttons As IReadOnlyList(Of DRAVOLIOButtonSpec)) As MessageBoxRequestBuilder
        _request.Buttons = buttons
        ' Results come from the text alone, with no request, so {"Save", "Discard"} with neither
        ' button marked default gives {OK, None}, and a null list gives {OK}.
        _request.ButtonResults = ResolveDefaultResultsForButtons(buttons)
        Return Me
    End Function

    ''' <summary>
    ''' The length is not checked here; Build discards this list if its count differs from Buttons.
    ''' </summary>
    Public Function WithButtonResults(results As IReadOnlyList(Of MessageBoxResult)) As MessageBoxRequestBuilder
        _request.ButtonResults = results
        Return Me
    End Function

    ''' <summary>
    ''' Both lists are stored as given, and a count mismatch is still caught in Build, which then
    ''' replaces these results with ones derived from the text.
    ''' </summary>
    Public Function WithButtonsAndResults(buttons As IReadOnlyList(Of DRAVOLIOButtonSpec),
                                          results As IReadOnlyList(Of MessageBoxResult)) As MessageBoxRequestBuilder
        _request.Buttons = buttons
        _request.ButtonResults = results
        Return Me
    End Function

    Public Function WithDefaultResult(value As MessageBoxResult) As MessageBoxRequestBuilder
        _request.DefaultResult = value
        Return Me
    End Function

    Public Function WithEscapeResult(value As MessageBoxResult) As MessageBoxRequestBuilder
        _request.EscapeResult = value
        Return Me
    End Function

    Public Function WithCloseButton(enabled As Boolean) As MessageBoxRequestBuilder
        _request.AllowCloseButton = enabled
        Return Me
    End Function

    Public Function WithBackdropDismiss(enabled As Boolean) As MessageBoxRequestBuilder
        _request.AllowBackdropDismiss = enabled
        Return Me
    End Function

    ''' <summary>
    ''' Nothing leaves the request with no override, and Build does not change this value.
    ''' </summary>
    Public Function WithMetrics(metrics As MessageBoxMetrics) As MessageBoxRequestBuilder
        _request.MetricsOverride = metrics
        Return Me
    End Function

    ''' <summary>
    ''' Each icon method recreates the spec if it is Nothing and then sets all three fields, so
    ''' nothing from an earlier icon call survives.
    ''' </summary>
    Public Function WithCompanyIconNone() As MessageBoxRequestBuilder
        If _request.CompanyIcon Is Nothing Then
            _request.CompanyIcon = New MessageBoxCompanyIconSpec()
        End If

        _request.CompanyIcon.Mode = MessageBoxCompanyIconMode.None
        _request.CompanyIcon.Image = Nothing
        _request.CompanyIcon.FallbackText = String.Empty
        Return Me
    End Function

    ''' <summary>
    ''' ReserveSpace makes RequiresLayoutReservation True while HasVisual stays False, so the space
    ''' is held with nothing drawn.
    ''' </summary>
    Public Function WithReservedCompanyIcon() As MessageBoxRequestBuilder
        If _request.CompanyIcon Is Nothing Then
            _request.CompanyIcon = New MessageBoxCompanyIconSpec()
        End If

        _request.CompanyIcon.Mode = MessageBoxCompanyIconMode.ReserveSpace
        _request.CompanyIcon.Image = Nothing
        _request.CompanyIcon.FallbackText = String.Empty
        Return Me
    End Function

    ''' <summary>
    ''' The mode becomes ShowFallback even for blank text, and in that case space is reserved but
    ''' HasVisual is False.
    ''' </summary>
    Public Function WithCompanyIconFallback(text As String) As MessageBoxRequestBuilder
        If _request.CompanyIcon Is Nothing Then
            _request.CompanyIcon = New MessageBoxCompanyIconSpec()
        End If

        _request.CompanyIcon.Mode = MessageBoxCompanyIconMode.ShowFallback
        _request.CompanyIcon.FallbackText = If(text, String.Empty)
        _request.CompanyIcon.Image = Nothing
        Return Me
    End Function

    Public Function WithCompanyIconImage(image As SkiaSharp.SKImage) As MessageBoxRequestBuilder
        If _request.CompanyIcon Is Nothing Then
            _request.CompanyIcon = New MessageBoxCompanyIconSpec()
        End If

        ' A null image turns into None rather than ShowImage, so no space is reserved for a
        ' missing image.
        If image Is Nothing Then
            _request.CompanyIcon.Mode = MessageBoxCompanyIconMode.None
        Else
            _request.CompanyIcon.Mode = MessageBoxCompanyIconMode.ShowImage
        End If

        _request.CompanyIcon.Image = image
        _request.CompanyIcon.FallbackText = String.Empty
        Return Me
    End Function

    ''' <summary>
    ''' The box is shown even when the text is null, which is stored as an empty label.
    ''' </summary>
    Public Function WithCheckBox(text As String, Optional isChecked As Boolean = False) As MessageBoxRequestBuilder
        _request.ShowCheckBox = True
        _request.CheckBoxText = If(text, String.Empty)
        _request.CheckBoxChecked = isChecked
        Return Me
    End Function

    Public Function WithoutCheckBox() As MessageBoxRequestBuilder
        _request.ShowCheckBox = False
        _request.CheckBoxText = String.Empty
        _request.CheckBoxChecked = False
        Return Me
    End Function

    ''' <summary>
    ''' Unlike the request default of Close, Escape here reports OK, which is the only result a
    ''' one-button dialog can give.
    ''' </summary>
    Public Function WithButtonsOK() As MessageBoxRequestBuilder
        _request.Buttons = MessageBoxPresets.OK()
        _request.ButtonResults = New List(Of MessageBoxResult) From {MessageBoxResult.OK}
        _request.DefaultResult = MessageBoxResult.OK
        _request.EscapeResult = MessageBoxResult.OK
        Return Me
    End Function

    Public Function WithButtonsOKCancel() As MessageBoxRequestBuilder
        _request.Buttons = MessageBoxPresets.OKCancel()
        _request.ButtonResults = New List(Of MessageBoxResult) From {MessageBoxResult.OK, MessageBoxResult.Cancel}
        _request.DefaultResult = MessageBoxResult.OK
        _request.EscapeResult = MessageBoxResult.Cancel
        Return Me
    End Function

    Public Function WithButtonsYesNo() As MessageBoxRequestBuilder
        _request.Buttons = MessageBoxPresets.YesNo()
        _request.ButtonResults = New List(Of MessageBoxResult) From {MessageBoxResult.Yes, MessageBoxResult.No}
        _request.DefaultResult = MessageBoxResult.Yes
        _request.EscapeResult = MessageBoxResult.No
        Return Me
    End Function

    Public Function WithButtonsYesNoCancel() As MessageBoxRequestBuilder
        _request.Buttons = MessageBoxPresets.YesNoCancel()
        _request.ButtonResults = New List(Of MessageBoxResult) From {MessageBoxResult.Yes, MessageBoxResult.No, MessageBoxResult.Cancel}
        _request.DefaultResult = MessageBoxResult.Yes
        _request.EscapeResult = MessageBoxResult.Cancel
        Return Me
    End Function

    Public Function WithRetryCancel() As MessageBoxRequestBuilder
        _request.Buttons = MessageBoxPresets.RetryCancel()
        _request.ButtonResults = New List(Of MessageBoxResult) From {MessageBoxResult.Retry, MessageBoxResult.Cancel}
        _request.DefaultResult = MessageBoxResult.Retry
        _request.EscapeResult = MessageBoxResult.Cancel
        Return Me
    End Function

    Public Function WithDeleteCancel() As MessageBoxRequestBuilder
        _request.Buttons = MessageBoxPresets.DeleteCancel()
        ' The Delete button reports OK, so callers test for OK to detect a confirmed delete.
        _request.ButtonResults = New List(Of MessageBoxResult) From {MessageBoxResult.OK, MessageBoxResult.Cancel}
        _request.DefaultResult = MessageBoxResult.OK
        _request.EscapeResult = MessageBoxResult.Cancel
        Return Me
    End Function

    ''' <summary>
    ''' This returns the builder's own instance, not a copy, and normalization runs again on every
    ''' call.
    ''' </summary>
    Public Function Build() As MessageBoxRequest
        NormalizeRequest(_request)
        Return _request
    End Function

    Private Shared Sub NormalizeRequest(request As MessageBoxRequest)
        If request Is Nothing Then
            Return
        End If

        request.Title = If(request.Title, String.Empty)
        request.Message = If(request.Message, String.Empty)
        request.Detail = If(request.Detail, String.Empty)

        ' A missing or empty list becomes one OK button, and the count check below then rebuilds
        ' the results to match it.
        If request.Buttons Is Nothing OrElse request.Buttons.Count = 0 Then
            request.Buttons = MessageBoxPresets.OK()
        End If

        ' The check runs after the replacement above, so the results always end with one entry per
        ' button; for example, two buttons with one result get both results derived again from the
        ' text.
        If request.ButtonResults Is Nothing OrElse
           request.ButtonResults.Count <> request.Buttons.Count Then
            request.ButtonResults = ResolveDefaultResultsForButtons(request.Buttons)
        End If

        ' A None default takes the first non-None result, so {None, Cancel} gives Cancel and an
        ' all-None list gives OK.
        If request.DefaultResult = MessageBoxResult.None Then
            request.DefaultResult = ResolveFirstNonNoneResult(request.ButtonResults, MessageBoxResult.OK)
        End If

        ' A None escape becomes Close, the same value the request constructor starts with.
        If request.EscapeResult = MessageBoxResult.None Then
            request.EscapeResult = MessageBoxResult.Close
        End If

        If request.CompanyIcon Is Nothing Then
            request.CompanyIcon = New MessageBoxCompanyIconSpec()
        End If

        ' ── CheckBox normalization ────────────────────────────────────────
        request.CheckBoxText = If(request.CheckBoxText, String.Empty)
        ' A hidden checkbox is never reported as checked, even if CheckBoxChecked was set without
        ' ShowCheckBox.
        If Not request.ShowCheckBox Then
            request.CheckBoxChecked = False
        End If
    End Sub

    ''' <summary>
    ''' Passing Nothing as the request makes the resolver skip per-request results and decide from
    ''' text and index. An empty input yields {OK}, which pairs with the OK button that Build
    ''' substitutes.
    ''' </summary>
    Private Shared Function ResolveDefaultResultsForButtons(buttons As IReadOnlyList(Of DRAVOLIOButtonSpec)) As IReadOnlyList(Of MessageBoxResult)
        Dim results As New List(Of MessageBoxResult)

        If buttons Is Nothing OrElse buttons.Count = 0 Then
            results.Add(MessageBoxResult.OK)
            Return results
        End If

        For buttonIndex As Integer = 0 To buttons.Count - 1
            results.Add(MessageBoxResultResolver.Resolve(Nothing,
                                                         buttons(buttonIndex),
                                                         buttonIndex))
        Next

        Return results
    End Function

    ''' <summary>
    ''' Entries are scanned in button order, and the fallback is used when the list is Nothing,
    ''' empty or all None.
    ''' </summary>
    Private Shared Function ResolveFirstNonNoneResult(results As IReadOnlyList(Of MessageBoxResult),
                                                      fallback As MessageBoxResult) As MessageBoxResult
        If results IsNot Nothing Then
            For Each item In results
                If item <> MessageBoxResult.None Then
                    Return item
                End If
            Next
        End If

        Return fallback
    End Function

End Class
End Namespace
