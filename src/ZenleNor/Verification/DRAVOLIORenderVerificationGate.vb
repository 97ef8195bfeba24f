' Validates the render verification target definitions themselves before any capture runs,
' collecting every problem as an error-severity finding instead of stopping at the first one.
' Evaluate checks the target set, the baseline store, target ids, display names and scenario
' presence. It then hands each scenario to ValidateScenario, which checks identity, display name,
' id and output file name uniqueness, capture scene registration, theme key, DPI scale and pixel
' dimensions. Scenario ids and output file names each use one set for the whole run, so duplicates
' are caught between targets as well as within one.
Imports System.Globalization
Imports System.IO

Namespace ZenleNor.Verification
    ''' <summary>
    ''' 检查官方渲染验证编排清单自身是否合法，避免 harness 在开始任何渲染前依赖模糊或不安全的目标定义。
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationGate
        ''' <summary>
        ''' Stable finding codes, one per rule. Callers can match on these strings rather than on
        ''' the message text.
        ''' </summary>
        Friend Const EmptyTargetSetCode As String = "DRAVOLIORenderVerification.EmptyTargetSet"
        Friend Const MissingStoreCode As String = "DRAVOLIORenderVerification.MissingBaselineStore"
        Friend Const EmptyTargetIdCode As String = "DRAVOLIORenderVerification.EmptyTargetId"
        Friend Const EmptyTargetDisplayNameCode As String = "DRAVOLIORenderVerification.EmptyTargetDisplayName"
        Friend Const DuplicateTargetCode As String = "DRAVOLIORenderVerification.DuplicateTarget"
        Friend Const EmptyScenarioSetCode As String = "DRAVOLIORenderVerification.EmptyScenarioSet"
        Friend Const InvalidScenarioCode As String = "DRAVOLIORenderVerification.InvalidScenario"
        Friend Const EmptyScenarioDisplayNameCode As String = "DRAVOLIORenderVerification.EmptyScenarioDisplayName"
        Friend Const DuplicateScenarioCode As String = "DRAVOLIORenderVerification.DuplicateScenario"
        Friend Const DuplicateOutputFileCode As String = "DRAVOLIORenderVerification.DuplicateOutputFileName"
        Friend Const MissingCaptureSceneCode As String = "DRAVOLIORenderVerification.MissingCaptureScene"
        Friend Const UnknownThemeCode As String = "DRAVOLIORenderVerification.UnknownThemeKey"
        Friend Const UnsupportedDpiCode As String = "DRAVOLIORenderVerification.UnsupportedDpiScale"
        Friend Const UnsafeDimensionsCode As String = "DRAVOLIORenderVerification.UnsafeDimensions"

        ''' <summary>
        ''' Each side must be within 16 to 4096 pixels, and the area must stay within the budget.
        ''' Example: 4096x1024 is exactly 4194304 pixels and passes; 4096x1025 fails on area;
        ''' 4096x4096 passes the per-side check but fails on area.
        ''' </summary>
        Private Const MinimumDimensionPx As Integer = 16
        Private Const MaximumDimensionPx As Integer = 4096
        Private Const MaximumPixelBudget As Integer = 4194304
        ''' <summary>
        ''' Matched with a tolerance in IsAllowedDpiScale rather than by equality, so a computed
        ''' Single such as 1.2500001 still matches 1.25.
        ''' </summary>
        Private Shared ReadOnly AllowedDpiScales() As Single = {1.0F, 1.25F, 1.5F, 2.0F}

        Private Sub New()
            ' 静态类：只允许内部静态调用。
        End Sub

        ''' <summary>
        ''' Every check runs even after earlier failures, so one call reports the complete set of
        ''' problems. Null targets are dropped before counting.
        ''' </summary>
        Friend Shared Function Evaluate(targets As IEnumerable(Of DRAVOLIORenderVerificationTarget), store As DRAVOLIORenderBaselineStore) As DRAVOLIORenderVerificationReport
            ' 清单校验是一次纯事实检查，输出可直接成为 CI 或 harness 的阻塞信息。
            Dim normalizedTargets() As DRAVOLIORenderVerificationTarget = (If(targets, Array.Empty(Of DRAVOLIORenderVerificationTarget)())).Where(Function(target) target IsNot Nothing).ToArray()
            Dim findings As New List(Of DRAVOLIORenderVerificationFinding)()
            Dim targetIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim scenarioIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim outputFileNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim scenarioCount As Integer = 0

            ' The empty-set and missing-store findings do not stop evaluation; any targets present
            ' are still validated.
            If normalizedTargets.Length = 0 Then
                findings.Add(New DRAVOLIORenderVerificationFinding(EmptyTargetSetCode, "Render verification requires at least one target.", DRAVOLIORenderVerificationFindingSeverity.Error))
            End If

            If store Is Nothing Then
                findings.Add(New DRAVOLIORenderVerificationFinding(MissingStoreCode, "Render verification requires an owned baseline store.", DRAVOLIORenderVerificationFindingSeverity.Error))
            End If

            For Each target As DRAVOLIORenderVerificationTarget In normalizedTargets
                ' Duplicates are detected through HashSet.Add returning False, ignoring case, so
                ' 'Shell' and 'shell' collide. A blank id produces only the EmptyTargetId finding,
                ' and the messages that follow then show an empty id.
                If String.IsNullOrWhiteSpace(target.Id) Then
                    findings.Add(New DRAVOLIORenderVerificationFinding(EmptyTargetIdCode, "A render verification target has no stable id.", DRAVOLIORenderVerificationFindingSeverity.Error))
                ElseIf Not targetIds.Add(target.Id) Then
                    findings.Add(New DRAVOLIORenderVerificationFinding(DuplicateTargetCode, "Target id appears more than once: " & target.Id, DRAVOLIORenderVerificationFindingSeverity.Error))
                End If

                If String.IsNullOrWhiteSpace(target.DisplayName) Then
                    findings.Add(New DRAVOLIORenderVerificationFinding(EmptyTargetDisplayNameCode, "Target '" & target.Id & "' has no display name.", DRAVOLIORenderVerificationFindingSeverity.Error))
                End If

                If target.ScenarioCount = 0 Then
                    findings.Add(New DRAVOLIORenderVerificationFinding(EmptyScenarioSetCode, "Target '" & target.Id & "' has no scenarios.", DRAVOLIORenderVerificationFindingSeverity.Error))
                End If

                For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                    ' Counted before ValidateScenario runs, so null scenarios are included in the
                    ' report's scenario count.
                    scenarioCount += 1
                    ValidateScenario(target, scenario, scenarioIds, outputFileNames, findings)
                Next
            Next

            Return New DRAVOLIORenderVerificationReport(normalizedTargets.Length, scenarioCount, findings)
        End Function

        ''' <summary>
        ''' A null scenario yields one finding and nothing else. Otherwise each check below is
        ''' independent, so one scenario can produce several findings. The component key, theme key
        ''' and DPI checks are skipped when the value is blank or not positive.
        ''' </summary>
        Private Shared Sub ValidateScenario(target As DRAVOLIORenderVerificationTarget, scenario As DRAVOLIORenderVerificationScenario, scenarioIds As HashSet(Of String), outputFileNames As HashSet(Of String), findings As List(Of DRAVOLIORenderVerificationFinding))
            ' 场景校验在捕获前完成，保证 baseline key、组件输入和输出文件名都可复现。
            If scenario Is Nothing Then
                findings.Add(New DRAVOLIORenderVerificationFinding(InvalidScenarioCode, "Target '" & target.Id & "' contains a null scenario.", DRAVOLIORenderVerificationFindingSeverity.Error))
                Return
            End If

            If Not scenario.IsValid Then
                findings.Add(New DRAVOLIORenderVerificationFinding(InvalidScenarioCode, "Scenario '" & scenario.Id & "' is missing required identity, component, dimensions, theme, state, or DPI facts.", DRAVOLIORenderVerificationFindingSeverity.Error))
            End If

            If String.IsNullOrWhiteSpace(scenario.DisplayName) Then
                findings.Add(New DRAVOLIORenderVerificationFinding(EmptyScenarioDisplayNameCode, "Scenario '" & scenario.Id & "' has no display name.", DRAVOLIORenderVerificationFindingSeverity.Error))
            End If

            If Not String.IsNullOrWhiteSpace(scenario.Id) Then
                If Not scenarioIds.Add(scenario.Id) Then
                    findings.Add(New DRAVOLIORenderVerificationFinding(DuplicateScenarioCode, "Scenario id appears more than once: " & scenario.Id, DRAVOLIORenderVerificationFindingSeverity.Error))
                End If

                ' File names are compared after sanitizing, which catches ids that differ as
                ' strings but map to the same file. ' hover' and 'hover' both become 'hover.png'
                ' because the id is trimmed first, and 'a/b' becomes 'a_b.png' just like 'a_b'.
                Dim outputFileName As String = BuildOutputFileName(scenario.Id)
                If Not outputFileNames.Add(outputFileName) Then
                    findings.Add(New DRAVOLIORenderVerificationFinding(DuplicateOutputFileCode, "Scenario output file name collides after sanitizing: " & outputFileName, DRAVOLIORenderVerificationFindingSeverity.Error))
                End If
            End If

            If Not String.IsNullOrWhiteSpace(scenario.ComponentKey) AndAlso Not DRAVOLIORenderVerificationShowcaseCapture.HasRegisteredScene(scenario.ComponentKey) Then
                findings.Add(New DRAVOLIORenderVerificationFinding(MissingCaptureSceneCode, "Scenario '" & scenario.Id & "' uses component key '" & scenario.ComponentKey & "' without a registered render-verification capture scene.", DRAVOLIORenderVerificationFindingSeverity.Error))
            End If

            If Not String.IsNullOrWhiteSpace(scenario.ThemeKey) AndAlso Not DRAVOLIORenderVerificationThemeResolver.IsKnownThemeKey(scenario.ThemeKey) Then
                findings.Add(New DRAVOLIORenderVerificationFinding(UnknownThemeCode, "Scenario '" & scenario.Id & "' uses unknown render-verification theme key '" & scenario.ThemeKey & "'.", DRAVOLIORenderVerificationFindingSeverity.Error))
            End If

            ' Zero and negative scales are not checked here; only positive values must match an
            ' allowed scale.
            If scenario.DpiScale > 0F AndAlso Not IsAllowedDpiScale(scenario.DpiScale) Then
                findings.Add(New DRAVOLIORenderVerificationFinding(UnsupportedDpiCode, "Scenario '" & scenario.Id & "' uses unsupported DPI scale " & scenario.DpiScale.ToString(CultureInfo.InvariantCulture) & ".", DRAVOLIORenderVerificationFindingSeverity.Error))
            End If

            If Not HasSafeDimensions(scenario.WidthPx, scenario.HeightPx) Then
                findings.Add(New DRAVOLIORenderVerificationFinding(UnsafeDimensionsCode, "Scenario '" & scenario.Id & "' has unsafe pixel dimensions " & scenario.WidthPx.ToString(CultureInfo.InvariantCulture) & "x" & scenario.HeightPx.ToString(CultureInfo.InvariantCulture) & ".", DRAVOLIORenderVerificationFindingSeverity.Error))
            End If
        End Sub

        ''' <summary>
        ''' Example: 1.2505 is within 0.001 of 1.25 and is accepted, while 1.3 matches no entry and
        ''' is rejected.
        ''' </summary>
        Private Shared Function IsAllowedDpiScale(value As Single) As Boolean
            ' 只允许机器已知基线命名体系覆盖的 DPI 档位，防止新的缩放值隐式生成不可治理的图片。
            For Each expected As Single In AllowedDpiScales
                If Math.Abs(value - expected) < 0.001F Then
                    Return True
                End If
            Next
            Return False
        End Function

        Private Shared Function HasSafeDimensions(widthPx As Integer, heightPx As Integer) As Boolean
            ' 上限防止 harness 被极端输入或错误配置拖入资源耗尽。
            If widthPx < MinimumDimensionPx OrElse heightPx < MinimumDimensionPx Then
                Return False
            End If

            If widthPx > MaximumDimensionPx OrElse heightPx > MaximumDimensionPx Then
                Return False
            End If

            ' Widening to Long keeps the area multiplication in a type that cannot overflow for
            ' any two Integer inputs.
            Return CLng(widthPx) * CLng(heightPx) <= MaximumPixelBudget
        End Function

        ''' <summary>
        ''' Replaces each character reported by Path.GetInvalidFileNameChars with an underscore.
        ''' That set depends on the operating system, so a character such as ':' is replaced on
        ''' Windows but may be kept elsewhere.
        ''' </summary>
        Private Shared Function BuildOutputFileName(scenarioId As String) As String
            ' 输出文件名只允许 ASCII 安全变换。
            Dim fileName As String = (If(scenarioId, String.Empty)).Trim()
            For Each invalidChar As Char In Path.GetInvalidFileNameChars()
                fileName = fileName.Replace(invalidChar, "_"c)
            Next

            ' Fallback for an id that is empty after trimming, so the result always has a name
            ' before the extension.
            If fileName.Length = 0 Then
                fileName = "unnamed"
            End If

            Return fileName & ".png"
        End Function
    End Class
End Namespace
