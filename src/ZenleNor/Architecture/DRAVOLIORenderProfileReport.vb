' Resolves a render profile for each registry descriptor and lists the component's short type name
' with its layers, numbered from 1 and followed by a total.
Imports System.Text

Namespace ZenleNor.Architecture
Friend NotInheritable Class DRAVOLIORenderProfileReport

    Private Sub New()
    End Sub

    Friend Shared Function BuildReport() As String
        Dim sb As New StringBuilder()

        sb.AppendLine("DRAVOLIO Render Profile Report")
        sb.AppendLine("=========================")
        sb.AppendLine()

        Dim index = 0

        For Each descriptor In DRAVOLIOComponentRegistry.Components
            index += 1

            ' Resolve throws for a null descriptor and Name needs a component type, so every
            ' registry entry must be non-null and carry a type for this report to finish.
            Dim profile = DRAVOLIORenderProfileResolver.Resolve(descriptor)

            sb.AppendLine(index.ToString() & ". " & descriptor.ComponentType.Name)
            sb.AppendLine("   Layers: " & profile.ToString())
            sb.AppendLine()
        Next

        sb.AppendLine("Total profiles: " & index.ToString())

        Return sb.ToString()
    End Function
End Class
End Namespace
