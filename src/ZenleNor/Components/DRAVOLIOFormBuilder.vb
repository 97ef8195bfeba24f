' Collects form field definitions through chainable calls and hands them to a DRAVOLIODataForm.
' Each Add helper funnels into AddField. AddField builds an immutable FieldDraft whose constructor
' runs every value through DRAVOLIOFormBuilderFieldPolicy, so stored drafts are already trimmed
' and length-capped, and their state and required flags agree. The builder owns the only mutable
' list. ApplyTo passes the builder itself to the form's SetFields, and Snapshot returns a copy of
' the list so later Add or Clear calls do not change what was read. The count properties are
' recomputed from the list on every read.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports ZenleNor.Localization
Imports SkiaSharp

Namespace ZenleNor.Components
    ''' <summary>
    ''' Fluent form-field composer that is applied to a DRAVOLIODataForm.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOFormBuilder
        ''' <summary>
        ''' Drafts in insertion order; never more than 80 entries, because AddField stops adding at
        ''' that count.
        ''' </summary>
        Private ReadOnly _fields As List(Of FieldDraft)

        Public Sub New()
            _fields = New List(Of FieldDraft)()
        End Sub

        Public ReadOnly Property FieldCount As Integer
            Get
                Return _fields.Count
            End Get
        End Property

        ''' <summary>
        ''' Counts drafts whose Required flag is set. This includes drafts added with a Required
        ''' state and a False required argument, since FieldDraft folds the state into the flag.
        ''' </summary>
        Friend ReadOnly Property RequiredFieldCount As Integer
            Get
                Dim total As Integer = 0
                For Each field As FieldDraft In _fields
                    If field.Required Then total += 1
                Next
                Return total
            End Get
        End Property

        ''' <summary>
        ''' Counts only drafts in Warning or Error state; Normal and Required drafts are not
        ''' counted.
        ''' </summary>
        Friend ReadOnly Property IssueFieldCount As Integer
            Get
                Dim total As Integer = 0
                For Each field As FieldDraft In _fields
                    If DRAVOLIOFormBuilderFieldPolicy.IsIssueState(field.State) Then total += 1
                Next
                Return total
            End Get
        End Property

        ''' <summary>
        ''' Every Add helper comes through here. Once 80 drafts exist, further calls are silently
        ''' ignored but still return Me, so a chain keeps working while the extra fields are
        ''' dropped.
        ''' </summary>
        Public Function AddField(label As String,
                                 valueText As String,
                                 Optional kind As DRAVOLIODataFormFieldKind = DRAVOLIODataFormFieldKind.Text,
                                 Optional state As DRAVOLIODataFormFieldState = DRAVOLIODataFormFieldState.Normal,
                                 Optional helperText As String = "",
                                 Optional required As Boolean = False) As DRAVOLIOFormBuilder
            If _fields.Count >= 80 Then Return Me

            _fields.Add(New FieldDraft(label, valueText, kind, state, helperText, required))
            Return Me
        End Function

        ''' <summary>
        ''' A required text field is stored in Required state, otherwise Normal; e.g.
        ''' AddText("Name", "", True) gives Kind Text, State Required, Required True and an empty
        ''' value.
        ''' </summary>
        Public Function AddText(label As String,
                                valueText As String,
                                Optional required As Boolean = False,
                                Optional helperText As String = "") As DRAVOLIOFormBuilder
            Return AddField(label, valueText,
                            DRAVOLIODataFormFieldKind.Text,
                            If(required, DRAVOLIODataFormFieldState.Required, DRAVOLIODataFormFieldState.Normal),
                            helperText,
                            required)
        End Function

        Public Function AddSelection(label As String,
                                     valueText As String,
                                     Optional helperText As String = "") As DRAVOLIOFormBuilder
            ' The named argument skips state and required, so selection, toggle, date and tags
            ' fields start in Normal state and not required.
            Return AddField(label, valueText, DRAVOLIODataFormFieldKind.Selection, helperText:=helperText)
        End Function

        Public Function AddToggle(label As String,
                                  checked As Boolean,
                                  Optional helperText As String = "") As DRAVOLIOFormBuilder
            ' Checked becomes "On" and unchecked "Off"; the toggle value is stored as text like
            ' every other field.
            Dim valueText = DRAVOLIOFormBuilderFieldPolicy.FormatToggleValue(checked)
            Return AddField(label, valueText, DRAVOLIODataFormFieldKind.Toggle, helperText:=helperText)
        End Function

        Public Function AddDate(label As String,
                                valueText As String,
                                Optional helperText As String = "") As DRAVOLIOFormBuilder
            Return AddField(label, valueText, DRAVOLIODataFormFieldKind.Date, helperText:=helperText)
        End Function

        Public Function AddTags(label As String,
                                valueText As String,
                                Optional helperText As String = "") As DRAVOLIOFormBuilder
            Return AddField(label, valueText, DRAVOLIODataFormFieldKind.Tags, helperText:=helperText)
        End Function

        ''' <summary>
        ''' Empties the list so the builder can be reused, which also makes the 80-field cap start
        ''' again from zero.
        ''' </summary>
        Public Function Clear() As DRAVOLIOFormBuilder
            _fields.Clear()
            Return Me
        End Function

        ''' <summary>
        ''' A null form is rejected before delegating; the result is whatever SetFields returns.
        ''' </summary>
        Public Function ApplyTo(form As DRAVOLIODataForm) As DRAVOLIODataForm
            If form Is Nothing Then Throw New ArgumentNullException(NameOf(form))
            Return form.SetFields(Me)
        End Function

        ''' <summary>
        ''' The list is new but the drafts are shared, which is sound because FieldDraft exposes
        ''' only read-only properties.
        ''' </summary>
        Friend Function Snapshot() As List(Of FieldDraft)
            Return New List(Of FieldDraft)(_fields)
        End Function

        ''' <summary>
        ''' Applies a 160-character cap, the same figure as the policy's value limit, and uses the
        ''' caller's fallback when the trimmed text is empty.
        ''' </summary>
        Friend Shared Function NormalizeText(value As String, fallback As String) As String
            Return DRAVOLIOFormBuilderFieldPolicy.NormalizeText(value, fallback, 160)
        End Function

        Friend NotInheritable Class FieldDraft
            ''' <summary>
            ''' Kind is normalized first because value normalization receives it. State is
            ''' normalized with the raw required flag, and Required is then recomputed from that
            ''' state. E.g. state Normal with required True yields State Required; state Error with
            ''' required True keeps Error with Required True; state Required with required False
            ''' still yields Required True.
            ''' </summary>
            Friend Sub New(label As String, valueText As String, kind As DRAVOLIODataFormFieldKind, state As DRAVOLIODataFormFieldState, helperText As String, required As Boolean)
                Dim normalizedKind = DRAVOLIOFormBuilderFieldPolicy.NormalizeKind(kind)
                Dim normalizedState = DRAVOLIOFormBuilderFieldPolicy.NormalizeState(state, required)
                Me.Label = DRAVOLIOFormBuilderFieldPolicy.NormalizeLabel(label)
                Me.ValueText = DRAVOLIOFormBuilderFieldPolicy.NormalizeValueText(valueText, normalizedKind)
                Me.Kind = normalizedKind
                Me.State = normalizedState
                Me.HelperText = DRAVOLIOFormBuilderFieldPolicy.NormalizeHelperText(helperText)
                Me.Required = DRAVOLIOFormBuilderFieldPolicy.NormalizeRequired(required, normalizedState)
            End Sub

            Friend ReadOnly Property Label As String
            Friend ReadOnly Property ValueText As String
            Friend ReadOnly Property Kind As DRAVOLIODataFormFieldKind
            Friend ReadOnly Property State As DRAVOLIODataFormFieldState
            Friend ReadOnly Property HelperText As String
            Friend ReadOnly Property Required As Boolean
        End Class
    End Class
End Namespace
