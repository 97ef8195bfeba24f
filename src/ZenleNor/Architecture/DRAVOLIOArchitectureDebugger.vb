' Builds plain-text diagnostic reports of the component architecture, either for every registered
' component or for a single type. DumpAll first lists any issues from the architecture validator
' and then walks the component registry. DumpComponent instead looks the type up through the
' runtime. Both hand each descriptor to AppendDescriptor, which prints its roles and then runs the
' guard's Try-style validation, so a broken component shows as FAILED instead of throwing out of
' the report.
Imports System.Text

Namespace ZenleNor.Architecture
    Friend NotInheritable Class DRAVOLIOArchitectureDebugger

        Private Sub New()
            ' static utility
        End Sub

        ''' <summary>
        ''' Returns the full report in this order: the header, the optional validation issues, then
        ''' one block per registry entry in the order the registry enumerates them.
        ''' </summary>
        Friend Shared Function DumpAll() As String
            Dim sb As New StringBuilder()

            sb.AppendLine("DRAVOLIO Architecture Runtime Report")
            sb.AppendLine("================================")
            sb.AppendLine()

            ' The issues section is written only when validation returns a result with at least
            ' one issue. A Nothing result or an empty list leaves the whole section out, so an
            ' absent section means no reported issues.
            Dim validation = DRAVOLIOArchitectureValidator.Validate()
            If validation IsNot Nothing AndAlso validation.Issues.Count > 0 Then
                sb.AppendLine("Validation Issues")
                sb.AppendLine("-----------------")

                For Each issue In validation.Issues
                    ' Null entries in the issue list are skipped silently rather than printed.
                    If issue Is Nothing Then Continue For
                    sb.AppendLine(issue.ToString())
                Next

                sb.AppendLine()
            End If

            sb.AppendLine("Registered Components")
            sb.AppendLine("---------------------")

            For Each descriptor In DRAVOLIOComponentRegistry.Components
                ' A null registry entry is printed as a placeholder line so it stays visible in
                ' the report, but it gets no role block.
                If descriptor Is Nothing Then
                    sb.AppendLine("<null descriptor>")
                    Continue For
                End If

                AppendDescriptor(sb, descriptor)
            Next

            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Reports on a single type. A null type throws, while a type the runtime does not know
        ''' yields a short report with a not-registered line rather than an exception.
        ''' </summary>
        Friend Shared Function DumpComponent(componentType As Type) As String
            If componentType Is Nothing Then Throw New ArgumentNullException(NameOf(componentType))

            Dim sb As New StringBuilder()

            sb.AppendLine("DRAVOLIO Architecture Component Report")
            sb.AppendLine("=================================")
            sb.AppendLine()

            Dim descriptor As DRAVOLIOComponentDescriptor = Nothing
            If Not DRAVOLIOArchitectureRuntime.TryGetDescriptor(componentType, descriptor) Then
                sb.AppendLine("Component is not registered: " & componentType.FullName)
                Return sb.ToString()
            End If

            AppendDescriptor(sb, descriptor)
            Return sb.ToString()
        End Function

        Private Shared Sub AppendDescriptor(sb As StringBuilder, descriptor As DRAVOLIOComponentDescriptor)
            ' A descriptor with no component type still prints its roles under a <null> heading.
            ' The guard check below is then skipped and it reports FAILED with <unknown> as the
            ' error.
            Dim componentName = If(descriptor.ComponentType Is Nothing, "<null>", descriptor.ComponentType.FullName)

            sb.AppendLine(componentName)
            sb.AppendLine("  Category:          " & descriptor.Category.ToString())
            sb.AppendLine("  ControlKind:       " & If(descriptor.ControlKind.HasValue, descriptor.ControlKind.Value.ToString(), "<none>"))
            sb.AppendLine("  SurfaceFamily:     " & descriptor.SurfaceFamily.ToString())
            sb.AppendLine("  MaterialRole:      " & descriptor.MaterialRole.ToString())
            sb.AppendLine("  InteractionRole:   " & descriptor.InteractionRole.ToString())
            sb.AppendLine("  ShadowRole:        " & descriptor.ShadowRole.ToString())
            sb.AppendLine("  RadiusRole:        " & descriptor.RadiusRole.ToString())
            sb.AppendLine("  TypographyRole:    " & descriptor.TypographyRole.ToString())
            sb.AppendLine("  ThemeSurfaceRole:  " & descriptor.ThemeSurfaceRole.ToString())
            sb.AppendLine("  ThemeColorRole:    " & descriptor.ThemeColorRole.ToString())
            sb.AppendLine("  ThemeStateRole:    " & descriptor.ThemeStateRole.ToString())
            sb.AppendLine("  OverlayRole:       " & descriptor.OverlayRole.ToString())
            sb.AppendLine("  InputRole:         " & descriptor.InputRole.ToString())
            sb.AppendLine("  FocusRole:         " & descriptor.FocusRole.ToString())

            Dim resolved As DRAVOLIOResolvedComponentContract = Nothing
            Dim err As String = Nothing

            ' The guard re-resolves the contract from the type. Any exception in lookup,
            ' resolution or cross-checking therefore becomes a FAILED status carrying that
            ' exception's message, instead of aborting the report.
            If descriptor.ComponentType IsNot Nothing AndAlso
               DRAVOLIOArchitectureGuard.TryValidateComponentType(descriptor.ComponentType, resolved, err) Then

                sb.AppendLine("  RuntimeStatus:     OK")
                sb.AppendLine("  RenderProfile:     " & If(resolved.RenderProfile Is Nothing, "<none>", resolved.RenderProfile.ToString()))
                sb.AppendLine("  Capabilities:      " & resolved.Capabilities.ToString())
                sb.AppendLine("  InteractionStates: " & resolved.InteractionStates.ToString())
            Else
                sb.AppendLine("  RuntimeStatus:     FAILED")
                sb.AppendLine("  Error:             " & If(err, "<unknown>"))
            End If

            ' A blank line separates one descriptor block from the next.
            sb.AppendLine()
        End Sub

    End Class
End Namespace
