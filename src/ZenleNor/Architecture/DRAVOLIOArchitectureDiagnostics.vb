' Builds a plain-text startup report of the architecture layer and can write it to disk.
' BuildStartupReport runs the validator, then AppendValidationSection summarises and lists its
' issues. AppendComponentSection then walks the component registry, runs DiagnoseDescriptor on
' each descriptor and renders each result through AppendComponentStatus. WriteStartupReport
' resolves a directory and file name, builds the text and overwrites the file, while
' TryWriteStartupReport wraps it so that failures come back as a message instead of an exception.
' Every method of the outer class is shared and keeps no state, so each call rebuilds the report
' from scratch.
Option Strict On
Option Explicit On

Imports System
Imports System.IO
Imports System.Text

Namespace ZenleNor.Architecture

    ''' <summary>
    ''' The private constructor stops code outside the class from creating instances, so everything
    ''' is reached through shared members.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOArchitectureDiagnostics

        ''' <summary>
        ''' Serves both as the WriteStartupReport default and as the fallback when a caller passes a
        ''' blank name.
        ''' </summary>
        Private Const DefaultFileName As String = "DRAVOLIOArchitectureDiagnostics.log"
        ''' <summary>
        ''' Subfolder appended to whichever base directory ResolveDiagnosticsDirectory picks; it is
        ''' not used when the caller supplies a directory.
        ''' </summary>
        Private Const DefaultFolderName As String = "Diagnostics"

        Private Sub New()
        End Sub

        Friend Shared Function BuildStartupReport() As String

            Dim sb As New StringBuilder()
            ' Local time, not UTC, formatted below as a 24-hour yyyy-MM-dd HH:mm:ss stamp.
            Dim nowLocal As DateTime = System.DateTime.Now

            sb.AppendLine("DRAVOLIO Architecture Diagnostics")
            sb.AppendLine("Generated: " & nowLocal.ToString("yyyy-MM-dd HH:mm:ss"))
            ' The full display name of the assembly that contains this class, including its
            ' version and culture.
            sb.AppendLine("Assembly: " & GetType(DRAVOLIOArchitectureDiagnostics).Assembly.FullName)
            sb.AppendLine()

            Dim validation As DRAVOLIOArchitectureValidationResult = Nothing

            ' If the validator throws, the report stops here with only the header and the
            ' exception type and message. The component section is skipped, but WriteStartupReport
            ' still writes this shorter text to the file.
            Try
                validation = DRAVOLIOArchitectureValidator.Validate()
            Catch ex As Exception
                sb.AppendLine("Validation: [ERROR]")
                sb.AppendLine("DRAVOLIOArchitectureValidator failed before producing a result.")
                sb.AppendLine(ex.GetType().FullName & ": " & ex.Message)
                sb.AppendLine()
                Return sb.ToString()
            End Try

            ' Both sections receive the same result; the component section counts its errors and
            ' warnings again for its closing summary.
            AppendValidationSection(sb, validation)
            AppendComponentSection(sb, validation)

            Return sb.ToString()

        End Function

        ''' <summary>
        ''' Builds the whole text before touching the file system, then creates the directory, which
        ''' does nothing if it already exists, and overwrites any existing file. Exceptions from
        ''' path resolution, directory creation or writing propagate to the caller; the return value
        ''' is the combined path that was written.
        ''' </summary>
        Friend Shared Function WriteStartupReport(Optional ByVal directoryPath As String = Nothing,
                                                  Optional ByVal fileName As String = DefaultFileName) As String

            Dim resolvedDirectory As String = ResolveDiagnosticsDirectory(directoryPath)
            Dim resolvedFileName As String = ResolveDiagnosticsFileName(fileName)
            Dim fullPath As String = System.IO.Path.Combine(resolvedDirectory, resolvedFileName)
            Dim content As String = BuildStartupReport()

            System.IO.Directory.CreateDirectory(resolvedDirectory)

            ' Append is False, so each run replaces the previous report; UTF8Encoding(False)
            ' writes UTF-8 without a byte order mark.
            Using writer As New System.IO.StreamWriter(fullPath, False, New UTF8Encoding(False))
                writer.Write(content)
            End Using

            Return fullPath

        End Function

        ''' <summary>
        ''' Non-throwing wrapper: it returns True with writtenPath set, or False with writtenPath
        ''' Nothing and errorMessage holding the exception message. Only the message is kept, not
        ''' the exception type or stack trace.
        ''' </summary>
        Friend Shared Function TryWriteStartupReport(ByRef writtenPath As String,
                                                     ByRef errorMessage As String,
                                                     Optional ByVal directoryPath As String = Nothing,
                                                     Optional ByVal fileName As String = DefaultFileName) As Boolean

            ' Both outputs are cleared first, so a caller never reads values left over from an
            ' earlier call.
            writtenPath = Nothing
            errorMessage = Nothing

            Try
                writtenPath = WriteStartupReport(directoryPath, fileName)
                Return True
            Catch ex As Exception
                writtenPath = Nothing
                errorMessage = ex.Message
                Return False
            End Try

        End Function

        ''' <summary>
        ''' The counts use three separate passes of CountIssues. An issue whose severity is none of
        ''' Error, Warning or Info is still listed below but appears in no count.
        ''' </summary>
        Private Shared Sub AppendValidationSection(ByVal sb As StringBuilder, ByVal validation As DRAVOLIOArchitectureValidationResult)

            Dim errors As Integer = CountIssues(validation, DRAVOLIOArchitectureValidationSeverity.Error)
            Dim warnings As Integer = CountIssues(validation, DRAVOLIOArchitectureValidationSeverity.Warning)
            Dim infos As Integer = CountIssues(validation, DRAVOLIOArchitectureValidationSeverity.Info)

            sb.AppendLine("Validation Summary")
            sb.AppendLine("------------------")
            sb.AppendLine("Errors: " & errors.ToString())
            sb.AppendLine("Warnings: " & warnings.ToString())
            sb.AppendLine("Info: " & infos.ToString())
            sb.AppendLine()

            ' The [OK] line is written only when there is no result, no list or an empty list. A
            ' list that holds only Nothing entries has a Count above zero, so it gets the header
            ' with no issue lines under it.
            If validation Is Nothing _
                    OrElse validation.Issues Is Nothing _
                    OrElse validation.Issues.Count = 0 Then

                sb.AppendLine("Validation Issues")
                sb.AppendLine("-----------------")
                sb.AppendLine("[OK] No validation issues.")
                sb.AppendLine()
                Exit Sub

            End If

            sb.AppendLine("Validation Issues")
            sb.AppendLine("-----------------")

            For Each issue As DRAVOLIOArchitectureValidationIssue In validation.Issues
                ' Nothing entries are skipped here in the same way CountIssues skips them.
                If issue Is Nothing Then Continue For
                sb.AppendLine(issue.ToString())
            Next

            sb.AppendLine()

        End Sub

        ''' <summary>
        ''' Component tallies come from DiagnoseDescriptor and are independent of the validation
        ''' counts printed after them.
        ''' </summary>
        Private Shared Sub AppendComponentSection(ByVal sb As StringBuilder, ByVal validation As DRAVOLIOArchitectureValidationResult)

            Dim descriptors As IReadOnlyList(Of DRAVOLIOComponentDescriptor) =
                DRAVOLIOComponentRegistry.Components

            Dim okCount As Integer = 0
            Dim warnCount As Integer = 0
            Dim errorCount As Integer = 0

            sb.AppendLine("Registered Components")
            sb.AppendLine("---------------------")

            ' A missing or empty registry is reported as a single error and the method exits
            ' early, so such reports have no ValidationErrors or ValidationWarnings lines.
            If descriptors Is Nothing OrElse descriptors.Count = 0 Then
                sb.AppendLine("[ERROR] DRAVOLIOComponentRegistry returned no components.")
                sb.AppendLine()
                sb.AppendLine("Summary")
                sb.AppendLine("-------")
                sb.AppendLine("Components: 0")
                sb.AppendLine("OK: 0")
                sb.AppendLine("Warnings: 0")
                sb.AppendLine("Errors: 1")
                Exit Sub
            End If

            For Each descriptor As DRAVOLIOComponentDescriptor In descriptors

                Dim status As ComponentDiagnosticStatus = DiagnoseDescriptor(descriptor)

                ' Info and any other severity count as OK, which matches the [OK] tag that
                ' AppendComponentStatus prints for them.
                Select Case status.Severity

                    Case DRAVOLIOArchitectureValidationSeverity.Warning
                        warnCount += 1

                    Case DRAVOLIOArchitectureValidationSeverity.Error
                        errorCount += 1

                    Case Else
                        okCount += 1

                End Select

                AppendComponentStatus(sb, status)

            Next

            sb.AppendLine()
            sb.AppendLine("Summary")
            sb.AppendLine("-------")
            ' Components equals OK plus Warnings plus Errors, because each descriptor, including a
            ' Nothing one, lands in exactly one tally.
            sb.AppendLine("Components: " & descriptors.Count.ToString())
            sb.AppendLine("OK: " & okCount.ToString())
            sb.AppendLine("Warnings: " & warnCount.ToString())
            sb.AppendLine("Errors: " & errorCount.ToString())

            Dim validationErrors As Integer =
                CountIssues(validation, DRAVOLIOArchitectureValidationSeverity.Error)

            Dim validationWarnings As Integer =
                CountIssues(validation, DRAVOLIOArchitectureValidationSeverity.Warning)

            sb.AppendLine("ValidationErrors: " & validationErrors.ToString())
            sb.AppendLine("ValidationWarnings: " & validationWarnings.ToString())

        End Sub

        ''' <summary>
        ''' Turns one descriptor into a status: Error for a Nothing descriptor, an unresolved
        ''' contract, a failed consumption check or any exception, and Info with the message OK
        ''' otherwise. This method produces no Warning status, so the warning tally stays zero.
        ''' </summary>
        Private Shared Function DiagnoseDescriptor(ByVal descriptor As DRAVOLIOComponentDescriptor) As ComponentDiagnosticStatus

            If descriptor Is Nothing Then
                Return ComponentDiagnosticStatus.Create(
                    DRAVOLIOArchitectureValidationSeverity.Error,
                    "<null descriptor>",
                    "Descriptor is Nothing.",
                    Nothing,
                    Nothing)
            End If

            ' Computed outside the Try so the Catch block can still name the component; a Nothing
            ' ComponentType becomes <unknown>.
            Dim typeName As String = GetTypeName(descriptor.ComponentType)

            Try

                Dim resolved As DRAVOLIOResolvedComponentContract =
                    DRAVOLIOResolvedComponentContractResolver.ResolveRegistered(descriptor)

                If resolved Is Nothing Then
                    Return ComponentDiagnosticStatus.Create(
                        DRAVOLIOArchitectureValidationSeverity.Error,
                        typeName,
                        "Contract did not resolve.",
                        descriptor,
                        Nothing)
                End If

                ' Any exception thrown here is caught below and reported as an Error status with
                ' no contract attached.
                resolved.AssertConsumable()

                Dim consumptionErrors As New StringBuilder()
                ' The descriptor fails if the guard returns False, or if it writes any text to
                ' consumptionErrors even while returning True. That text, trimmed, becomes the
                ' status message.
                If Not DRAVOLIOContractConsumptionGuard.TryValidateDescriptor(descriptor, consumptionErrors) OrElse
                   consumptionErrors.Length > 0 Then
                    Return ComponentDiagnosticStatus.Create(
                        DRAVOLIOArchitectureValidationSeverity.Error,
                        typeName,
                        consumptionErrors.ToString().Trim(),
                        descriptor,
                        resolved)
                End If

                Return ComponentDiagnosticStatus.Create(
                    DRAVOLIOArchitectureValidationSeverity.Info,
                    typeName,
                    "OK",
                    descriptor,
                    resolved)

            Catch ex As Exception
                ' Uses the exception type's short Name, whereas BuildStartupReport prints
                ' FullName.
                Return ComponentDiagnosticStatus.Create(
                    DRAVOLIOArchitectureValidationSeverity.Error,
                    typeName,
                    ex.GetType().Name & ": " & ex.Message,
                    descriptor,
                    Nothing)
            End Try

        End Function

        ''' <summary>
        ''' Writes one component block. It holds a status tag and type name, then the descriptor
        ''' roles when a descriptor exists, then contract details when resolution succeeded, then
        ''' the message unless it is blank or OK, and ends with a blank line.
        ''' </summary>
        Private Shared Sub AppendComponentStatus(ByVal sb As StringBuilder,
                                                 ByVal status As ComponentDiagnosticStatus)

            If status Is Nothing Then Exit Sub

            Dim statusText As String

            Select Case status.Severity

                Case DRAVOLIOArchitectureValidationSeverity.Warning
                    statusText = "[WARN]"

                Case DRAVOLIOArchitectureValidationSeverity.Error
                    statusText = "[ERROR]"

                Case Else
                    statusText = "[OK]"

            End Select

            sb.AppendLine(statusText & " " & status.TypeName)

            If status.Descriptor IsNot Nothing Then
                sb.AppendLine("     Category: " & status.Descriptor.Category.ToString())
                sb.AppendLine("     ControlKind: " & If(status.Descriptor.ControlKind.HasValue, status.Descriptor.ControlKind.Value.ToString(), "<none>"))
                sb.AppendLine("     SurfaceFamily: " & status.Descriptor.SurfaceFamily.ToString())
                sb.AppendLine("     MaterialRole: " & status.Descriptor.MaterialRole.ToString())
                sb.AppendLine("     InteractionRole: " & status.Descriptor.InteractionRole.ToString())
                sb.AppendLine("     ShadowRole: " & status.Descriptor.ShadowRole.ToString())
                sb.AppendLine("     RadiusRole: " & status.Descriptor.RadiusRole.ToString())
                sb.AppendLine("     TypographyRole: " & status.Descriptor.TypographyRole.ToString())
                sb.AppendLine("     Theme: " & status.Descriptor.ThemeSurfaceRole.ToString() & " / " & status.Descriptor.ThemeColorRole.ToString() & " / " & status.Descriptor.ThemeStateRole.ToString())
                sb.AppendLine("     InputFocus: " & status.Descriptor.InputRole.ToString() & " / " & status.Descriptor.FocusRole.ToString())
                sb.AppendLine("     OverlayRole: " & status.Descriptor.OverlayRole.ToString())
            End If

            ' Contract is Nothing when resolution failed or threw, so a failed component shows its
            ' descriptor roles but no render or capability lines.
            If status.Contract IsNot Nothing Then
                sb.AppendLine("     RenderLayers: " & If(status.Contract.RenderProfile Is Nothing, "<none>", status.Contract.RenderProfile.ToString()))
                sb.AppendLine("     Capabilities: " & status.Contract.Capabilities.ToString())
                sb.AppendLine("     InteractionStates: " & status.Contract.InteractionStates.ToString())
            End If

            ' Successful components carry the message OK, which is left out so that only problems
            ' add a Message line.
            If Not String.IsNullOrWhiteSpace(status.Message) AndAlso status.Message <> "OK" Then
                sb.AppendLine("     Message: " & status.Message)
            End If

            sb.AppendLine()

        End Sub

        ''' <summary>
        ''' Returns 0 for a missing result or issue list and skips Nothing entries. Example: issues
        ''' [Error, Nothing, Warning, Error] counted for Error give 2.
        ''' </summary>
        Private Shared Function CountIssues(ByVal validation As DRAVOLIOArchitectureValidationResult,
                                            ByVal severity As DRAVOLIOArchitectureValidationSeverity) As Integer

            If validation Is Nothing OrElse validation.Issues Is Nothing Then
                Return 0
            End If

            Dim count As Integer = 0

            For Each issue As DRAVOLIOArchitectureValidationIssue In validation.Issues
                If issue Is Nothing Then Continue For
                If issue.Severity = severity Then count += 1
            Next

            Return count

        End Function

        ''' <summary>
        ''' Order of choice: the caller's path, trimmed; then LocalApplicationData\DRAVOLIO\Diagnostics;
        ''' then the application base folder\Diagnostics; then the current directory\Diagnostics.
        ''' </summary>
        Private Shared Function ResolveDiagnosticsDirectory(ByVal directoryPath As String) As String

            ' A non-blank caller path wins and is only trimmed; a relative path is later resolved
            ' against the process's current directory.
            If Not String.IsNullOrWhiteSpace(directoryPath) Then
                Return directoryPath.Trim()
            End If

            Dim localAppData As String =
                System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)

            If Not String.IsNullOrWhiteSpace(localAppData) Then
                Return System.IO.Path.Combine(localAppData, "DRAVOLIO", DefaultFolderName)
            End If

            Dim baseDirectory As String = System.AppDomain.CurrentDomain.BaseDirectory
            If String.IsNullOrWhiteSpace(baseDirectory) Then
                baseDirectory = System.Environment.CurrentDirectory
            End If

            Return System.IO.Path.Combine(baseDirectory, DefaultFolderName)

        End Function

        ''' <summary>
        ''' Blank or Nothing names fall back to DefaultFileName and all others are trimmed, so "
        ''' run.log " becomes "run.log".
        ''' </summary>
        Private Shared Function ResolveDiagnosticsFileName(ByVal fileName As String) As String

            If String.IsNullOrWhiteSpace(fileName) Then
                Return DefaultFileName
            End If

            Return fileName.Trim()

        End Function

        ''' <summary>
        ''' FullName can be Nothing for some types, such as generic type parameters, and the short
        ''' Name is used then; a Nothing type prints as &lt;unknown&gt;.
        ''' </summary>
        Private Shared Function GetTypeName(ByVal t As Type) As String

            If t Is Nothing Then Return "<unknown>"

            If String.IsNullOrWhiteSpace(t.FullName) Then
                Return t.Name
            End If

            Return t.FullName

        End Function

        ''' <summary>
        ''' Holds the result of one DiagnoseDescriptor call; AppendComponentSection reads it for
        ''' tallying and AppendComponentStatus for output.
        ''' </summary>
        Private NotInheritable Class ComponentDiagnosticStatus
            Friend Property Severity As DRAVOLIOArchitectureValidationSeverity
            Friend Property TypeName As String
            Friend Property Message As String
            Friend Property Descriptor As DRAVOLIOComponentDescriptor
            Friend Property Contract As DRAVOLIOResolvedComponentContract

            Private Sub New()
            End Sub

            Friend Shared Function Create(ByVal severity As DRAVOLIOArchitectureValidationSeverity,
                                          ByVal typeName As String,
                                          ByVal message As String,
                                          ByVal descriptor As DRAVOLIOComponentDescriptor,
                                          Optional ByVal contract As DRAVOLIOResolvedComponentContract = Nothing) As ComponentDiagnosticStatus

                ' Blank type names become <unknown> and a Nothing message becomes empty, so
                ' AppendComponentStatus can concatenate both without null checks.
                Return New ComponentDiagnosticStatus() With {
                    .Severity = severity,
                    .TypeName = If(String.IsNullOrWhiteSpace(typeName), "<unknown>", typeName),
                    .Message = If(message, String.Empty),
                    .Descriptor = descriptor,
                    .Contract = contract
                }

            End Function

        End Class

    End Class

End Namespace
