' Renders a DRAVOLIOComponentGraph as plain text. The output starts with a header and a numbered
' list of resolved relations with their total. An External and a Broken section follow only when
' those lists have entries. Each entry is the relation's ToString line, then its indented
' description if it has one, then a blank line.
Imports System.Text

Namespace JalriRex.Architecture

    ''' <summary>
    ''' Human-readable report for the component graph.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentGraphReport

        Private Sub New()
        End Sub

        Friend Shared Function BuildReport(graph As DRAVOLIOComponentGraph) As String
            Dim sb As New StringBuilder()

            sb.AppendLine("DRAVOLIO Component Graph Report")
            sb.AppendLine("==========================")
            sb.AppendLine()

            ' A null graph returns the header plus one line instead of throwing.
            If graph Is Nothing Then
                sb.AppendLine("Graph is null.")
                Return sb.ToString()
            End If

            Dim count = 0

            ' Numbering starts at 1, so count equals Relations.Count after the loop. The total
            ' line is always printed, giving "Total relations: 0" for an empty graph.
            For Each relation In graph.Relations
                count += 1
                sb.AppendLine(count.ToString() & ". " & relation.ToString())

                ' Whitespace-only descriptions are skipped, so only the ToString line and the
                ' blank line are printed for them.
                If Not String.IsNullOrWhiteSpace(relation.Description) Then
                    sb.AppendLine("   " & relation.Description)
                End If

                sb.AppendLine()
            Next

            sb.AppendLine("Total relations: " & count.ToString())

            Dim externalCount = 0
            ' Empty external or broken lists leave out the whole section, heading and total
            ' included. A missing heading therefore means zero entries.
            If graph.ExternalRelations.Count > 0 Then
                sb.AppendLine()
                sb.AppendLine("External Relations")
                sb.AppendLine("------------------")

                For Each relation In graph.ExternalRelations
                    externalCount += 1
                    sb.AppendLine(externalCount.ToString() & ". " & relation.ToString())

                    If Not String.IsNullOrWhiteSpace(relation.Description) Then
                        sb.AppendLine("   " & relation.Description)
                    End If

                    sb.AppendLine()
                Next

                sb.AppendLine("Total external relations: " & externalCount.ToString())
            End If

            Dim brokenCount = 0
            If graph.MissingEndpointRelations.Count > 0 Then
                sb.AppendLine()
                sb.AppendLine("Broken Relations")
                sb.AppendLine("----------------")

                For Each relation In graph.MissingEndpointRelations
                    brokenCount += 1
                    sb.AppendLine(brokenCount.ToString() & ". " & relation.ToString())

                    If Not String.IsNullOrWhiteSpace(relation.Description) Then
                        sb.AppendLine("   " & relation.Description)
                    End If

                    sb.AppendLine()
                Next

                sb.AppendLine("Total broken relations: " & brokenCount.ToString())
            End If

            Return sb.ToString()
        End Function

    End Class

End Namespace
