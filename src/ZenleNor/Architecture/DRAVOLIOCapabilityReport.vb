' Builds a plain-text listing of the resolved capabilities of each non-null registry entry,
' numbered from 1 and followed by a total count.
Imports System.Text

Namespace ZenleNor.Architecture
Friend NotInheritable Class DRAVOLIOCapabilityReport
    Private Sub New()
    End Sub

    Friend Shared Function BuildReport() As String
        Dim sb As New StringBuilder()

        sb.AppendLine("DRAVOLIO Capability Report")
        sb.AppendLine("=====================")
        sb.AppendLine()

        Dim resolved = DRAVOLIOCapabilityResolver.ResolveAll()
        Dim index As Integer = 0

        For Each item In resolved
            ' The counter is incremented before printing, so numbering starts at 1 and the final
            ' value equals the number of entries listed. An empty registry gives "Total
            ' components: 0".
            index += 1
            sb.AppendLine($"{index}. {item.ComponentType.FullName}")
            sb.AppendLine($"   Capabilities: {item.Capabilities.ToString()}")
            sb.AppendLine()
        Next

        sb.AppendLine($"Total components: {index}")

        Return sb.ToString()
    End Function
End Class
End Namespace
