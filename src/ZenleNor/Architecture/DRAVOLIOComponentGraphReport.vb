' Renders a DRAVOLIOComponentGraph as plain text: a fixed header, then every effective relation
' numbered from 1 followed by its total. Separate External Relations and Broken Relations sections
' follow, and each appears only when its list is non-empty.
Option Strict On
Option Explicit On

#Region "Imports"

Imports System.Text

#End Region

Namespace ZenleNor.Architecture

'''<summary>
'''Builds readable reports for the DRAVOLIO architecture component graph.
'''</summary>
Friend NotInheritable Class DRAVOLIOComponentGraphReport

    Private Sub New()
    End Sub

    Friend Shared Function BuildReport(graph As DRAVOLIOComponentGraph) As String
        Dim builder As New StringBuilder()
        builder.AppendLine("DRAVOLIO Component Graph Report")
        builder.AppendLine("==========================")
        builder.AppendLine()
        ' A Nothing graph still yields the header, followed by a single explanatory line instead
        ' of sections.
        If graph Is Nothing Then
            builder.AppendLine("Graph is null.")
            Return builder.ToString()
        End If
        ' The counter doubles as the total, so the total line reads 0 when there are no relations
        ' rather than being omitted.
        Dim relationIndex As Integer = 0
        For Each relation As DRAVOLIOComponentRelation In graph.Relations
            relationIndex += 1
            ' Each entry is the relation's ToString line, then its description indented three
            ' spaces if not blank, then a blank separator line; the second relation prints as "2.
            ' A --[K]--> B".
            builder.AppendLine(relationIndex.ToString() & ". " & relation.ToString())
            If Not String.IsNullOrWhiteSpace(relation.Description) Then
                builder.AppendLine("   " & relation.Description)
            End If
            builder.AppendLine()
        Next
        builder.AppendLine("Total relations: " & relationIndex.ToString())
        If graph.ExternalRelations.Count > 0 Then
            builder.AppendLine()
            builder.AppendLine("External Relations")
            builder.AppendLine("------------------")
            ' Numbering restarts at 1 in each section, so entry numbers are not unique across the
            ' report.
            Dim externalRelationIndex As Integer = 0
            For Each relation As DRAVOLIOExternalComponentRelation In graph.ExternalRelations
                externalRelationIndex += 1
                builder.AppendLine(externalRelationIndex.ToString() & ". " & relation.ToString())
                If Not String.IsNullOrWhiteSpace(relation.Description) Then
                    builder.AppendLine("   " & relation.Description)
                End If
                builder.AppendLine()
            Next
            builder.AppendLine("Total external relations: " & externalRelationIndex.ToString())
        End If
        If graph.MissingEndpointRelations.Count > 0 Then
            builder.AppendLine()
            builder.AppendLine("Broken Relations")
            builder.AppendLine("----------------")
            Dim brokenRelationIndex As Integer = 0
            ' Broken relations reuse DRAVOLIOComponentRelation.ToString, so a Nothing endpoint
            ' prints as <null> while the description carries the defect prefix added by the
            ' builder.
            For Each relation As DRAVOLIOComponentRelation In graph.MissingEndpointRelations
                brokenRelationIndex += 1
                builder.AppendLine(brokenRelationIndex.ToString() & ". " & relation.ToString())
                If Not String.IsNullOrWhiteSpace(relation.Description) Then
                    builder.AppendLine("   " & relation.Description)
                End If
                builder.AppendLine()
            Next
            builder.AppendLine("Total broken relations: " & brokenRelationIndex.ToString())
        End If
        Return builder.ToString()
    End Function

End Class

End Namespace
