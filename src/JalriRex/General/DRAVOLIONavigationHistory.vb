' Keeps browser-style back and forward history of items of type T in two stacks. RecordNavigation
' pushes the item being left and empties the forward stack, while TryMoveBack and TryMoveForward
' move the current item onto the opposite stack and pop the target from their own. A predicate
' decides which values count as empty, and empty values are never pushed onto either stack.
Namespace JalriRex.General
    Public NotInheritable Class DRAVOLIONavigationHistory(Of T)

        Private ReadOnly _backStack As New Stack(Of T)()
        Private ReadOnly _forwardStack As New Stack(Of T)()
        ''' <summary>
        ''' Emptiness test used by every push and result check; when the constructor gets no
        ''' predicate it falls back to a null check.
        ''' </summary>
        Private ReadOnly _isEmpty As Func(Of T, Boolean)

        Public Sub New(Optional isEmpty As Func(Of T, Boolean) = Nothing)
            _isEmpty = If(isEmpty, Function(value As T) value Is Nothing)
        End Sub

        Public Sub Clear()
            _backStack.Clear()
            _forwardStack.Clear()
        End Sub

        Public ReadOnly Property CanGoBack As Boolean
            Get
                Return _backStack.Count > 0
            End Get
        End Property

        Public ReadOnly Property CanGoForward As Boolean
            Get
                Return _forwardStack.Count > 0
            End Get
        End Property

        Public Sub RecordNavigation(previousItem As T)
            If IsEmptyValue(previousItem) Then
                Return
            End If

            _backStack.Push(previousItem)
            ' A fresh navigation starts a new branch, so anything that could have been reached by
            ' going forward is discarded.
            _forwardStack.Clear()
        End Sub

        Public Function TryMoveBack(currentItem As T, ByRef target As T) As Boolean
            ' The out value is reset to the default of T so callers see it cleared on every path
            ' that returns False.
            target = Nothing

            If _backStack.Count <= 0 Then
                Return False
            End If

            If Not IsEmptyValue(currentItem) Then
                ' The item being left becomes the next forward step, unless it is empty, so no
                ' blank entry is stored.
                _forwardStack.Push(currentItem)
            End If

            target = _backStack.Pop()
            ' The pop has already happened, so a False result here still leaves both stacks
            ' changed.
            Return Not IsEmptyValue(target)
        End Function

        Public Function TryMoveForward(currentItem As T, ByRef target As T) As Boolean
            target = Nothing

            If _forwardStack.Count <= 0 Then
                Return False
            End If

            If Not IsEmptyValue(currentItem) Then
                _backStack.Push(currentItem)
            End If

            target = _forwardStack.Pop()
            Return Not IsEmptyValue(target)
        End Function

        Private Function IsEmptyValue(value As T) As Boolean
            Try
                Return _isEmpty(value)
            Catch
                Return True
            End Try
        End Function

    End Class
End Namespace
