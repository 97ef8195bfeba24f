' Turns one row and column pair into an immutable description of how a cell should look, so
' renderers can read its text, emptiness, read-only, modified and boolean flags without going back
' to the data. Resolve is the entry point: it reads the raw value through the row, classifies it
' with IsEmptyCellValue, picks a type code with ResolveValueTypeCode and, only for non-empty
' Boolean-typed values, parses it with TryResolveBoolean. Empty builds the placeholder state that
' Resolve returns for missing inputs and that callers can also request directly.
Option Strict On
Option Explicit On

Namespace ZenleNor.Components

    ''' <summary>
    ''' Describes a reusable presentation state for a DataGrid cell.
    ''' This state is intentionally independent from drawing or editor controls,
    ''' so DataGrid, DataList and future grid renderers can consume the same visual contract.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridCellVisualState
        ''' <summary>
        ''' Private so every instance comes from Resolve or Empty; a null display text is stored as
        ''' an empty string, so DisplayText never returns Nothing.
        ''' </summary>
        Private Sub New(displayText As String,
                        isEmpty As Boolean,
                        isReadOnly As Boolean,
                        isModified As Boolean,
                        isBoolean As Boolean,
                        booleanValue As Boolean,
                        valueTypeCode As TypeCode)
            Me._displayText = If(displayText, String.Empty)
            Me._isEmpty = isEmpty
            Me._isReadOnly = isReadOnly
            Me._isModified = isModified
            Me._isBoolean = isBoolean
            Me._booleanValue = booleanValue
            Me._valueTypeCode = valueTypeCode
        End Sub

        ''' <summary>
        ''' Each field is assigned once in the constructor and only read afterwards, so an instance
        ''' cannot change after it is built.
        ''' </summary>
        Private ReadOnly _displayText As String
        Private ReadOnly _isEmpty As Boolean
        Private ReadOnly _isReadOnly As Boolean
        Private ReadOnly _isModified As Boolean
        Private ReadOnly _isBoolean As Boolean
        Private ReadOnly _booleanValue As Boolean
        Private ReadOnly _valueTypeCode As TypeCode

        Friend ReadOnly Property DisplayText As String
            Get
                Return _displayText
            End Get
        End Property

        Friend ReadOnly Property IsEmpty As Boolean
            Get
                Return _isEmpty
            End Get
        End Property

        Friend ReadOnly Property IsReadOnly As Boolean
            Get
                Return _isReadOnly
            End Get
        End Property

        Friend ReadOnly Property IsModified As Boolean
            Get
                Return _isModified
            End Get
        End Property

        Friend ReadOnly Property IsBoolean As Boolean
            Get
                Return _isBoolean
            End Get
        End Property

        Friend ReadOnly Property BooleanValue As Boolean
            Get
                Return _booleanValue
            End Get
        End Property

        Friend ReadOnly Property ValueTypeCode As TypeCode
            Get
                Return _valueTypeCode
            End Get
        End Property

        ''' <summary>
        ''' The checks run in order: no column gives a writable empty state, no row gives an empty
        ''' state that keeps the column's read-only flag, and otherwise the value is read and
        ''' classified.
        ''' </summary>
        Friend Shared Function Resolve(row As DRAVOLIODataGridRow,
                                       column As DRAVOLIODataGridColumn) As DRAVOLIODataGridCellVisualState
            If column Is Nothing Then
                Return Empty(isReadOnly:=False)
            End If

            ' A null row still respects the column's read-only setting, so a read-only column
            ' looks read-only even without data.
            If row Is Nothing Then
                Return Empty(column.IsReadOnly)
            End If

            Dim rawValue = row.GetValue(column.Key)
            Dim isEmpty = IsEmptyCellValue(rawValue)
            ' A column that declares a type code overrides the runtime type, so a Boolean column
            ' holding the string "Yes" is still treated as Boolean.
            Dim valueTypeCode = ResolveValueTypeCode(column, rawValue)
            Dim booleanValue = False
            ' Short-circuiting means parsing only runs for non-empty Boolean-typed values; when
            ' parsing fails, isBoolean is False and booleanValue keeps its False default, so
            ' renderers fall back to the text.
            Dim isBoolean = Not isEmpty AndAlso valueTypeCode = TypeCode.Boolean AndAlso
                            TryResolveBoolean(rawValue, booleanValue)
            ' Empty values show the same dash placeholder as Empty, while other values take the
            ' row's own formatting for the column.
            Dim displayText = If(isEmpty, "—", row.GetText(column))
            Dim isModified = row.IsCellModified(column.Key)

            Return New DRAVOLIODataGridCellVisualState(
                displayText,
                isEmpty,
                column.IsReadOnly,
                isModified,
                isBoolean,
                booleanValue,
                valueTypeCode)
        End Function

        ''' <summary>
        ''' Uses the TypeCode.Empty type code and clears every flag except read-only, which is
        ''' passed in.
        ''' </summary>
        Friend Shared Function Empty(isReadOnly As Boolean) As DRAVOLIODataGridCellVisualState
            Return New DRAVOLIODataGridCellVisualState(
                "—",
                isEmpty:=True,
                isReadOnly:=isReadOnly,
                isModified:=False,
                isBoolean:=False,
                booleanValue:=False,
                valueTypeCode:=TypeCode.Empty)
        End Function

        ''' <summary>
        ''' Only null, DBNull or a zero-length string count as empty; a string of spaces or a zero
        ''' number is not empty.
        ''' </summary>
        Private Shared Function IsEmptyCellValue(value As Object) As Boolean
            If value Is Nothing OrElse Convert.IsDBNull(value) Then
                Return True
            End If

            Dim text = TryCast(value, String)
            Return text IsNot Nothing AndAlso text.Length = 0
        End Function

        ''' <summary>
        ''' Example: a column with TypeCode.Empty and a raw Integer 5 gives TypeCode.Int32; with a
        ''' null or DBNull value it gives TypeCode.Empty.
        ''' </summary>
        Private Shared Function ResolveValueTypeCode(column As DRAVOLIODataGridColumn,
                                                     value As Object) As TypeCode
            If column IsNot Nothing AndAlso column.ValueTypeCode <> TypeCode.Empty Then
                Return column.ValueTypeCode
            End If

            If value Is Nothing OrElse Convert.IsDBNull(value) Then
                Return TypeCode.Empty
            End If

            Return Type.GetTypeCode(value.GetType())
        End Function

        ''' <summary>
        ''' Returns whether a boolean could be read and puts it in result; result is left untouched
        ''' when False is returned.
        ''' </summary>
        Private Shared Function TryResolveBoolean(value As Object, ByRef result As Boolean) As Boolean
            If value Is Nothing OrElse Convert.IsDBNull(value) Then
                Return False
            End If

            If TypeOf value Is Boolean Then
                result = CBool(value)
                Return True
            End If

            ' Non-boolean values such as the integer 1 are turned into text first, so they go
            ' through the same word table as strings.
            Dim text = Convert.ToString(value, Globalization.CultureInfo.CurrentCulture)
            If String.IsNullOrWhiteSpace(text) Then
                Return False
            End If

            ' Trimming and lower-casing make " YES " and "Yes" match the same case.
            Select Case text.Trim().ToLowerInvariant()
                Case "1", "true", "yes", "ja"
                    result = True
                    Return True

                Case "0", "false", "no", "nein"
                    result = False
                    Return True

                Case Else
                    ' Any other text is left to the standard parser, which accepts "True" or
                    ' "False" in any case and fails for words such as "maybe".
                    Return Boolean.TryParse(text, result)
            End Select
        End Function

    End Class

End Namespace
