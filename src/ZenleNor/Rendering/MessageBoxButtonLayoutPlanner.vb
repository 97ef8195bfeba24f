' Wraps a sequence of button widths into rows that fit an available width, and reports the widest
' resulting row, so a layout can place buttons in order.
Namespace ZenleNor.Rendering
Friend NotInheritable Class MessageBoxButtonLayoutPlanner

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Uses greedy left-to-right wrapping, and the result lists button indexes per row. For
    ''' example, widths 100, 100, 100 with an available width of 250 and a gap of 10 give rows [0,1]
    ''' (width 210) and [2], because adding the third button would need 210+110=320. A null or empty
    ''' input returns no rows.
    ''' </summary>
    Friend Shared Function ArrangeRowsByWidths(
    buttonWidths As IReadOnlyList(Of Single),
    availableWidth As Single,
    columnGap As Single
) As List(Of List(Of Integer))

        Dim rows As New List(Of List(Of Integer))()

        If buttonWidths Is Nothing OrElse buttonWidths.Count = 0 Then
            Return rows
        End If

        Dim currentRow As New List(Of Integer)()
        Dim currentRowWidth As Single = 0.0F

        For i = 0 To buttonWidths.Count - 1
            Dim buttonWidth = buttonWidths(i)
            Dim projectedWidth = buttonWidth

            If currentRow.Count > 0 Then
                projectedWidth += columnGap
            End If

            ' The check requires a non-empty row, so a button wider than the available width still
            ' gets placed, alone on its own row, instead of being lost.
            If currentRow.Count > 0 AndAlso currentRowWidth + projectedWidth > availableWidth Then
                rows.Add(currentRow)
                currentRow = New List(Of Integer)()
                currentRowWidth = 0.0F
            End If

            ' A gap is counted only between buttons, never before the first one in a row.
            If currentRow.Count > 0 Then
                currentRowWidth += columnGap
            End If

            currentRow.Add(i)
            currentRowWidth += buttonWidth
        Next

        If currentRow.Count > 0 Then
            rows.Add(currentRow)
        End If

        Return rows
    End Function

    ''' <summary>
    ''' Each row's width is the sum of its button widths plus one gap between neighbours. For
    ''' example, [0,1] with widths 100 and 100 and a gap of 10 gives 210. Null inputs or no rows
    ''' give 0, and a null row counts as width 0.
    ''' </summary>
    Friend Shared Function ComputeMaxRowWidth(
    buttonWidths As IReadOnlyList(Of Single),
    rows As IReadOnlyList(Of List(Of Integer)),
    columnGap As Single
) As Single

        If buttonWidths Is Nothing OrElse rows Is Nothing OrElse rows.Count = 0 Then
            Return 0.0F
        End If

        Dim maxWidth As Single = 0.0F

        For Each row In rows
            Dim rowWidth As Single = 0.0F

            If row IsNot Nothing Then
                For i = 0 To row.Count - 1
                    rowWidth += buttonWidths(row(i))
                Next

                rowWidth += Math.Max(0, row.Count - 1) * columnGap
            End If

            If rowWidth > maxWidth Then
                maxWidth = rowWidth
            End If
        Next

        Return maxWidth
    End Function
End Class
End Namespace
