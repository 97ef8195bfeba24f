' Builds a plain-text architecture report from runtime facts, the component list in
' DRAVOLIOComponentRegistry.Components, and reflection over the types of the assembly that holds
' this class. BuildReport writes each section in a fixed order into one StringBuilder. WriteReport
' saves that text to a per-user diagnostics folder, and TryWriteReport turns any exception from
' that into a False result plus the message. Registry sections skip null descriptors and
' descriptors with no component type. Type-scanning sections share GetAssemblyTypes and name-based
' filters to decide which types count as renderers, Skia resource owners or compiler-generated. No
' state is kept between calls, so every report is built fresh.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports ZenleNor.Diagnostics


Namespace ZenleNor.Architecture
''' <summary>
''' Holds only Shared members: the private constructor prevents instances and NotInheritable
''' prevents subclassing.
''' </summary>
Friend NotInheritable Class DRAVOLIOArchitectureDeepDiagnostics

#Region "FIELDS"

    ''' <summary>
    ''' Fixed file name, so each WriteReport call replaces the previous report rather than adding a
    ''' new file.
    ''' </summary>
    Private Const DefaultFileName As String = "DRAVOLIOArchitectureDeepDiagnostics.log"
    ''' <summary>
    ''' Leaf folder name used both under the LocalApplicationData base and under the
    ''' application-base fallback in ResolveDiagnosticsDirectory.
    ''' </summary>
    Private Const DefaultFolderName As String = "Diagnostics"

#End Region

#Region "CONSTRUCTION"

    Private Sub New()
    End Sub

#End Region

#Region "DIAGNOSTIC BUILD"

    ''' <summary>
    ''' Each section reads DRAVOLIOComponentRegistry.Components again on its own, so the sections can
    ''' disagree if the registry changes mid-build. The 131072-character capacity only avoids buffer
    ''' regrowth and does not limit the report size.
    ''' </summary>
    Friend Shared Function BuildReport() As String
        Dim sb As New StringBuilder(131072)

        ' The order of these calls is the order of the output. AppendFinalSummary only points back
        ' to earlier sections, so it has to stay last.
        AppendHeader(sb)
        AppendRuntimeSection(sb)
        AppendRegistrySection(sb)
        AppendUnregisteredComponents(sb)
        AppendRendererAudit(sb)
        AppendDisposableAudit(sb)
        AppendCapabilityAudit(sb)
        AppendStatistics(sb)
        AppendFinalSummary(sb)

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Creates the folder when it is missing, builds the report and returns the full file path. IO
    ''' and permission exceptions reach the caller unchanged.
    ''' </summary>
    Friend Shared Function WriteReport() As String
        Dim folder As String = ResolveDiagnosticsDirectory()
        Directory.CreateDirectory(folder)

        Dim reportPath As String = Path.Combine(folder, DefaultFileName)
        ' UTF8Encoding(False) writes no byte-order mark, so the file starts directly with the
        ' header text; an existing file at this path is overwritten.
        File.WriteAllText(reportPath, BuildReport(), New UTF8Encoding(False))

        Return reportPath
    End Function

    ''' <summary>
    ''' Wraps WriteReport without throwing. On success writtenPath holds the file path and
    ''' errorMessage stays Nothing. On any exception it returns False, with writtenPath Nothing and
    ''' only the exception message, not the stack trace.
    ''' </summary>
    Friend Shared Function TryWriteReport(
    ByRef writtenPath As String,
    ByRef errorMessage As String
) As Boolean

' Both outputs are cleared first, so a caller never sees values left over from an earlier call.
writtenPath = Nothing
errorMessage = Nothing

Try
    writtenPath = WriteReport()
    Return True

Catch ex As Exception
    writtenPath = Nothing
    errorMessage = ex.Message
    Return False
End Try

End Function

#End Region

#Region "REPORT SECTIONS"

    Private Shared Sub AppendHeader(sb As StringBuilder)
        sb.AppendLine("DRAVOLIO Architecture Deep Diagnostics")
        ' Local time with no time-zone offset.
        sb.AppendLine("Generated: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
        ' FullName carries the assembly name, version, culture and public key token, which
        ' identifies the build that produced the report.
        sb.AppendLine("Assembly: " & GetType(DRAVOLIOArchitectureDeepDiagnostics).Assembly.FullName)
        sb.AppendLine()
    End Sub

    Private Shared Sub AppendRuntimeSection(sb As StringBuilder)
        sb.AppendLine("Runtime Environment")
        sb.AppendLine("-------------------")
        ' Environment.Version is the common language runtime version, not the application's own
        ' version.
        sb.AppendLine("CLR Version: " & Environment.Version.ToString())
        sb.AppendLine("64 Bit Process: " & Environment.Is64BitProcess.ToString())
        sb.AppendLine("64 Bit OS: " & Environment.Is64BitOperatingSystem.ToString())
        sb.AppendLine("OS Version: " & Environment.OSVersion.ToString())
        sb.AppendLine("Machine Name: " & Environment.MachineName)
        sb.AppendLine("Processor Count: " & Environment.ProcessorCount.ToString())
        sb.AppendLine()
    End Sub

    Private Shared Sub AppendRegistrySection(sb As StringBuilder)
        sb.AppendLine("Registry Integrity")
        sb.AppendLine("------------------")

        ' If the registry is Nothing, this section ends early with an error line; later sections
        ' handle Nothing on their own.
        Dim descriptors = DRAVOLIOComponentRegistry.Components

        If descriptors Is Nothing Then
            sb.AppendLine("[ERROR] DRAVOLIOComponentRegistry.Components returned Nothing.")
            sb.AppendLine()
            Return
        End If

        ' The count includes null entries and entries without a component type, even though the
        ' loop below skips them.
        sb.AppendLine("Registered Components: " & descriptors.Count.ToString())

        ' Counts registrations per type so duplicates can be reported per type. duplicateTotal
        ' counts only the extra registrations: a type registered three times adds 2.
        Dim countByType As New Dictionary(Of Type, Integer)
        Dim duplicateTotal As Integer = 0

        For Each d As DRAVOLIOComponentDescriptor In descriptors

            If d Is Nothing Then Continue For
            If d.ComponentType Is Nothing Then Continue For

            If countByType.ContainsKey(d.ComponentType) Then
                countByType(d.ComponentType) += 1
                duplicateTotal += 1
            Else
                countByType.Add(d.ComponentType, 1)
            End If

        Next

        ' When duplicates exist, no [OK] line is written. Each type with a count above 1 gets one
        ' [ERROR] line with its total, in dictionary enumeration order.
        If duplicateTotal = 0 Then
            sb.AppendLine("[OK] No duplicate component type registrations.")
        Else
            For Each pair As KeyValuePair(Of Type, Integer) In countByType
                If pair.Value > 1 Then
                    sb.AppendLine("[ERROR] Duplicate registration: " &
                                  SafeTypeName(pair.Key) &
                                  " count=" & pair.Value.ToString())
                End If
            Next
        End If

        sb.AppendLine()
    End Sub

    ''' <summary>
    ''' Cross-checks reflection against the registry: every concrete type in this assembly that is
    ''' assignable to IMASArchitecturalComponent must appear as some descriptor's ComponentType.
    ''' </summary>
    Private Shared Sub AppendUnregisteredComponents(sb As StringBuilder)
        sb.AppendLine("Unregistered Architecture Components")
        sb.AppendLine("------------------------------------")

        Dim descriptors = DRAVOLIOComponentRegistry.Components
        ' Registry duplicates collapse to one entry here, and each membership test during the type
        ' scan is a hash lookup.
        Dim registered As New HashSet(Of Type)

        ' With no registry the set stays empty, so every concrete component type is reported as
        ' unregistered.
        If descriptors IsNot Nothing Then
            For Each d As DRAVOLIOComponentDescriptor In descriptors
                If d Is Nothing Then Continue For
                If d.ComponentType Is Nothing Then Continue For
                registered.Add(d.ComponentType)
            Next
        End If

        Dim issues As Boolean = False

        For Each t As Type In GetAssemblyTypes()

            If t Is Nothing Then Continue For
            ' Only concrete classes and structures are checked.
            If t.IsAbstract OrElse t.IsInterface Then Continue For
            If Not GetType(IMASArchitecturalComponent).IsAssignableFrom(t) Then Continue For

            ' The match is by exact Type, so a subclass of a registered component still needs its
            ' own registration.
            If Not registered.Contains(t) Then
                issues = True
                sb.AppendLine("[ERROR] " &
                              SafeTypeName(t) &
                              " implements IMASArchitecturalComponent but is not registered.")
            End If

        Next

        If issues = False Then
            sb.AppendLine("[OK] No unregistered architectural components found.")
        End If

        sb.AppendLine()
    End Sub

    ''' <summary>
    ''' Picks types by name suffix (Renderer or Painter, ignoring case). Each one is graded OK, INFO
    ''' or WARN by whether it carries a resolved contract through a field, a render-scope field or a
    ''' method parameter.
    ''' </summary>
    Private Shared Sub AppendRendererAudit(sb As StringBuilder)
        sb.AppendLine("Renderer Contract Compliance")
        sb.AppendLine("----------------------------")

        Dim rendererLike As Integer = 0
        Dim warnings As Integer = 0
        Dim infos As Integer = 0

        For Each t As Type In GetAssemblyTypes()

            If t Is Nothing Then Continue For
            If t.IsAbstract OrElse t.IsInterface Then Continue For
            ' The name filter in IsCompilerGeneratedType removes closure and anonymous types
            ' before the suffix test.
            If IsCompilerGeneratedType(t) Then Continue For

            ' This is a suffix test: FooRenderer is matched, but FooRendererCache is not, because
            ' its name ends in Cache.
            If Not (t.Name.EndsWith("Renderer", StringComparison.OrdinalIgnoreCase) OrElse
                    t.Name.EndsWith("Painter", StringComparison.OrdinalIgnoreCase)) Then
                Continue For
            End If

            rendererLike += 1

            ' The classification is computed for every matched type but only printed; it does not
            ' affect whether the type gets OK, INFO or WARN.
            Dim classification = GetRendererClassification(t)

            Dim hasContractField As Boolean = HasFieldOfType(t, GetType(DRAVOLIOResolvedComponentContract))
            Dim hasRenderScopeField As Boolean = HasFieldOfType(t, GetType(DRAVOLIOContractRenderScope))
            Dim hasContractParameter As Boolean = HasMethodParameterOfType(t, GetType(DRAVOLIOResolvedComponentContract))

            ' Any one of the three signals is enough for OK. The primitive-name check runs only
            ' when all three are False, so a primitive renderer that does hold a contract is still
            ' reported as OK.
            If hasContractField OrElse hasRenderScopeField OrElse hasContractParameter Then

                sb.AppendLine("[OK] " & SafeTypeName(t))
                sb.AppendLine("     Classification: " & classification)
                sb.AppendLine("     ContractField: " & hasContractField.ToString())
                sb.AppendLine("     RenderScopeField: " & hasRenderScopeField.ToString())
                sb.AppendLine("     ContractParameter: " & hasContractParameter.ToString())

            ElseIf IsPrimitiveRenderer(t) Then

                infos += 1

                sb.AppendLine("[INFO] " & SafeTypeName(t))
                sb.AppendLine("      Classification: " & classification)
                sb.AppendLine("      Primitive/global renderer — contract not required.")

            Else

                warnings += 1

                sb.AppendLine("[WARN] " & SafeTypeName(t))
                sb.AppendLine("       Classification: " & classification)
                sb.AppendLine("       No contract field, render scope, or contract parameter found.")

            End If

        Next

        ' rendererLike counts every matched type, so the number of OK entries equals rendererLike
        ' minus warnings minus infos.
        sb.AppendLine("RendererLikeTypes: " & rendererLike.ToString())
        sb.AppendLine("RendererWarnings: " & warnings.ToString())
        sb.AppendLine("RendererInfos: " & infos.ToString())
        sb.AppendLine()
    End Sub

    ''' <summary>
    ''' Lists every concrete type with at least one Skia resource field and checks that the owner
    ''' implements IDisposable. A primitive renderer name turns a missing IDisposable into INFO
    ''' instead of WARN.
    ''' </summary>
    Private Shared Sub AppendDisposableAudit(sb As StringBuilder)
        sb.AppendLine("Disposable Resource Audit")
        sb.AppendLine("-------------------------")

        Dim warnings As Integer = 0
        Dim infos As Integer = 0
        Dim disposableOwners As Integer = 0

        For Each t As Type In GetAssemblyTypes()

            If t Is Nothing Then Continue For
            If t.IsAbstract OrElse t.IsInterface Then Continue For
            If IsCompilerGeneratedType(t) Then Continue For

            Dim fields = GetSkiaDisposableFields(t)

            ' Types without such fields are not counted and produce no output.
            If fields.Count = 0 Then Continue For

            disposableOwners += 1

            ' IsAssignableFrom also sees IDisposable implemented by a base class, so an inherited
            ' Dispose counts as OK.
            If GetType(IDisposable).IsAssignableFrom(t) Then

                sb.AppendLine("[OK] " & SafeTypeName(t))

            ElseIf IsPrimitiveRenderer(t) Then

                infos += 1

                sb.AppendLine("[INFO] " & SafeTypeName(t))
                sb.AppendLine("      Primitive/shared renderer resource owner.")

            Else

                warnings += 1

                sb.AppendLine("[WARN] " &
                              SafeTypeName(t) &
                              " owns Skia disposable fields but does not implement IDisposable.")

            End If

            ' The field list is printed under every verdict, OK included, so the report shows
            ' which fields each owner holds.
            For Each f In fields
                sb.AppendLine("     Field: " & f.Name & " As " & SafeTypeName(f.FieldType))
            Next

        Next

        ' The [OK] line depends only on warnings; INFO entries do not suppress it.
        If warnings = 0 Then
            sb.AppendLine("[OK] No disposable resource ownership issues found.")
        End If

        sb.AppendLine("SkiaResourceOwners: " & disposableOwners.ToString())
        sb.AppendLine("DisposableWarnings: " & warnings.ToString())
        sb.AppendLine("DisposableInfos: " & infos.ToString())
        sb.AppendLine()
    End Sub

    ''' <summary>
    ''' For each registered descriptor, resolves its contract and flags text or keyboard input
    ''' capability on a component whose FocusRole is NotFocusable.
    ''' </summary>
    Private Shared Sub AppendCapabilityAudit(sb As StringBuilder)
        sb.AppendLine("Interaction Capability Audit")
        sb.AppendLine("----------------------------")

        Dim descriptors = DRAVOLIOComponentRegistry.Components

        If descriptors Is Nothing Then
            sb.AppendLine("[ERROR] Registry unavailable.")
            sb.AppendLine()
            Return
        End If

        Dim warnings As Integer = 0

        For Each d As DRAVOLIOComponentDescriptor In descriptors

            If d Is Nothing Then Continue For

            Try

                ' ResolveRegistered builds the contract straight from this descriptor and runs
                ' AssertConsumable. A descriptor that fails that check lands in the Catch below as
                ' a warning.
                Dim contract = DRAVOLIOResolvedComponentContractResolver.ResolveRegistered(d)

                If contract Is Nothing Then Continue For

                ' Capabilities is tested through its string form, so the check relies on the
                ' member names that ToString produces.
                Dim caps = contract.Capabilities.ToString()

                ' ContainsToken is a case-insensitive substring match, so any flag name containing
                ' TextInput also matches. One descriptor can add two warnings when both tokens
                ' match.
                If ContainsToken(caps, "TextInput") AndAlso
                   d.FocusRole = DRAVOLIOFocusRole.NotFocusable Then

                    warnings += 1

                    sb.AppendLine("[WARN] " &
                                  SafeTypeName(d.ComponentType) &
                                  " has TextInput capability but FocusRole is NotFocusable.")
                End If

                If ContainsToken(caps, "KeyboardInput") AndAlso
                   d.FocusRole = DRAVOLIOFocusRole.NotFocusable Then

                    warnings += 1

                    sb.AppendLine("[WARN] " &
                                  SafeTypeName(d.ComponentType) &
                                  " has KeyboardInput capability but FocusRole is NotFocusable.")
                End If

            Catch ex As Exception

                ' A failing descriptor counts as one warning and the loop goes on, so one bad
                ' registration does not stop the audit. ComponentType may be Nothing here, which
                ' SafeTypeName prints as <null>.
                warnings += 1

                sb.AppendLine("[WARN] Capability audit failed for " &
                              SafeTypeName(d.ComponentType) &
                              ": " &
                              ex.Message)

            End Try

        Next

        If warnings = 0 Then
            sb.AppendLine("[OK] No capability/focus mismatches found.")
        End If

        sb.AppendLine("CapabilityWarnings: " & warnings.ToString())
        sb.AppendLine()
    End Sub

    ''' <summary>
    ''' The total uses the list count, which includes null entries, while per-category counts skip
    ''' nulls. Categories may therefore sum to less than the total; categories not listed here are
    ''' also left out.
    ''' </summary>
    Private Shared Sub AppendStatistics(sb As StringBuilder)
        sb.AppendLine("Architecture Statistics")
        sb.AppendLine("-----------------------")

        Dim descriptors = DRAVOLIOComponentRegistry.Components

        ' A Nothing registry is reported as a zero total rather than an error, unlike the registry
        ' and capability sections.
        If descriptors Is Nothing Then
            sb.AppendLine("Total Components: 0")
            sb.AppendLine()
            Return
        End If

        sb.AppendLine("Total Components: " & descriptors.Count.ToString())
        sb.AppendLine("Controls: " & CountByCategory(descriptors, DRAVOLIOComponentCategory.Control).ToString())
        sb.AppendLine("OverlayContents: " & CountByCategory(descriptors, DRAVOLIOComponentCategory.OverlayContent).ToString())
        sb.AppendLine("InternalSurfaces: " & CountByCategory(descriptors, DRAVOLIOComponentCategory.InternalSurface).ToString())
        sb.AppendLine("CompositeContent: " & CountByCategory(descriptors, DRAVOLIOComponentCategory.CompositeContent).ToString())
        sb.AppendLine("DialogContent: " & CountByCategory(descriptors, DRAVOLIOComponentCategory.DialogContent).ToString())
        sb.AppendLine()
    End Sub

    ''' <summary>
    ''' Static text only: nothing is evaluated here, and every line points back to the sections
    ''' above.
    ''' </summary>
    Private Shared Sub AppendFinalSummary(sb As StringBuilder)
        sb.AppendLine("Runtime Safety Summary")
        sb.AppendLine("----------------------")
        sb.AppendLine("Architecture Integrity: SEE SECTIONS ABOVE")
        sb.AppendLine("Registry Integrity: SEE REGISTRY SECTION")
        sb.AppendLine("Renderer Compliance: SEE RENDERER SECTION")
        sb.AppendLine("Disposable Safety: SEE DISPOSABLE SECTION")
        sb.AppendLine("Capability Safety: SEE CAPABILITY SECTION")
        sb.AppendLine()
    End Sub

#End Region

#Region "REFLECTION HELPERS"

    ''' <summary>
    ''' Linear scan on each call, so AppendStatistics walks the list once per category. Null
    ''' descriptors are skipped, and a Nothing list returns 0.
    ''' </summary>
    Private Shared Function CountByCategory(
    descriptors As IReadOnlyList(Of DRAVOLIOComponentDescriptor),
    category As DRAVOLIOComponentCategory
) As Integer

    If descriptors Is Nothing Then
        Return 0
    End If

    Dim count As Integer = 0

    For Each d As DRAVOLIOComponentDescriptor In descriptors

        If d Is Nothing Then Continue For

        If d.Category = category Then
            count += 1
        End If

    Next

    Return count

End Function
    ''' <summary>
    ''' A field matches when its type is fieldType or derives from or implements it, e.g. a field
    ''' typed as a subclass of DRAVOLIOResolvedComponentContract.
    ''' </summary>
    Private Shared Function HasFieldOfType(t As Type, fieldType As Type) As Boolean
        If t Is Nothing OrElse fieldType Is Nothing Then Return False

        Dim fields = t.GetFields(BindingFlags.Instance Or
                                 BindingFlags.Static Or
                                 BindingFlags.Public Or
                                 BindingFlags.NonPublic)

        For Each f In fields
            If f Is Nothing Then Continue For
            If f.FieldType Is Nothing Then Continue For
            If fieldType.IsAssignableFrom(f.FieldType) Then Return True
        Next

        Return False

    End Function

    ''' <summary>
    ''' Any parameter of any method reflected on t counts, using the same assignability rule as
    ''' HasFieldOfType. GetMethods returns no constructors, so a contract passed only to a
    ''' constructor is not found.
    ''' </summary>
    Private Shared Function HasMethodParameterOfType(t As Type, parameterType As Type) As Boolean
        If t Is Nothing OrElse parameterType Is Nothing Then Return False

        Dim methods = t.GetMethods(BindingFlags.Instance Or
                                   BindingFlags.Static Or
                                   BindingFlags.Public Or
                                   BindingFlags.NonPublic)

        For Each m In methods
            If m Is Nothing Then Continue For

            Dim params = m.GetParameters()

            For Each p In params
                If p Is Nothing Then Continue For
                If p.ParameterType Is Nothing Then Continue For
                If parameterType.IsAssignableFrom(p.ParameterType) Then Return True
            Next
        Next

        Return False

    End Function

    ''' <summary>
    ''' Collects fields whose type is one of seven SkiaSharp types or derives from one, e.g. a field
    ''' of an SKShader subclass. Other disposable types are not considered.
    ''' </summary>
    Private Shared Function GetSkiaDisposableFields(t As Type) As List(Of FieldInfo)
        Dim result As New List(Of FieldInfo)

        If t Is Nothing Then Return result

        Dim fields = t.GetFields(BindingFlags.Instance Or
                                 BindingFlags.Static Or
                                 BindingFlags.Public Or
                                 BindingFlags.NonPublic)

        For Each f In fields
            If f Is Nothing Then Continue For
            If f.FieldType Is Nothing Then Continue For

            Dim ft As Type = f.FieldType

            If GetType(SkiaSharp.SKPaint).IsAssignableFrom(ft) OrElse
               GetType(SkiaSharp.SKPath).IsAssignableFrom(ft) OrElse
               GetType(SkiaSharp.SKShader).IsAssignableFrom(ft) OrElse
               GetType(SkiaSharp.SKImage).IsAssignableFrom(ft) OrElse
               GetType(SkiaSharp.SKBitmap).IsAssignableFrom(ft) OrElse
               GetType(SkiaSharp.SKSurface).IsAssignableFrom(ft) OrElse
               GetType(SkiaSharp.SKTypeface).IsAssignableFrom(ft) Then

                result.Add(f)

            End If

        Next

        Return result

    End Function

    ''' <summary>
    ''' Substring match rather than whole-word match, ignoring case; blank text or a blank token
    ''' returns False.
    ''' </summary>
    Private Shared Function ContainsToken(text As String, token As String) As Boolean
        If String.IsNullOrWhiteSpace(text) OrElse String.IsNullOrWhiteSpace(token) Then Return False
        Return text.IndexOf(token, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Returns the types of the assembly that holds this class. When some types fail to load, the
    ''' ones that did load are taken from ReflectionTypeLoadException.Types, with null slots
    ''' dropped.
    ''' </summary>
    Private Shared Function GetAssemblyTypes() As List(Of Type)
        Dim result As New List(Of Type)
        Dim asm As Assembly = GetType(DRAVOLIOArchitectureDeepDiagnostics).Assembly

        Try
            result.AddRange(asm.GetTypes())

        Catch ex As ReflectionTypeLoadException
            If ex.Types IsNot Nothing Then
                For Each t In ex.Types
                    If t IsNot Nothing Then result.Add(t)
                Next
            End If

        Catch ex As Exception
            ' IGNORED-EXCEPTION: Reflection diagnostics may fail
            ' DIAGNOSTIC-ONLY: Architecture diagnostics must not break architecture operations.
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing, "GetAssemblyTypes")
        End Try

        ' Never throws. After any other failure the list may be empty, and each type-scanning
        ' section then has nothing to report.
        Return result

    End Function

    ''' <summary>
    ''' The usual result is LocalApplicationData\DRAVOLIO\Diagnostics. The application base directory is
    ''' used only when that folder path comes back empty or whitespace.
    ''' </summary>
    Private Shared Function ResolveDiagnosticsDirectory() As String
        Dim baseDir As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)

        If Not String.IsNullOrWhiteSpace(baseDir) Then
            Return Path.Combine(baseDir, "DRAVOLIO", DefaultFolderName)
        End If

        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, DefaultFolderName)

    End Function

    ''' <summary>
    ''' Prefers the namespace-qualified FullName. FullName can be Nothing, for example for a generic
    ''' type parameter, and the short Name is used then.
    ''' </summary>
    Private Shared Function SafeTypeName(t As Type) As String
        If t Is Nothing Then Return "<null>"
        If String.IsNullOrWhiteSpace(t.FullName) Then Return t.Name
        Return t.FullName

    End Function

#End Region

#Region "CLASSIFICATION"

    ''' <summary>
    ''' Pure name heuristic: any type whose name contains one of these markers is treated as
    ''' generated, including a hand-written type with DisplayClass in its name.
    ''' </summary>
    Private Shared Function IsCompilerGeneratedType(t As Type) As Boolean
        If t Is Nothing Then Return False
        If t.Name.Contains("_Closure$") Then Return True
        If t.Name.Contains("VB$") Then Return True
        If t.Name.Contains("DisplayClass") Then Return True
        If t.Name.Contains("AnonymousType") Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Case-sensitive substring test on the short name, so MyChromePainterHelper also counts as
    ''' primitive.
    ''' </summary>
    Private Shared Function IsPrimitiveRenderer(t As Type) As Boolean
        If t Is Nothing Then Return False

        Dim name As String = t.Name

        If name.Contains("IconPainter") Then Return True
        If name.Contains("PrimitivePainter") Then Return True
        If name.Contains("SurfacePainter") Then Return True
        If name.Contains("ChromePainter") Then Return True
        If name.Contains("EffectPainter") Then Return True
        If name.Contains("TextRenderer") Then Return True
        If name.Contains("BackgroundPainter") Then Return True

        Return False

    End Function

    ''' <summary>
    ''' The first matching marker wins: a name containing both SurfacePainter and TextRenderer is
    ''' classified SurfacePainter. BackgroundPainter is primitive in IsPrimitiveRenderer but is
    ''' classified ComponentRenderer here.
    ''' </summary>
    Private Shared Function GetRendererClassification(t As Type) As String
        If t Is Nothing Then Return "Unknown"

        Dim name As String = t.Name

        If name.Contains("SurfacePainter") Then Return "SurfacePainter"
        If name.Contains("ChromePainter") Then Return "ChromePainter"
        If name.Contains("EffectPainter") Then Return "EffectPainter"
        If name.Contains("PrimitivePainter") Then Return "PrimitivePainter"
        If name.Contains("IconPainter") Then Return "IconPainter"
        If name.Contains("TextRenderer") Then Return "TextRenderer"
        If name.Contains("Renderer") OrElse name.Contains("Painter") Then Return "ComponentRenderer"

        Return "Unknown"

    End Function

#End Region

End Class
End Namespace
