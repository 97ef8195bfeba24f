' Coordinates a form: it holds the field states, pushes bound values to the source through the
' binder, validates every field into a summary, and registers a submit command that runs through
' this class. Each public Validate pushes binding values first and then runs ValidateCore, so
' validating both writes to the source and re-reads every field. A submit proceeds only when the
' summary is ready; it then calls the supplied action, marks all fields clean and revalidates
' without pushing again. The last submit result and the last push count are kept between calls.
Imports System
Imports System.Collections.Generic
Imports ZenleNor.CommandActions
Imports ZenleNor.Controls
Imports ZenleNor.DataBinding

Namespace ZenleNor.FormValidation

    Friend NotInheritable Class DRAVOLIOFormSession

        Friend Const OfficialSystemName As String =
            "ZenleNor Form / Validation System Foundation"

        Private ReadOnly _binder As DRAVOLIOViewModelBinder
        Private ReadOnly _registry As DRAVOLIOCommandRegistry
        Private ReadOnly _fields As List(Of DRAVOLIOFormFieldState)

        Private _formName As String
        Private _sourceName As String
        Private _submitCommandId As String
        Private _lastBindingPushCount As Integer
        Private _lastSubmitResult As DRAVOLIOFormSubmitResult

        ''' <summary>
        ''' Blank names get defaults: an empty form name becomes "Form", and an empty source name
        ''' falls back to the form name.
        ''' </summary>
        Private Sub New(binder As DRAVOLIOViewModelBinder,
                        registry As DRAVOLIOCommandRegistry,
                        formName As String,
                        sourceName As String)

            _binder = binder
            _registry = registry
            _fields = New List(Of DRAVOLIOFormFieldState)()
            _formName = Normalize(formName)
            _sourceName = Normalize(sourceName)

            If _formName.Length = 0 Then
                _formName = "Form"
            End If

            If _sourceName.Length = 0 Then
                _sourceName = _formName
            End If

        End Sub

        ''' <summary>
        ''' Passes the form name as the source name as well, so both end up equal after the defaults
        ''' are applied.
        ''' </summary>
        Friend Shared Function Create(binder As DRAVOLIOViewModelBinder,
                                      registry As DRAVOLIOCommandRegistry,
                                      Optional formName As String = "") As DRAVOLIOFormSession

            Return New DRAVOLIOFormSession(binder, registry, formName, formName)

        End Function

        Friend ReadOnly Property FormName As String
            Get
                Return _formName
            End Get
        End Property

        Friend ReadOnly Property FieldCount As Integer
            Get
                Return _fields.Count
            End Get
        End Property

        Friend ReadOnly Property SubmitCommandId As String
            Get
                Return _submitCommandId
            End Get
        End Property

        Friend ReadOnly Property LastSubmitResult As DRAVOLIOFormSubmitResult
            Get
                Return _lastSubmitResult
            End Get
        End Property

        ''' <summary>
        ''' Keys are not checked for duplicates. A second field with the same key is still added and
        ''' validated, but AddRule by key only ever reaches the first one.
        ''' </summary>
        Friend Function AddField(fieldKey As String,
                                 sourcePath As String,
                                 label As String,
                                 kind As DRAVOLIOFormFieldKind,
                                 target As DRAVOLIOViewModelBindingTarget,
                                 Optional required As Boolean = False) As DRAVOLIOFormFieldState

            Dim field = New DRAVOLIOFormFieldState(
                fieldKey,
                sourcePath,
                label,
                kind,
                target,
                required)

            _fields.Add(field)
            Return field

        End Function

        Friend Function AddRequiredField(fieldKey As String,
                                         sourcePath As String,
                                         label As String,
                                         kind As DRAVOLIOFormFieldKind,
                                         target As DRAVOLIOViewModelBindingTarget) As DRAVOLIOFormFieldState

            Return AddField(fieldKey, sourcePath, label, kind, target, True)

        End Function

        Friend Function AddRule(fieldKey As String,
                                rule As DRAVOLIOFormValidationRule) As DRAVOLIOFormSession

            ' An unknown key is ignored silently, and the session is still returned for chaining.
            Dim field = FindField(fieldKey)
            If field IsNot Nothing Then
                field.AddRule(rule)
            End If

            Return Me

        End Function

        Friend Function RegisterSubmitCommand(commandId As String,
                                              text As String,
                                              submit As Action(Of DRAVOLIOFormValidationSummary),
                                              Optional category As String = "Forms",
                                              Optional description As String = "Submit form") As DRAVOLIOFormSession

            ' The id is stored even when no registry is present, so summaries report it, but
            ' TrySubmit will still return MissingCommandRegistry.
            _submitCommandId = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)

            If _registry Is Nothing OrElse _submitCommandId.Length = 0 Then
                Return Me
            End If

            ' The can-execute delegate calls CanSubmit, which revalidates the form, so each query
            ' pushes binding values and refreshes every field's messages.
            _registry.Register(
                _submitCommandId,
                text,
                Sub(context As DRAVOLIOCommandExecutionContext)
                    ' The command runs a full submit and turns any unsubmitted result, whether
                    ' blocked or failed, into an InvalidOperationException carrying the result's
                    ' message.
                    Dim result = TrySubmit(submit)
                    If Not result.Submitted Then
                        Throw New InvalidOperationException(result.Message)
                    End If
                End Sub,
                Function(context As DRAVOLIOCommandExecutionContext) CanSubmit(),
                Nothing,
                category,
                description)

            Return Me

        End Function

        Friend Function Validate() As DRAVOLIOFormValidationSummary

            ' The push runs first so that the summary's BindingPushCount describes this pass.
            PushBindingValuesToSource()
            Return ValidateCore()

        End Function

        Friend Function ValidateInto(target As Global.ZenleNor.Controls.DRAVOLIOFormValidationSummary) As DRAVOLIOFormValidationSummary

            Dim summary = Validate()

            If target IsNot Nothing Then
                ' The control summary is updated only when one is supplied; the returned summary
                ' is the same either way.
                target.ApplyFormValidationSummaryInternal(summary)
            End If

            Return summary

        End Function

        Friend Function CanSubmit() As Boolean

            ' Without a registry a submit can never succeed, so this returns False without
            ' validating.
            If _registry Is Nothing Then
                Return False
            End If

            Return Validate().ReadyForSubmit

        End Function

        Friend Function TrySubmit(submit As Action(Of DRAVOLIOFormValidationSummary)) As DRAVOLIOFormSubmitResult

            If _registry Is Nothing Then
                ' A missing registry is reported without pushing or validating, so the summary
                ' carries the previous push count and the fields keep their last statuses.
                Dim missingRegistrySummary = New DRAVOLIOFormValidationSummary(
                    _formName,
                    _fields,
                    New DRAVOLIOFormValidationMessage() {New DRAVOLIOFormValidationMessage(
                        String.Empty,
                        _formName,
                        "A CommandActionSystem registry is required for submit.",
                        DRAVOLIOFormValidationRuleKind.Custom,
                        DRAVOLIOFormValidationStatus.MissingCommandRegistry)},
                    _submitCommandId,
                    DRAVOLIOFormValidationStatus.MissingCommandRegistry,
                    _lastBindingPushCount,
                    _sourceName)

                _lastSubmitResult = New DRAVOLIOFormSubmitResult(
                    DRAVOLIOFormValidationStatus.MissingCommandRegistry,
                    missingRegistrySummary,
                    "A CommandActionSystem registry is required for submit.")

                Return _lastSubmitResult
            End If

            Dim summary = Validate()
            ' ReadyForSubmit also needs at least one dirty field and a submit command id, so an
            ' untouched or unregistered form is blocked here.
            If Not summary.ReadyForSubmit Then
                _lastSubmitResult = New DRAVOLIOFormSubmitResult(
                    DRAVOLIOFormValidationStatus.SubmissionBlocked,
                    summary,
                    "Submit is blocked until the form is dirty and valid.")
                Return _lastSubmitResult
            End If

            Try
                ' A null action still counts as a successful submit and marks the form clean.
                submit?.Invoke(summary)
                MarkClean()

                ' ValidateCore re-reads each field without pushing, so if the values did not
                ' change, the reported summary reflects the cleaned baseline and is no longer
                ' dirty.
                Dim submittedSummary = ValidateCore()
                _lastSubmitResult = New DRAVOLIOFormSubmitResult(
                    DRAVOLIOFormValidationStatus.Submitted,
                    submittedSummary,
                    String.Empty)
            Catch ex As Exception
                ' When the action throws, the fields are not marked clean, and the result carries
                ' the summary taken before the attempt together with the exception message.
                _lastSubmitResult = New DRAVOLIOFormSubmitResult(
                    DRAVOLIOFormValidationStatus.Failed,
                    summary,
                    ex.Message)
            End Try

            Return _lastSubmitResult

        End Function

        Friend Sub MarkClean()

            For Each field In _fields
                If field IsNot Nothing Then
                    field.MarkClean()
                End If
            Next

        End Sub

        Friend Function CreateSnapshot() As DRAVOLIOFormValidationSummary

            Return Validate()

        End Function

        Private Sub PushBindingValuesToSource()

            ' The count is reset first so that a missing or disposed binder reports zero pushes;
            ' any other exception from the binder propagates to the caller.
            _lastBindingPushCount = 0

            If _binder Is Nothing Then
                Exit Sub
            End If

            Try
                _lastBindingPushCount = _binder.PushTargetValuesToSource()
            Catch ex As ObjectDisposedException
                _lastBindingPushCount = 0
            End Try

        End Sub

        Private Function ValidateCore() As DRAVOLIOFormValidationSummary

            Dim allMessages = New List(Of DRAVOLIOFormValidationMessage)()
            ' A form with no fields starts as invalid, so an empty session can never be submitted.
            Dim isValid = _fields.Count > 0

            For Each field In _fields
                If field IsNot Nothing Then
                    If Not field.Validate() Then
                        isValid = False
                    End If
                    ' Messages are gathered from every field, valid or not, in field order, so the
                    ' summary lists setup messages and rule messages together.
                    allMessages.AddRange(field.Messages)
                End If
            Next

            Dim status = If(isValid,
                            DRAVOLIOFormValidationStatus.Valid,
                            DRAVOLIOFormValidationStatus.Invalid)

            Return New DRAVOLIOFormValidationSummary(
                _formName,
                _fields,
                allMessages,
                _submitCommandId,
                status,
                _lastBindingPushCount,
                _sourceName)

        End Function

        Private Function FindField(fieldKey As String) As DRAVOLIOFormFieldState

            ' Lookup trims the key and ignores case, while the field keys themselves are only
            ' trimmed.
            Dim normalized = Normalize(fieldKey)

            Return _fields.FirstOrDefault(
                Function([field]) String.Equals(
                    [field].FieldKey,
                    normalized,
                    StringComparison.OrdinalIgnoreCase))

        End Function

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class

End Namespace
