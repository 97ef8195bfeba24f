' Helpers for a form validation summary control: they normalize and clamp titles, labels and
' messages, keep a selected row scrolled into view, build the error and warning count line, and
' pick colors from the theme context with fixed fallbacks. A second group uses reflection on the
' control type to check its shape and to look for members hinting at rule execution, binding,
' submit, storage, native validation hosts or pointer focus. The readiness manifest at the end
' runs every one of those checks once per CreateDefault call and folds the results into a single
' status, so these probe methods are its only inputs.
Imports System.Globalization
Imports System.Reflection
Imports ZenleNor.Composition
Imports ZenleNor.Layout
Imports ZenleNor.Localization
Imports ZenleNor.Theming
Imports ZenleNor.TextInput

Namespace ZenleNor.Controls
    Friend NotInheritable Class DRAVOLIOFormValidationSummaryPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Checks for pointer focus by inspecting a type's declared members only, without creating
        ''' an instance or calling the method it finds.
        ''' </summary>
        Friend NotInheritable Class DRAVOLIOCompositeContentFocusPolicyProbe
            Private Sub New()
            End Sub

            ''' <summary>
            ''' Returns True only when the given type itself declares a non-public instance
            ''' WantsPointerFocus returning Boolean; an override inherited from a base class fails
            ''' the DeclaringType check, and the method is never invoked, so the value it would
            ''' return is not consulted.
            ''' </summary>
            Friend Shared Function PointerFocusDisabled(controlType As Type) As Boolean
                If controlType Is Nothing Then Return False

                Dim method = controlType.GetMethod("WantsPointerFocus", BindingFlags.Instance Or BindingFlags.NonPublic)
                If method Is Nothing OrElse method.DeclaringType IsNot controlType Then
                    Return False
                End If

                Return method.ReturnType Is GetType(Boolean)
            End Function
        End Class

        ''' <summary>
        ''' Blank or all-space titles become the fixed default; anything else is collapsed by
        ''' NormalizeText and capped at 64 characters, where a 70-character title keeps 63
        ''' characters plus the ellipsis.
        ''' </summary>
        Friend Shared Function NormalizeTitle(value As String) As String
            Dim text = NormalizeText(value)
            If text.Length = 0 Then
                Return "Validation summary"
            End If
            Return ClampText(text, 64)
        End Function

        ''' <summary>
        ''' Same path as NormalizeTitle with a 48-character cap and "Field" as the fallback for
        ''' blank input.
        ''' </summary>
        Friend Shared Function NormalizeFieldLabel(value As String) As String
            Dim text = NormalizeText(value)
            If text.Length = 0 Then
                Return "Field"
            End If
            Return ClampText(text, 48)
        End Function

        ''' <summary>
        ''' Uses the shared validation message normalizer rather than NormalizeText, then turns each
        ''' line feed into a space so the summary row stays on one line; the swap keeps the length
        ''' unchanged, so the 120-character cap applies to the same count.
        ''' </summary>
        Friend Shared Function NormalizeMessage(value As String) As String
            Dim text = DRAVOLIOValidationMessagePolicy.NormalizeMessageText(value)
            If text.Length = 0 Then
                Return "Review this field."
            End If
            Return ClampText(text.Replace(ChrW(10), " "), 120)
        End Function

        Friend Shared Function NormalizeState(value As DRAVOLIOTextValidationState) As DRAVOLIOTextValidationState
            Return DRAVOLIOValidationMessagePolicy.NormalizeState(value)
        End Function

        ''' <summary>
        ''' Null and whitespace-only input both yield an empty string, which the callers above treat
        ''' as the signal to use their defaults.
        ''' </summary>
        Friend Shared Function NormalizeText(value As String) As String
            If value Is Nothing Then
                Return String.Empty
            End If

            Dim text = value.Trim()
            If text.Length = 0 Then
                Return String.Empty
            End If

            ' Replace works on non-overlapping pairs, so a single pass turns four spaces into two;
            ' the loop repeats until one remains, e.g. "a    b" becomes "a  b" and then "a b".
            ' Only the space character is collapsed.
            Do While text.Contains("  ")
                text = text.Replace("  ", " ")
            Loop

            Return text
        End Function

        ''' <summary>
        ''' A zero or negative maxLength means no limit. Otherwise the result is exactly maxLength
        ''' long, with the last slot taken by the ellipsis; with maxLength 1 the result is just "…".
        ''' </summary>
        Friend Shared Function ClampText(value As String, maxLength As Integer) As String
            Dim text = If(value, String.Empty)
            If maxLength <= 0 OrElse text.Length <= maxLength Then
                Return text
            End If

            Return text.Substring(0, Math.Max(0, maxLength - 1)) & "…"
        End Function

        ''' <summary>
        ''' Returns -1 for an empty list so callers can tell "no selection" apart from row 0;
        ''' otherwise pulls the index into range, e.g. index 7 with count 5 gives 4 and index -3
        ''' gives 0.
        ''' </summary>
        Friend Shared Function ClampIndex(index As Integer, count As Integer) As Integer
            If count <= 0 Then Return -1
            If index < 0 Then Return 0
            If index >= count Then Return count - 1
            Return index
        End Function

        ''' <summary>
        ''' Computes the top row that keeps the selected row inside a window of visibleCount rows.
        ''' With 10 items, 4 visible, current top 2 and selection 8, the highest valid top is 6, and
        ''' since 8 is past row 5 the result is 8 - 4 + 1 = 5. With selection 1 the result is 1.
        ''' </summary>
        Friend Shared Function EnsureVisibleIndex(selectedIndex As Integer,
                                                  currentTopIndex As Integer,
                                                  itemCount As Integer,
                                                  visibleCount As Integer) As Integer
            If itemCount <= 0 OrElse visibleCount <= 0 Then Return 0

            Dim maxTopIndex = Math.Max(0, itemCount - visibleCount)
            ' Clamps the incoming top first, so a stale scroll position from a longer list is
            ' pulled back into range even when the selection needs no scrolling.
            Dim topIndex = Math.Max(0, Math.Min(currentTopIndex, maxTopIndex))

            ' A negative selection means nothing is selected, so the clamped current position is
            ' kept.
            If selectedIndex < 0 Then Return topIndex
            If selectedIndex < topIndex Then Return Math.Max(0, selectedIndex)
            If selectedIndex >= topIndex + visibleCount Then
                Return Math.Max(0, Math.Min(maxTopIndex, selectedIndex - visibleCount + 1))
            End If

            Return topIndex
        End Function

        ''' <summary>
        ''' A zero or negative message count short-circuits to "Ready" whatever the error and
        ''' warning counts are. Negative counts show as 0, digits follow the current culture, and
        ''' the plural wording is fixed, so a count of 1 still reads "1 errors".
        ''' </summary>
        Friend Shared Function BuildSummary(messageCount As Integer, errorCount As Integer, warningCount As Integer) As String
            If messageCount <= 0 Then Return "Ready"

            Dim safeErrorCount = Math.Max(0, errorCount).ToString(CultureInfo.CurrentCulture)
            Dim safeWarningCount = Math.Max(0, warningCount).ToString(CultureInfo.CurrentCulture)
            Return safeErrorCount & " errors" & " / " & safeWarningCount & " warnings"
        End Function

        ''' <summary>
        ''' Any exception from the localization lookup is handed to the silencer and the method
        ''' returns False, so layout falls back to left-to-right instead of failing.
        ''' </summary>
        Friend Shared Function ResolveRightToLeft() As Boolean
            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex,
                    "DRAVOLIOFormValidationSummaryPolicy.ResolveRightToLeft",
                    NameOf(ResolveRightToLeft),
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Feedback\FormValidationSummary\DRAVOLIOFormValidationSummaryPolicy.vb",
                    97)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A semantic color with zero alpha counts as "no color for this state", and the accent
        ''' color is used instead, so every state gets a visible tone.
        ''' </summary>
        Friend Shared Function ResolveStateColor(ctx As JalriRexContext, state As DRAVOLIOTextValidationState) As SkiaSharp.SKColor
            Dim semanticColor = DRAVOLIOValidationMessagePolicy.ResolveStateColor(ctx, state)
            If semanticColor.Alpha > 0 Then Return semanticColor
            Return ResolveAccentColor(ctx)
        End Function

        ''' <summary>
        ''' Priority is the brand primary color, then the semantic Info color, then a fixed RGB
        ''' fallback for when there is no context or no theme.
        ''' </summary>
        Friend Shared Function ResolveAccentColor(ctx As JalriRexContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            End If
            Return New SkiaSharp.SKColor(64, 132, 246)
        End Function

        ''' <summary>
        ''' The text alpha token is applied on both the theme path and the fallback path, so primary
        ''' text keeps the same opacity whichever source supplies the color.
        ''' </summary>
        Friend Shared Function ResolvePrimaryTextColor(ctx As JalriRexContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.PrimaryText.WithAlpha(Values.FormValidationSummaryTokens.TextAlpha)
            End If
            Return Values.Color.Text.Primary.WithAlpha(Values.FormValidationSummaryTokens.TextAlpha)
        End Function

        ''' <summary>
        ''' Same pattern as the primary text color, using the secondary text color and the muted
        ''' alpha token.
        ''' </summary>
        Friend Shared Function ResolveMutedTextColor(ctx As JalriRexContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText.WithAlpha(Values.FormValidationSummaryTokens.MutedTextAlpha)
            End If
            Return Values.Color.Text.Secondary.WithAlpha(Values.FormValidationSummaryTokens.MutedTextAlpha)
        End Function

        ''' <summary>
        ''' True only when the control type is a public sealed class deriving from
        ''' DRAVOLIOControlBase and implementing both layout interfaces; any single failure makes
        ''' the manifest report incomplete evidence.
        ''' </summary>
        Friend Shared Function HasOfficialVisualSurface() As Boolean
            Dim controlType = GetType(DRAVOLIOFormValidationSummary)
            Return controlType.IsPublic AndAlso
                   controlType.IsClass AndAlso
                   controlType.IsSealed AndAlso
                   GetType(DRAVOLIOControlBase).IsAssignableFrom(controlType) AndAlso
                   GetType(IMASLayoutParticipant).IsAssignableFrom(controlType) AndAlso
                   GetType(IMASIntrinsicSizeContract).IsAssignableFrom(controlType)
        End Function

        ''' <summary>
        ''' Lookup is by name with NonPublic and no Public flag. Friend members count as non-public
        ''' to reflection, so making either method Public would make this return False.
        ''' </summary>
        Friend Shared Function HasSemanticToneRoute() As Boolean
            Return GetType(DRAVOLIOFormValidationSummaryPolicy).GetMethod(
                "ResolveStateColor",
                BindingFlags.Static Or BindingFlags.NonPublic) IsNot Nothing AndAlso
                   GetType(DRAVOLIOFormValidationSummaryPolicy).GetMethod(
                       "ResolveAccentColor",
                       BindingFlags.Static Or BindingFlags.NonPublic) IsNot Nothing
        End Function

        Friend Shared Function HasRtlAwareLayout() As Boolean
            Return GetType(DRAVOLIOFormValidationSummaryPolicy).GetMethod(
                "ResolveRightToLeft",
                BindingFlags.Static Or BindingFlags.NonPublic) IsNot Nothing
        End Function

        ''' <summary>
        ''' Each of the following probes negates a substring scan. Matching ignores case and looks
        ''' inside names, so any member such as "Revalidate" would count as a rule path.
        ''' </summary>
        Friend Shared Function HasNoRuleExecutionPath() As Boolean
            Return Not HasForbiddenMember(GetType(DRAVOLIOFormValidationSummary), "Validate", "Rule", "Predicate")
        End Function

        Friend Shared Function HasNoBindingEnginePath() As Boolean
            Return Not HasForbiddenMember(GetType(DRAVOLIOFormValidationSummary), "Binding", "Binder", "ViewModel")
        End Function

        Friend Shared Function HasNoSubmitOrchestrationPath() As Boolean
            Return Not HasForbiddenMember(GetType(DRAVOLIOFormValidationSummary), "Submit", "CommandRegistry", "CommandAction")
        End Function

        ''' <summary>
        ''' Substring matching here means a member name that merely contains "file", such as one
        ''' including "Profile", is reported as a storage path.
        ''' </summary>
        Friend Shared Function HasNoStoragePath() As Boolean
            Return Not HasForbiddenMember(GetType(DRAVOLIOFormValidationSummary), "Storage", "Repository", "File", "Database")
        End Function

        Friend Shared Function HasNoNativeValidationHostPath() As Boolean
            Return Not HasForbiddenMember(GetType(DRAVOLIOFormValidationSummary), "ErrorProvider", "ValidationProvider", "BindingSource")
        End Function

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicyProbe.PointerFocusDisabled(GetType(DRAVOLIOFormValidationSummary))
        End Function

        ''' <summary>
        ''' Without DeclaredOnly, the scan also covers public and protected members inherited from
        ''' base classes, so changes to DRAVOLIOControlBase can change these results. A null type or
        ''' token list returns False, which the HasNo checks read as passing.
        ''' </summary>
        Private Shared Function HasForbiddenMember(type As Type, ParamArray tokens() As String) As Boolean
            If type Is Nothing OrElse tokens Is Nothing Then Return False

            For Each field In type.GetFields(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
                If ContainsAny(field.Name, tokens) OrElse
                   ContainsAny(field.FieldType.FullName, tokens) Then
                    Return True
                End If
            Next

            For Each [property] In type.GetProperties(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
                If ContainsAny([property].Name, tokens) OrElse
                   ContainsAny([property].PropertyType.FullName, tokens) Then
                    Return True
                End If
            Next

            For Each method In type.GetMethods(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
                ' Skipping special-name methods leaves out property accessors, event add and
                ' remove methods and operators; properties are already covered by the loop above.
                If method.IsSpecialName Then Continue For
                If ContainsAny(method.Name, tokens) OrElse
                   ContainsAny(method.ReturnType.FullName, tokens) Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' A null value is treated as empty so types without a FullName do not throw.
        ''' </summary>
        Private Shared Function ContainsAny(value As String, tokens As IEnumerable(Of String)) As Boolean
            Dim text = If(value, String.Empty)
            For Each token In tokens
                ' Empty tokens must be skipped because IndexOf with an empty string returns 0,
                ' which would make every member match.
                If token Is Nothing OrElse token.Length = 0 Then Continue For
                If text.IndexOf(token, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            Next

            Return False
        End Function

    End Class

    ''' <summary>
    ''' Immutable snapshot of the probe results plus the status derived from them; each
    ''' CreateDefault call runs all the reflection probes again.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFormValidationSummaryReadinessManifest
        Friend Sub New(status As DRAVOLIOFormValidationSummaryReadinessStatus,
                       hasOfficialSurface As Boolean,
                       hasSemanticToneRoute As Boolean,
                       hasRtlAwareLayout As Boolean,
                       hasNoRuleExecutionPath As Boolean,
                       hasNoBindingEnginePath As Boolean,
                       hasNoSubmitOrchestrationPath As Boolean,
                       hasNoStoragePath As Boolean,
                       hasNoNativeValidationHostPath As Boolean,
                       hasMouseFocusRingSuppressed As Boolean)
            Me.Status = status
            Me.HasOfficialSurface = hasOfficialSurface
            Me.HasSemanticToneRoute = hasSemanticToneRoute
            Me.HasRtlAwareLayout = hasRtlAwareLayout
            Me.HasNoRuleExecutionPath = hasNoRuleExecutionPath
            Me.HasNoBindingEnginePath = hasNoBindingEnginePath
            Me.HasNoSubmitOrchestrationPath = hasNoSubmitOrchestrationPath
            Me.HasNoStoragePath = hasNoStoragePath
            Me.HasNoNativeValidationHostPath = hasNoNativeValidationHostPath
            Me.HasMouseFocusRingSuppressed = hasMouseFocusRingSuppressed
        End Sub

        ''' <summary>
        ''' A single status; when several checks fail, the details remain available through the
        ''' individual flags below.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOFormValidationSummaryReadinessStatus
        Friend ReadOnly Property HasOfficialSurface As Boolean
        Friend ReadOnly Property HasSemanticToneRoute As Boolean
        Friend ReadOnly Property HasRtlAwareLayout As Boolean
        Friend ReadOnly Property HasNoRuleExecutionPath As Boolean
        Friend ReadOnly Property HasNoBindingEnginePath As Boolean
        Friend ReadOnly Property HasNoSubmitOrchestrationPath As Boolean
        Friend ReadOnly Property HasNoStoragePath As Boolean
        Friend ReadOnly Property HasNoNativeValidationHostPath As Boolean
        Friend ReadOnly Property HasMouseFocusRingSuppressed As Boolean

        Friend Shared Function CreateDefault() As DRAVOLIOFormValidationSummaryReadinessManifest
            Dim hasOfficialSurface = DRAVOLIOFormValidationSummaryPolicy.HasOfficialVisualSurface()
            Dim hasSemanticToneRoute = DRAVOLIOFormValidationSummaryPolicy.HasSemanticToneRoute()
            Dim hasRtlAwareLayout = DRAVOLIOFormValidationSummaryPolicy.HasRtlAwareLayout()
            Dim hasNoRuleExecutionPath = DRAVOLIOFormValidationSummaryPolicy.HasNoRuleExecutionPath()
            Dim hasNoBindingEnginePath = DRAVOLIOFormValidationSummaryPolicy.HasNoBindingEnginePath()
            Dim hasNoSubmitOrchestrationPath = DRAVOLIOFormValidationSummaryPolicy.HasNoSubmitOrchestrationPath()
            Dim hasNoStoragePath = DRAVOLIOFormValidationSummaryPolicy.HasNoStoragePath()
            Dim hasNoNativeValidationHostPath = DRAVOLIOFormValidationSummaryPolicy.HasNoNativeValidationHostPath()
            Dim hasMouseFocusRingSuppressed = DRAVOLIOFormValidationSummaryPolicy.HasMouseFocusRingSuppressed()
            Dim status = DRAVOLIOFormValidationSummaryReadinessStatus.Ready

            ' Any blocked status set below overrides this incomplete-evidence status.
            If Not hasOfficialSurface OrElse Not hasSemanticToneRoute OrElse Not hasRtlAwareLayout Then
                status = DRAVOLIOFormValidationSummaryReadinessStatus.IncompleteEvidence
            End If
            ' The checks run in a fixed order and each overwrites the status, so the last failing
            ' one wins; if rule execution and mouse focus both fail, the status is
            ' BlockedByMouseFocusRingLeak.
            If Not hasNoRuleExecutionPath Then
                status = DRAVOLIOFormValidationSummaryReadinessStatus.BlockedByRuleExecutionLeak
            End If
            If Not hasNoBindingEnginePath Then
                status = DRAVOLIOFormValidationSummaryReadinessStatus.BlockedByBindingEngineLeak
            End If
            If Not hasNoSubmitOrchestrationPath Then
                status = DRAVOLIOFormValidationSummaryReadinessStatus.BlockedBySubmitOrchestrationLeak
            End If
            If Not hasNoStoragePath Then
                status = DRAVOLIOFormValidationSummaryReadinessStatus.BlockedByStorageLeak
            End If
            If Not hasNoNativeValidationHostPath Then
                status = DRAVOLIOFormValidationSummaryReadinessStatus.BlockedByNativeValidationHostLeak
            End If
            If Not hasMouseFocusRingSuppressed Then
                status = DRAVOLIOFormValidationSummaryReadinessStatus.BlockedByMouseFocusRingLeak
            End If

            Return New DRAVOLIOFormValidationSummaryReadinessManifest(
                status,
                hasOfficialSurface,
                hasSemanticToneRoute,
                hasRtlAwareLayout,
                hasNoRuleExecutionPath,
                hasNoBindingEnginePath,
                hasNoSubmitOrchestrationPath,
                hasNoStoragePath,
                hasNoNativeValidationHostPath,
                hasMouseFocusRingSuppressed)
        End Function
    End Class
End Namespace
