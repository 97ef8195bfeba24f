' Builds two plain-text reports, one cataloguing every component descriptor in the registry with
' all of its role fields and one listing the issues found by the architecture validator. Each
' report writes into its own StringBuilder and returns the finished string. No state is kept
' between calls, so each call reads the registry again or runs validation again.
Imports System.Text

Namespace ZenleNor.Architecture
    Friend NotInheritable Class DRAVOLIOArchitectureCatalogReport

        Private Sub New()
        End Sub

        Friend Shared Function BuildReport() As String
            Dim sb As New StringBuilder()

            AppendCatalogReport(sb)

            Return sb.ToString()
        End Function

        Private Shared Sub AppendCatalogReport(sb As StringBuilder)
            sb.AppendLine("DRAVOLIO Architecture Catalog Report")
            sb.AppendLine("================================")
            sb.AppendLine()

            ' The counter goes up for every enumerated entry, null entries included, so it gives
            ' both the numbering and the total. For example, three entries with the second null
            ' print "2. <null descriptor>" and end with "Total components: 3".
            Dim index = 0

            For Each descriptor In DRAVOLIOComponentRegistry.Components
                index += 1

                ' A null entry gets a placeholder line instead of being skipped, so the numbers
                ' still match registry positions.
                If descriptor Is Nothing Then
                    sb.AppendLine(index.ToString() & ". <null descriptor>")
                    sb.AppendLine()
                    Continue For
                End If

                ' A descriptor without a component type prints "<null>" instead of failing on
                ' FullName.
                Dim componentTypeName =
                If(descriptor.ComponentType Is Nothing,
                   "<null>",
                   descriptor.ComponentType.FullName)

                sb.AppendLine(index.ToString() & ". " & componentTypeName)
                sb.AppendLine("   Category:          " & descriptor.Category.ToString())
                sb.AppendLine("   ControlKind:       " & If(descriptor.ControlKind.HasValue, descriptor.ControlKind.Value.ToString(), "<none>"))
                sb.AppendLine("   SurfaceFamily:     " & descriptor.SurfaceFamily.ToString())
                sb.AppendLine("   MaterialRole:      " & descriptor.MaterialRole.ToString())
                sb.AppendLine("   InteractionRole:   " & descriptor.InteractionRole.ToString())
                sb.AppendLine("   ShadowRole:        " & descriptor.ShadowRole.ToString())
                sb.AppendLine("   RadiusRole:        " & descriptor.RadiusRole.ToString())
                sb.AppendLine("   TypographyRole:    " & descriptor.TypographyRole.ToString())
                sb.AppendLine("   ThemeSurfaceRole:  " & descriptor.ThemeSurfaceRole.ToString())
                sb.AppendLine("   ThemeColorRole:    " & descriptor.ThemeColorRole.ToString())
                sb.AppendLine("   ThemeStateRole:    " & descriptor.ThemeStateRole.ToString())
                sb.AppendLine("   OverlayRole:       " & descriptor.OverlayRole.ToString())
                sb.AppendLine("   FloatRole:         " & descriptor.FloatRole.ToString())
                sb.AppendLine("   InputRole:         " & descriptor.InputRole.ToString())
                sb.AppendLine("   FocusRole:         " & descriptor.FocusRole.ToString())
                sb.AppendLine()
            Next

            sb.AppendLine("Total components: " & index.ToString())
        End Sub

        Friend Shared Function BuildValidationReport() As String
            Dim result = DRAVOLIOArchitectureValidator.Validate()
            Dim sb As New StringBuilder()

            sb.AppendLine("DRAVOLIO Architecture Validation Report")
            sb.AppendLine("==================================")
            sb.AppendLine()

            ' With no issues the method returns early, so that report has no total or HasErrors
            ' line.
            If result.Issues.Count = 0 Then
                sb.AppendLine("No validation issues detected.")
                Return sb.ToString()
            End If

            Dim index = 0

            For Each issue In result.Issues
                index += 1
                ' Each issue is printed through its own ToString, numbered from 1 in the order the
                ' validation result holds them.
                sb.AppendLine(index.ToString() & ". " & issue.ToString())
            Next

            sb.AppendLine()
            sb.AppendLine("Total issues: " & result.Issues.Count.ToString())
            ' HasErrors is read from the validation result and is not worked out from the issues
            ' listed above.
            sb.AppendLine("Has errors: " & result.HasErrors.ToString())

            Return sb.ToString()
        End Function
    End Class
End Namespace
