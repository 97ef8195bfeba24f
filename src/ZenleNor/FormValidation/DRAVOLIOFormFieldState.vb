' Tracks one form field by reading its value through a binding target. The value seen at
' construction, or at the last MarkClean, is kept as the baseline for dirtiness, and each Validate
' runs an ordered list of rules over the value it reads. Validate rebuilds the message list from
' scratch, so Messages, Status and LastFailure describe only the latest pass. The session creates
' these states, calls Validate on each during its own validation, and calls MarkClean after a
' successful submit.
Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Linq
Imports ZenleNor.DataBinding

Namespace ZenleNor.FormValidation

    Friend NotInheritable Class DRAVOLIOFormFieldState

        Private ReadOnly _target As DRAVOLIOViewModelBindingTarget
        Private ReadOnly _rules As List(Of DRAVOLIOFormValidationRule)
        Private ReadOnly _messages As List(Of DRAVOLIOFormValidationMessage)

        ''' <summary>
        ''' Baseline for IsDirty. It is set from the first successful read in the constructor and
        ''' replaced by the current value in MarkClean.
        ''' </summary>
        Private _initialValue As Object
        Private _currentValue As Object
        Private _lastStatus As DRAVOLIOFormValidationStatus
        Private _lastFailure As String

        Friend Sub New(fieldKey As String,
                       sourcePath As String,
                       label As String,
                       kind As DRAVOLIOFormFieldKind,
                       target As DRAVOLIOViewModelBindingTarget,
                       required As Boolean)

            _rules = New List(Of DRAVOLIOFormValidationRule)()
            _messages = New List(Of DRAVOLIOFormValidationMessage)()
            _target = target

            Me.FieldKey = Normalize(fieldKey)
            Me.SourcePath = Normalize(sourcePath)
            Me.Label = Normalize(label)
            Me.Kind = kind

            ' The required rule is added before any other, so when it fails its message becomes
            ' LastFailure ahead of rules added later.
            If required Then
                AddRule(DRAVOLIOFormValidationRule.Required("This field is required."))
            End If

            ' Reads once so a newly built field starts clean; if the read fails, both values stay
            ' Nothing.
            CaptureInitialValue()

        End Sub

        Friend ReadOnly Property FieldKey As String
        Friend ReadOnly Property SourcePath As String
        Friend ReadOnly Property Label As String
        Friend ReadOnly Property Kind As DRAVOLIOFormFieldKind

        Friend ReadOnly Property IsRequired As Boolean
            Get
                ' Being required is derived from the rule list, so a Required rule added later
                ' through AddRule also makes the field required.
                Return _rules.Any(Function(rule) rule.Kind = DRAVOLIOFormValidationRuleKind.Required)
            End Get
        End Property

        Friend ReadOnly Property RuleCount As Integer
            Get
                Return _rules.Count
            End Get
        End Property

        Friend ReadOnly Property MessageCount As Integer
            Get
                Return _messages.Count
            End Get
        End Property

        Friend ReadOnly Property CurrentValue As Object
            Get
                Return _currentValue
            End Get
        End Property

        Friend ReadOnly Property InitialValue As Object
            Get
                Return _initialValue
            End Get
        End Property

        Friend ReadOnly Property Status As DRAVOLIOFormValidationStatus
            Get
                Return _lastStatus
            End Get
        End Property

        Friend ReadOnly Property LastFailure As String
            Get
                Return _lastFailure
            End Get
        End Property

        Friend ReadOnly Property Messages As IReadOnlyList(Of DRAVOLIOFormValidationMessage)
            Get
                ' Returns a copied snapshot, so a caller keeps the messages of the pass it saw
                ' even after the next Validate clears the list.
                Return New ReadOnlyCollection(Of DRAVOLIOFormValidationMessage)(_messages.ToArray())
            End Get
        End Property

        Friend ReadOnly Property IsDirty As Boolean
            Get
                Return Not ValuesEqual(_initialValue, _currentValue)
            End Get
        End Property

        Friend ReadOnly Property IsValid As Boolean
            Get
                ' Ready counts as valid, so a field that has not been validated yet does not fail
                ' the summary's per-field check.
                Return _lastStatus = DRAVOLIOFormValidationStatus.Valid OrElse
                       _lastStatus = DRAVOLIOFormValidationStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' Returns the same instance so calls can be chained; a null rule is ignored rather than
        ''' stored.
        ''' </summary>
        Friend Function AddRule(rule As DRAVOLIOFormValidationRule) As DRAVOLIOFormFieldState

            If rule IsNot Nothing Then
                _rules.Add(rule)
            End If

            Return Me

        End Function

        Friend Sub MarkClean()
            ' Uses the value captured by the last Validate, not a fresh read, so a change made
            ' after that pass still shows as dirty on the next Validate.
            _initialValue = _currentValue
        End Sub

        Friend Function Validate() As Boolean

            _messages.Clear()

            ' The first two checks report setup problems with Custom as the rule kind, and they
            ' leave the current value untouched.
            If Me.FieldKey.Length = 0 Then
                _lastStatus = DRAVOLIOFormValidationStatus.MissingField
                _lastFailure = "A form field key is required."
                _messages.Add(New DRAVOLIOFormValidationMessage(
                    Me.FieldKey,
                    Me.Label,
                    _lastFailure,
                    DRAVOLIOFormValidationRuleKind.Custom,
                    _lastStatus))
                Return False
            End If

            If _target Is Nothing OrElse _target.CanRead = False Then
                _lastStatus = DRAVOLIOFormValidationStatus.MissingFieldReader
                _lastFailure = "A form field target reader is required."
                _messages.Add(New DRAVOLIOFormValidationMessage(
                    Me.FieldKey,
                    Me.Label,
                    _lastFailure,
                    DRAVOLIOFormValidationRuleKind.Custom,
                    _lastStatus))
                Return False
            End If

            Dim value As Object = Nothing
            Dim failure = String.Empty

            ' A failed read clears the current value, so IsDirty then compares the baseline
            ' against Nothing. LastFailure keeps the reader's raw text, which may be empty, while
            ' the message falls back to a default.
            If _target.TryRead(value, failure) = False Then
                _currentValue = Nothing
                _lastStatus = DRAVOLIOFormValidationStatus.MissingFieldReader
                _lastFailure = failure
                _messages.Add(New DRAVOLIOFormValidationMessage(
                    Me.FieldKey,
                    Me.Label,
                    If(String.IsNullOrWhiteSpace(failure), "Unable to read field value.", failure),
                    DRAVOLIOFormValidationRuleKind.Custom,
                    _lastStatus))
                Return False
            End If

            _currentValue = value

            ' Every rule runs even after one fails, so a single pass can yield several messages
            ' for the same field.
            For Each rule In _rules
                If rule Is Nothing Then
                    Continue For
                End If

                If rule.Validate(value) = False Then
                    _messages.Add(New DRAVOLIOFormValidationMessage(
                        Me.FieldKey,
                        Me.Label,
                        rule.Message,
                        rule.Kind,
                        DRAVOLIOFormValidationStatus.Invalid))
                End If
            Next

            If _messages.Count > 0 Then
                _lastStatus = DRAVOLIOFormValidationStatus.Invalid
                _lastFailure = _messages(0).Message
                Return False
            End If

            _lastStatus = DRAVOLIOFormValidationStatus.Valid
            _lastFailure = String.Empty
            Return True

        End Function

        Private Sub CaptureInitialValue()

            _currentValue = Nothing
            _initialValue = Nothing
            _lastStatus = DRAVOLIOFormValidationStatus.Ready
            _lastFailure = String.Empty

            If _target Is Nothing OrElse _target.CanRead = False Then
                Exit Sub
            End If

            Dim value As Object = Nothing
            Dim failure = String.Empty

            If _target.TryRead(value, failure) Then
                _currentValue = value
                _initialValue = value
            End If

        End Sub

        ''' <summary>
        ''' Equal references, including both Nothing, are equal. Otherwise values are compared as
        ''' invariant-culture strings, so the Integer 5 and the String "5" match, while Nothing and
        ''' an empty string do not.
        ''' </summary>
        Private Shared Function ValuesEqual(left As Object, right As Object) As Boolean

            If Object.ReferenceEquals(left, right) Then
                Return True
            End If

            If left Is Nothing OrElse right Is Nothing Then
                Return False
            End If

            Return String.Equals(
                Convert.ToString(left, CultureInfo.InvariantCulture),
                Convert.ToString(right, CultureInfo.InvariantCulture),
                StringComparison.Ordinal)

        End Function

        ''' <summary>
        ''' Trims the value and maps Nothing to an empty string, so an unset key reaches Validate
        ''' with length 0 and produces MissingField.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class

End Namespace
