' Provides shared helpers that the property grid uses to trim text, render values as
' invariant-culture strings, and map a declared type or runtime value to a value kind for editing.
' The edit result also uses Normalize to clean its names and messages. InferKind relies on
' IsNumericType for the number case. The private constructor means the class is only used through
' its shared members.
Imports System
Imports System.Globalization

Namespace ZenleNor.PropertyGrid

    ''' <summary>
    ''' Internal text and type helpers for the DRAVOLIO PropertyGrid.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPropertyGridText

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Trims the value and falls back to the trimmed fallback when nothing is left. A Nothing
        ''' fallback yields an empty string, so the result is never Nothing.
        ''' </summary>
        Friend Shared Function Normalize(value As String, fallback As String) As String
            Dim normalized As String = If(value, String.Empty).Trim()

            If normalized.Length = 0 Then
                normalized = If(fallback, String.Empty).Trim()
            End If

            Return normalized
        End Function

        ''' <summary>
        ''' Nothing becomes an empty string. Booleans, IFormattable values such as numbers and
        ''' dates, and everything else are formatted with the invariant culture, so 1.5 gives "1.5"
        ''' whatever the user's locale is.
        ''' </summary>
        Friend Shared Function FormatValue(value As Object) As String
            If value Is Nothing Then
                Return String.Empty
            End If

            Dim booleanValue As Boolean = TypeOf value Is Boolean AndAlso CBool(value)
            If TypeOf value Is Boolean Then
                Return booleanValue.ToString(CultureInfo.InvariantCulture)
            End If

            If TypeOf value Is IFormattable Then
                Return DirectCast(value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            End If

            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Unwraps Nullable types first, so Integer? yields Number. With no declared type it falls
        ''' back to the value's runtime type, and with neither it returns Text. The checks run in
        ''' order, so a Char or any other unlisted type ends as ObjectText.
        ''' </summary>
        Friend Shared Function InferKind(valueType As Type, value As Object) As DRAVOLIOPropertyGridValueKind
            Dim type As Type = If(valueType Is Nothing, Nothing, Nullable.GetUnderlyingType(valueType))

            If type Is Nothing Then
                type = valueType
            End If

            If type Is Nothing AndAlso value IsNot Nothing Then
                type = value.GetType()
            End If

            If type Is Nothing Then
                Return DRAVOLIOPropertyGridValueKind.Text
            End If

            If type Is GetType(String) Then
                Return DRAVOLIOPropertyGridValueKind.Text
            End If

            If type Is GetType(Boolean) Then
                Return DRAVOLIOPropertyGridValueKind.BooleanValue
            End If

            If type.IsEnum Then
                Return DRAVOLIOPropertyGridValueKind.EnumValue
            End If

            If type Is GetType(DateTime) Then
                Return DRAVOLIOPropertyGridValueKind.DateTimeText
            End If

            If IsNumericType(type) Then
                Return DRAVOLIOPropertyGridValueKind.Number
            End If

            Return DRAVOLIOPropertyGridValueKind.ObjectText
        End Function

        ''' <summary>
        ''' Only the eleven built-in integral, floating-point and Decimal types count, after
        ''' Nullable is unwrapped.
        ''' </summary>
        Friend Shared Function IsNumericType(valueType As Type) As Boolean
            If valueType Is Nothing Then
                Return False
            End If

            Dim type As Type = Nullable.GetUnderlyingType(valueType)

            If type Is Nothing Then
                type = valueType
            End If

            Return type Is GetType(Byte) OrElse
                type Is GetType(SByte) OrElse
                type Is GetType(Short) OrElse
                type Is GetType(UShort) OrElse
                type Is GetType(Integer) OrElse
                type Is GetType(UInteger) OrElse
                type Is GetType(Long) OrElse
                type Is GetType(ULong) OrElse
                type Is GetType(Single) OrElse
                type Is GetType(Double) OrElse
                type Is GetType(Decimal)
        End Function

    End Class

End Namespace
