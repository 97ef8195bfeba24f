' Moves keyboard focus between controls together with their ancestor chains, so every parent of
' the focused control is flagged as focused too. The caller owns the focused reference and passes
' it ByRef. BuildFocusChain supplies control-to-root lists, and comparing the old and new lists
' decides which controls lose the flag and which gain it.
Namespace ZenleNor.Controls

    Friend NotInheritable Class DRAVOLIOControlsFocusService
        Private Sub New()
        End Sub

        Friend Shared Sub SetFocusedControl(ByRef focusedControl As DRAVOLIOControlBase,
                                            requestedControl As DRAVOLIOControlBase,
                                            canStayFocused As Func(Of DRAVOLIOControlBase, Boolean))
            Dim newFocus As DRAVOLIOControlBase = requestedControl
            If newFocus IsNot Nothing AndAlso (canStayFocused Is Nothing OrElse Not canStayFocused(newFocus)) Then
                newFocus = Nothing
            End If

            If ReferenceEquals(focusedControl, newFocus) Then
                Return
            End If

            ' Example: moving from A under P under R to B under P under R clears only A, then sets
            ' R, P and B in that order; ancestors shared by both chains are never cleared.
            Dim oldChain = BuildFocusChain(focusedControl)
            Dim newChain = BuildFocusChain(newFocus)

            For Each control In oldChain
                If Not newChain.Contains(control) Then
                    control.SetKeyboardFocusInternal(False)
                End If
            Next

            focusedControl = newFocus

            ' Walks from the last entry, the outermost ancestor, down to the newly focused
            ' control.
            For index = newChain.Count - 1 To 0 Step -1
                Dim control = newChain(index)
                If control Is Nothing Then Continue For
                control.SetKeyboardFocusInternal(True)
            Next
        End Sub

        Friend Shared Function BuildFocusChain(control As DRAVOLIOControlBase) As List(Of DRAVOLIOControlBase)
            Dim chain As New List(Of DRAVOLIOControlBase)()
            Dim cur = control
            Do While cur IsNot Nothing
                chain.Add(cur)
                cur = cur.ParentControlInternal
            Loop
            Return chain
        End Function
    End Class

End Namespace
