' Splits a sequence of button widths into rows that fit an available width, and measures the
' widest resulting row. ArrangeRowsByWidths returns lists of indices into the width list.
' ComputeMaxRowWidth sums those indices back against a width list, so both calls must get the same
' widths and the same gap. Both functions are shared and the class cannot be instantiated.
Option Strict On

Namespace JalriRex.Rendering

    Friend NotInheritable Class MessageBoxButtonLayoutPlanner

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Greedy wrap in index order: a button joins the current row if the row width plus one gap
        ''' plus its own width stays within availableWidth; otherwise it starts a new row. Example:
        ''' widths 80, 100, 60 with gap 10 and available 200 give rows [0, 1], because 80 + 10 + 100
        ''' = 190, and [2], because 190 + 10 + 60 = 260 exceeds 200.
        ''' </summary>
        Public Shared Function ArrangeRowsByWidths(buttonWidths As System.Collections.Generic.IReadOnlyList(Of Single),
                                                   availableWidth As Single,
                                                   columnGap As Single) As System.Collections.Generic.List(Of System.Collections.Generic.List(Of Integer))

            Dim rows As New System.Collections.Generic.List(Of System.Collections.Generic.List(Of Integer))()
            If buttonWidths Is Nothing OrElse buttonWidths.Count = 0 Then Return rows

            Dim currentRow As New System.Collections.Generic.List(Of Integer)()
            Dim currentWidth As Single = 0.0F

            For i As Integer = 0 To buttonWidths.Count - 1
                Dim w As Single = buttonWidths(i)
                Dim requiredWidth As Single = w
                If currentRow.Count > 0 Then requiredWidth += columnGap

                ' A non-empty row breaks only when it goes strictly over the limit, so an exact
                ' fit stays. The first button of a row never moves, so a button wider than
                ' availableWidth still gets a row of its own.
                If currentRow.Count > 0 AndAlso currentWidth + requiredWidth > availableWidth Then
                    rows.Add(currentRow)
                    currentRow = New System.Collections.Generic.List(Of Integer)()
                    currentWidth = 0.0F
                End If

                If currentRow.Count > 0 Then currentWidth += columnGap
                currentRow.Add(i)
                currentWidth += w
            Next

            ' The last open row is added here; null or empty input returns an empty list.
            If currentRow.Count > 0 Then rows.Add(currentRow)
            Return rows
        End Function

        Public Shared Function ComputeMaxRowWidth(buttonWidths As System.Collections.Generic.IReadOnlyList(Of Single),
                                                  rows As System.Collections.Generic.IReadOnlyList(Of System.Collections.Generic.List(Of Integer)),
                                                  columnGap As Single) As Single

            ' Null widths, null rows or no rows give 0.
            If buttonWidths Is Nothing OrElse rows Is Nothing OrElse rows.Count = 0 Then Return 0.0F

            Dim maxRowWidth As Single = 0.0F
            For Each row In rows
                Dim rowWidth As Single = 0.0F
                If row IsNot Nothing Then
                    ' Every index in a row must be valid for buttonWidths, or the lookup throws.
                    For itemIndex As Integer = 0 To row.Count - 1
                        rowWidth += buttonWidths(row(itemIndex))
                    Next
                    ' Gaps count only between buttons, so a row of n buttons adds n - 1 gaps, and
                    ' a null or empty row counts as 0. For the rows in the example above this
                    ' returns 190.
                    rowWidth += System.Math.Max(0, row.Count - 1) * columnGap
                End If
                If rowWidth > maxRowWidth Then maxRowWidth = rowWidth
            Next

            Return maxRowWidth
        End Function

    End Class

End Namespace
