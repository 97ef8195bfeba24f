' Captures the result of one form validation pass: the form and source names, the submit command
' id, a status, the binding push count, and copies of the field and message lists with null
' entries dropped. The field list is copied, but its entries are the session's live field state
' objects. As a result, the dirty, required and valid counts are computed from those fields each
' time they are read, not frozen at construction. ReadyForSubmit combines dirtiness, validity and
' a registered command id, and the session checks it before submitting.
Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq

Namespace ZenleNor.FormValidation

    Friend NotInheritable Class DRAVOLIOFormValidationSummary

        Private ReadOnly _fields As IReadOnlyList(Of DRAVOLIOFormFieldState)
        Private ReadOnly _messages As IReadOnlyList(Of DRAVOLIOFormValidationMessage)

        ''' <summary>
        ''' Each string argument is trimmed with null turned into empty, and null field or message
        ''' collections become empty lists, so none of these properties returns null.
        ''' </summary>
        Friend Sub New(formName As String,
                       fields As IEnumerable(Of DRAVOLIOFormFieldState),
                       messages As IEnumerable(Of DRAVOLIOFormValidationMessage),
                       submitCommandId As String,
                       status As DRAVOLIOFormValidationStatus,
                       bindingPushCount As Integer,
                       sourceName As String)

            Me.FormName = Normalize(formName)
            _fields = New ReadOnlyCollection(Of DRAVOLIOFormFieldState)(
                NormalizeFields(fields))
            _messages = New ReadOnlyCollection(Of DRAVOLIOFormValidationMessage)(
                NormalizeMessages(messages))
            Me.SubmitCommandId = Normalize(submitCommandId)
            Me.Status = status
            Me.BindingPushCount = bindingPushCount
            Me.SourceName = Normalize(sourceName)

        End Sub

        Friend ReadOnly Property FormName As String

        Friend ReadOnly Property SubmitCommandId As String

        Friend ReadOnly Property Status As DRAVOLIOFormValidationStatus

        Friend ReadOnly Property BindingPushCount As Integer

        Friend ReadOnly Property SourceName As String

        Friend ReadOnly Property Fields As IReadOnlyList(Of DRAVOLIOFormFieldState)
            Get
                Return _fields
            End Get
        End Property

        Friend ReadOnly Property Messages As IReadOnlyList(Of DRAVOLIOFormValidationMessage)
            Get
                Return _messages
            End Get
        End Property

        Friend ReadOnly Property FieldCount As Integer
            Get
                Return _fields.Count
            End Get
        End Property

        Friend ReadOnly Property RequiredFieldCount As Integer
            Get
                Return _fields.Where(Function([field]) [field].IsRequired).Count()
            End Get
        End Property

        Friend ReadOnly Property DirtyFieldCount As Integer
            Get
                Return _fields.Where(Function([field]) [field].IsDirty).Count()
            End Get
        End Property

        Friend ReadOnly Property MessageCount As Integer
            Get
                Return _messages.Count
            End Get
        End Property

        Friend ReadOnly Property HasRequiredFields As Boolean
            Get
                Return Me.RequiredFieldCount > 0
            End Get
        End Property

        ''' <summary>
        ''' The session's summaries carry Valid, Invalid or MissingCommandRegistry, so for them this
        ''' reduces to having at least one field.
        ''' </summary>
        Friend ReadOnly Property HasValidationSummary As Boolean
            Get
                Return Me.FieldCount > 0 AndAlso Me.Status <> DRAVOLIOFormValidationStatus.Ready
            End Get
        End Property

        Friend ReadOnly Property IsDirty As Boolean
            Get
                Return Me.DirtyFieldCount > 0
            End Get
        End Property

        ''' <summary>
        ''' Requires no collected messages and a valid status on every field; with no fields, the
        ''' form is never valid.
        ''' </summary>
        Friend ReadOnly Property IsValid As Boolean
            Get
                Return Me.FieldCount > 0 AndAlso
                       Me.MessageCount = 0 AndAlso
                       _fields.All(Function([field]) [field].IsValid)
            End Get
        End Property

        ''' <summary>
        ''' Example: two fields, one edited since the last MarkClean, no messages, and a command id
        ''' of "save" give True. After a successful submit marks the fields clean, IsDirty and
        ''' therefore this property turn False until a value changes again.
        ''' </summary>
        Friend ReadOnly Property ReadyForSubmit As Boolean
            Get
                Return Me.IsDirty AndAlso
                       Me.IsValid AndAlso
                       Me.SubmitCommandId.Length > 0
            End Get
        End Property

        Friend ReadOnly Property ReadyForBusinessFormFoundation As Boolean
            Get
                Return Me.HasValidationSummary AndAlso
                       Me.HasRequiredFields AndAlso
                       Me.SubmitCommandId.Length > 0 AndAlso
                       Me.SourceName.Length > 0 AndAlso
                       Me.FieldCount >= Me.RequiredFieldCount
            End Get
        End Property

        ''' <summary>
        ''' Copies into a new list so that later changes to the caller's collection do not alter
        ''' this summary's list; messages are filtered the same way below.
        ''' </summary>
        Private Shared Function NormalizeFields(values As IEnumerable(Of DRAVOLIOFormFieldState)) As List(Of DRAVOLIOFormFieldState)

            Dim result = New List(Of DRAVOLIOFormFieldState)()

            If values Is Nothing Then
                Return result
            End If

            For Each item In values
                If item IsNot Nothing Then
                    result.Add(item)
                End If
            Next

            Return result

        End Function

        Private Shared Function NormalizeMessages(values As IEnumerable(Of DRAVOLIOFormValidationMessage)) As List(Of DRAVOLIOFormValidationMessage)

            Dim result = New List(Of DRAVOLIOFormValidationMessage)()

            If values Is Nothing Then
                Return result
            End If

            For Each item In values
                If item IsNot Nothing Then
                    result.Add(item)
                End If
            Next

            Return result

        End Function

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class

End Namespace
