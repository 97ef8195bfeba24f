' Keeps a back-and-forward history of items of type T in two stacks. Callers record the item they
' are leaving with RecordNavigation. They then move with TryMoveBack or TryMoveForward, passing
' the item currently shown so that it lands on the opposite stack. A predicate decides which
' values count as empty, and empty values are never pushed.
Imports ZenleNor.Diagnostics

Namespace ZenleNor.General

    Friend NotInheritable Class DRAVOLIONavigationHistory(Of T)

        Private ReadOnly _backStack As New Stack(Of T)()
        Private ReadOnly _forwardStack As New Stack(Of T)()
        Private ReadOnly _isEmpty As Func(Of T, Boolean)

        Friend Sub New(Optional isEmpty As Func(Of T, Boolean) = Nothing)
            Dim empty = isEmpty
            If isEmpty Is Nothing Then
                ' Without a predicate, only Nothing counts as empty.
                empty = Function(value) value Is Nothing
            End If
            _isEmpty = empty
        End Sub

        Friend Sub Clear()
            _backStack.Clear()
            _forwardStack.Clear()
        End Sub

        Friend ReadOnly Property CanGoBack As Boolean
            Get
                Return _backStack.Count > 0
            End Get
        End Property

        Friend ReadOnly Property CanGoForward As Boolean
            Get
                Return _forwardStack.Count > 0
            End Get
        End Property

        Friend Sub RecordNavigation(previousItem As T)
            If IsEmptyValue(previousItem) Then Return

            _backStack.Push(previousItem)
            ' A new navigation makes the forward branch meaningless, so all redo entries are
            ' discarded.
            _forwardStack.Clear()
        End Sub

        ''' <summary>
        ''' Example: with back stack A,B (B on top) and current C, the target is B, the back stack
        ''' holds A and the forward stack holds C. The popped entry is consumed even when it is
        ''' empty, and then False is returned.
        ''' </summary>
        Friend Function TryMoveBack(currentItem As T, ByRef target As T) As Boolean
            target = Nothing
            If _backStack.Count <= 0 Then Return False

            If Not IsEmptyValue(currentItem) Then
                _forwardStack.Push(currentItem)
            End If

            target = _backStack.Pop()
            Return Not IsEmptyValue(target)
        End Function

        Friend Function TryMoveForward(currentItem As T, ByRef target As T) As Boolean
            target = Nothing
            If _forwardStack.Count <= 0 Then Return False

            If Not IsEmptyValue(currentItem) Then
                _backStack.Push(currentItem)
            End If

            target = _forwardStack.Pop()
            Return Not IsEmptyValue(target)
        End Function

        Private Function IsEmptyValue(value As T) As Boolean
            Try
                Return _isEmpty(value)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, "IsEmptyValue")
                ' A predicate that throws counts as reporting empty, so the value is neither
                ' stored nor reported as a usable target.
                Return True
            End Try
        End Function

    End Class

End Namespace
