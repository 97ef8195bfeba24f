' Wraps a binding target as a writer delegate that takes Object and an optional reader delegate
' that returns Object. The Text, Enabled, Selection and List factories adapt typed setters and
' getters to those Object delegates, converting or checking the value on its way to the setter.
' TryWrite and TryRead invoke the delegates and turn any exception into a False result with a
' message instead of letting it propagate. A factory given a Nothing setter or getter produces a
' target whose CanWrite or CanRead is False.
Imports System.Globalization

Namespace ZenleNor.DataBinding

    Friend NotInheritable Class DRAVOLIOViewModelBindingTarget

        ''' <summary>
        ''' Nothing means the target cannot be written, and TryWrite reports that instead of
        ''' invoking it.
        ''' </summary>
        Private ReadOnly _writeValue As Action(Of Object)
        Private ReadOnly _readValue As Func(Of Object)

        Friend Sub New(kind As DRAVOLIOViewModelBindingKind,
                       targetName As String,
                       writeValue As Action(Of Object),
                       Optional readValue As Func(Of Object) = Nothing)
            Me.Kind = kind
            ' Nothing becomes an empty string, and surrounding whitespace is removed.
            Me.TargetName = If(targetName, String.Empty).Trim()
            _writeValue = writeValue
            _readValue = readValue
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIOViewModelBindingKind
        Friend ReadOnly Property TargetName As String

        Friend ReadOnly Property CanWrite As Boolean
            Get
                Return _writeValue IsNot Nothing
            End Get
        End Property

        Friend ReadOnly Property CanRead As Boolean
            Get
                Return _readValue IsNot Nothing
            End Get
        End Property

        Friend Shared Function Text(targetName As String,
                                    setText As Action(Of String),
                                    Optional getText As Func(Of String) = Nothing) As DRAVOLIOViewModelBindingTarget
            Return New DRAVOLIOViewModelBindingTarget(DRAVOLIOViewModelBindingKind.Text,
                                                 targetName,
                                                 If(setText Is Nothing, Nothing, Sub(value) setText(If(value Is Nothing, String.Empty, Convert.ToString(value, CultureInfo.InvariantCulture)))),
                                                 If(getText Is Nothing, Nothing, Function() getText()))
        End Function

        Friend Shared Function Enabled(targetName As String,
                                       setEnabled As Action(Of Boolean),
                                       Optional getEnabled As Func(Of Boolean) = Nothing) As DRAVOLIOViewModelBindingTarget
            Return New DRAVOLIOViewModelBindingTarget(DRAVOLIOViewModelBindingKind.Enabled,
                                                 targetName,
                                                 If(setEnabled Is Nothing, Nothing, Sub(value) setEnabled(ToBooleanValue(value))),
                                                 If(getEnabled Is Nothing, Nothing, Function() getEnabled()))
        End Function

        Friend Shared Function Selection(targetName As String,
                                         setSelection As Action(Of Object),
                                         Optional getSelection As Func(Of Object) = Nothing) As DRAVOLIOViewModelBindingTarget
            Return New DRAVOLIOViewModelBindingTarget(DRAVOLIOViewModelBindingKind.Selection,
                                                 targetName,
                                                 If(setSelection Is Nothing, Nothing, Sub(value) setSelection(value)),
                                                 If(getSelection Is Nothing, Nothing, Function() getSelection()))
        End Function

        Friend Shared Function List(targetName As String,
                                    setItems As Action(Of IEnumerable),
                                    Optional getItems As Func(Of IEnumerable) = Nothing) As DRAVOLIOViewModelBindingTarget
            Return New DRAVOLIOViewModelBindingTarget(DRAVOLIOViewModelBindingKind.List,
                                                 targetName,
                                                 If(setItems Is Nothing, Nothing, Sub(value)
                                                                                        ' Nothing is written as an empty array, so the
                                                                                        ' setter never receives Nothing. Any IEnumerable is
                                                                                        ' accepted, including a String, which is passed as a
                                                                                        ' sequence of characters.
                                                                                        If value Is Nothing Then
                                                                                            setItems(New Object() {})
                                                                                        ElseIf TypeOf value Is IEnumerable Then
                                                                                            setItems(CType(value, IEnumerable))
                                                                                        Else
                                                                                            ' This exception is thrown inside the writer
                                                                                            ' delegate, so TryWrite catches it and returns its
                                                                                            ' message rather than letting it escape.
                                                                                            Throw New InvalidOperationException("List binding value must implement IEnumerable.")
                                                                                        End If
                                                                                    End Sub),
                                                 If(getItems Is Nothing, Nothing, Function() getItems()))
        End Function

        ''' <summary>
        ''' Assigns failureMessage on every path, to an empty string on success. Exceptions from the
        ''' writer, including conversion errors from the factories, become False and are not
        ''' rethrown.
        ''' </summary>
        Friend Function TryWrite(value As Object, ByRef failureMessage As String) As Boolean
            If _writeValue Is Nothing Then
                failureMessage = "Target does not expose a writer."
                Return False
            End If

            Try
                _writeValue.Invoke(value)
                failureMessage = String.Empty
                Return True
            Catch ex As Exception
                failureMessage = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' On every failure path value is reset to Nothing, so callers never see a stale value
        ''' alongside a False result.
        ''' </summary>
        Friend Function TryRead(ByRef value As Object, ByRef failureMessage As String) As Boolean
            If _readValue Is Nothing Then
                failureMessage = "Target does not expose a reader."
                value = Nothing
                Return False
            End If

            Try
                value = _readValue.Invoke()
                failureMessage = String.Empty
                Return True
            Catch ex As Exception
                failureMessage = ex.Message
                value = Nothing
                Return False
            End Try
        End Function

        Private Shared Function ToBooleanValue(value As Object) As Boolean
            ' Nothing maps to False, and a Boolean is unboxed as is.
            If value Is Nothing Then Return False
            If TypeOf value Is Boolean Then Return CBool(value)
            ' Any other value goes through Convert.ToBoolean: "True" gives True and 0 gives False,
            ' while "yes" throws FormatException, which TryWrite catches.
            Return Convert.ToBoolean(value, CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
