Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text

Namespace JalriRex.Architecture


Friend NotInheritable Class DRAVOLIOCapabilityReport
    ''' <summary>
    ''' A private constructor keeps the class from being instantiated, so callers use only the
    ''' shared function.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Resolves every component again on each call and returns one multi-line string, with the
    ''' heading first and the count line last.
    ''' </summary>
    Friend Shared Function BuildReport() As String
        Dim sb As New StringBuilder()
        sb.AppendLine("DRAVOLIO Capability Report")
        sb.AppendLine("=====================")
        sb.AppendLine()

        Dim resolved As IReadOnlyList(Of DRAVOLIOComponentCapabilities) = DRAVOLIOCapabilityResolver.ResolveAll()
        Dim index As Integer = 0

        ' Numbering starts at 1. After the loop, index equals the number of components, so an
        ' empty list prints "Total components: 0".
        For Each item As DRAVOLIOComponentCapabilities In resolved
            index += 1
            ' Components appear in the order ResolveAll returns them, each shown as its number and
            ' full type name.
            sb.AppendLine(index.ToString() & ". " & item.ComponentType.FullName)
            sb.AppendLine("   Capabilities: " & item.Capabilities.ToString())
            sb.AppendLine()
        Next

        sb.AppendLine("Total components: " & index.ToString())
        Return sb.ToString()
    End Function
End Class


End Namespace
