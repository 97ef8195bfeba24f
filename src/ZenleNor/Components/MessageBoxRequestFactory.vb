' Provides ready-made MessageBoxRequest instances for common dialogs. Each one is a single fluent
' chain that starts at MessageBoxRequestBuilder.Create with a kind and ends in Build, and every
' chain enables the close button. Information, Success, Warning and Error get one OK button, the
' Question variants get Yes/No or Yes/No/Cancel, and the confirmations use fixed wording. The
' parameter order differs between groups: the first four take the message first with an optional
' title, while the Question variants take the title first.
Option Strict On
Option Explicit On

Imports ZenleNor.Theming

Namespace ZenleNor.Components

    Friend NotInheritable Class MessageBoxRequestFactory

        Private Sub New()
        End Sub

        Friend Shared Function Info(ByVal message As String,
                                    Optional ByVal title As String = "Information",
                                    Optional ByVal detail As String = "") As MessageBoxRequest
            Return MessageBoxRequestBuilder.Create(MessageBoxKind.Information).WithTitle(title).WithMessage(message).WithDetail(detail).WithButtonsOK().WithCloseButton(True).Build()
        End Function

        Friend Shared Function Success(ByVal message As String,
                                       Optional ByVal title As String = "Success",
                                       Optional ByVal detail As String = "") As MessageBoxRequest
            Return MessageBoxRequestBuilder.Create(MessageBoxKind.Success).WithTitle(title).WithMessage(message).WithDetail(detail).WithButtonsOK().WithCloseButton(True).Build()
        End Function

        Friend Shared Function Warning(ByVal message As String,
                                       Optional ByVal title As String = "Warning",
                                       Optional ByVal detail As String = "") As MessageBoxRequest
            Return MessageBoxRequestBuilder.Create(MessageBoxKind.Warning).WithTitle(title).WithMessage(message).WithDetail(detail).WithButtonsOK().WithCloseButton(True).Build()
        End Function

        Friend Shared Function [Error](ByVal message As String,
                                       Optional ByVal title As String = "Error",
                                       Optional ByVal detail As String = "") As MessageBoxRequest
            Return MessageBoxRequestBuilder.Create(MessageBoxKind.[Error]).WithTitle(title).WithMessage(message).WithDetail(detail).WithButtonsOK().WithCloseButton(True).Build()
        End Function

        ''' <summary>
        ''' Title comes before message here, unlike Info through Error. Both are strings, so
        ''' swapping the arguments compiles but shows the text in the wrong places.
        ''' </summary>
        Friend Shared Function Question(ByVal title As String,
                                        ByVal message As String,
                                        Optional ByVal detail As String = "") As MessageBoxRequest
            Return MessageBoxRequestBuilder.Create(MessageBoxKind.Question).WithTitle(title).WithMessage(message).WithDetail(detail).WithButtonsYesNo().WithCloseButton(True).Build()
        End Function

        Friend Shared Function QuestionYesNoCancel(ByVal title As String,
                                                   ByVal message As String,
                                                   Optional ByVal detail As String = "") As MessageBoxRequest
            Return MessageBoxRequestBuilder.Create(MessageBoxKind.Question).WithTitle(title).WithMessage(message).WithDetail(detail).WithButtonsYesNoCancel().WithCloseButton(True).Build()
        End Function

        Friend Shared Function ConfirmDelete(ByVal itemName As String) As MessageBoxRequest
            ' A null or whitespace-only name becomes "this item", and any other name is trimmed.
            ' For example, "  Report " gives "Are you sure you want to delete Report?", and "   "
            ' gives "...delete this item?".
            Dim normalizedItemName As String = (If(itemName, String.Empty)).Trim()
            If normalizedItemName.Length = 0 Then normalizedItemName = "this item"

            Return MessageBoxRequestBuilder.Create(MessageBoxKind.Delete).WithTitle("Delete item").WithMessage($"Are you sure you want to delete {normalizedItemName}?").WithDetail("This action cannot be undone.").WithDeleteCancel().WithCloseButton(True).Build()
        End Function

        ''' <summary>
        ''' Uses the Warning kind with Yes/No/Cancel. Which answer means discard and which means
        ''' keep is left to the caller.
        ''' </summary>
        Friend Shared Function ConfirmDiscardChanges() As MessageBoxRequest
            Return MessageBoxRequestBuilder.Create(MessageBoxKind.Warning).WithTitle("Discard changes").WithMessage("You have unsaved changes.").WithDetail("If you continue, your changes will be lost.").WithButtonsYesNoCancel().WithCloseButton(True).Build()
        End Function

        Friend Shared Function ConfirmCreateMissingIconsLibrary() As MessageBoxRequest
            ' The Accept and Cancel buttons are paired by index with explicit OK and Cancel
            ' results, so the resolver returns those results from ButtonResults without reading
            ' the labels. The two lists must keep the same length and order. The default result OK
            ' and the escape result Cancel match the two buttons.
            Return MessageBoxRequestBuilder.Create(MessageBoxKind.Warning).WithTitle("Icons library not found").WithMessage("The icons library file was not found.").WithDetail("The application can create it now, but this may take some time. Choose Accept to continue or Cancel to close the application.").WithButtonsAndResults(New List(Of DRAVOLIOButtonSpec)(New DRAVOLIOButtonSpec() {New DRAVOLIOButtonSpec("Accept", DRAVOLIOButtonPersonality.Tal, DRAVOLIOButtonIntent.Primary, True, False, True), New DRAVOLIOButtonSpec("Cancel", DRAVOLIOButtonPersonality.Tal, DRAVOLIOButtonIntent.Subtle, False, False, True)}), New List(Of MessageBoxResult)(New MessageBoxResult() {MessageBoxResult.OK, MessageBoxResult.Cancel})).WithDefaultResult(MessageBoxResult.OK).WithEscapeResult(MessageBoxResult.Cancel).WithCloseButton(True).Build()
        End Function

    End Class

End Namespace
