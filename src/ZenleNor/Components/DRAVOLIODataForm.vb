' Declares the data form control on the shared control base and its two layout interfaces. It also
' holds the component contract, resolved once per type, and the read-only field record whose
' constructor runs every value through the form builder field policy. The other partial part
' consumes both.
Imports System
Imports System.ComponentModel
Imports System.Windows.Forms
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Localization
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp

Namespace ZenleNor.Components

    ''' <summary>
    ''' Data form component that displays application-owned fields without taking ownership of storage,
    ''' validation, or user data.
    ''' </summary>
    Public NotInheritable Class DRAVOLIODataForm
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements Layout.IMASIntrinsicSizeContract

        ''' <summary>
        ''' Shared by all instances and checked at the start of every Render.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIODataForm))

        ''' <summary>
        ''' Values are normalized once at construction and never change afterwards, so drawing and
        ''' summaries read the stored values directly.
        ''' </summary>
        Private NotInheritable Class FieldEntry

            Friend Sub New(
                label As String,
                valueText As String,
                kind As DRAVOLIODataFormFieldKind,
                state As DRAVOLIODataFormFieldState,
                helperText As String,
                required As Boolean)

                Dim normalizedKind = DRAVOLIOFormBuilderFieldPolicy.NormalizeKind(kind)
                ' Kind and state are normalized first because the value text depends on the
                ' normalized kind and the required flag depends on the normalized state.
                Dim normalizedState = DRAVOLIOFormBuilderFieldPolicy.NormalizeState(state, required)

                _Label = DRAVOLIOFormBuilderFieldPolicy.NormalizeLabel(label)
                _ValueText = DRAVOLIOFormBuilderFieldPolicy.NormalizeValueText(valueText, normalizedKind)
                _Kind = normalizedKind
                _State = normalizedState
                _HelperText = DRAVOLIOFormBuilderFieldPolicy.NormalizeHelperText(helperText)
                _Required = DRAVOLIOFormBuilderFieldPolicy.NormalizeRequired(required, normalizedState)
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
