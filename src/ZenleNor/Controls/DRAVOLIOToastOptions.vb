' Defines the settings a caller builds for a toast notification, along with the assembly-internal
' types that carry a toast's runtime state, hit results, event data and a readiness manifest.
' Settings are built in a chain: every `With…` method mutates the same options instance and
' returns it. Most text, tone, duration and material inputs pass through the static policy class,
' which is the one place that normalizes these values. `DRAVOLIOToastItem` holds the same fields
' plus runtime animation, lifetime and hover or press flags. The policy class also derives
' lifetime fractions and right-to-left detection from an item or its text.
Imports System.Text
Imports ZenleNor.Rendering

Namespace ZenleNor.Controls
    Public NotInheritable Class DRAVOLIOToastOptions
        Public Shared Function Create() As DRAVOLIOToastOptions
            Return New DRAVOLIOToastOptions()
        End Function
        ''' <summary>
        ''' The factory shortcuts call `WithTitle`, then `WithMessage`, then `WithTone` on a fresh
        ''' instance, so all three values are normalized. No shortcut exists for `Neutral`; that
        ''' tone is reachable only through `WithTone`.
        ''' </summary>
        Public Shared Function Info(message As String, Optional title As String = "") As DRAVOLIOToastOptions
            Return Create().WithTitle(title).WithMessage(message).WithTone(DRAVOLIOToastTone.Info)
        End Function
        Public Shared Function Success(message As String, Optional title As String = "") As DRAVOLIOToastOptions
            Return Create().WithTitle(title).WithMessage(message).WithTone(DRAVOLIOToastTone.Success)
        End Function
        Public Shared Function Warning(message As String, Optional title As String = "") As DRAVOLIOToastOptions
            Return Create().WithTitle(title).WithMessage(message).WithTone(DRAVOLIOToastTone.Warning)
        End Function
        Public Shared Function Danger(message As String, Optional title As String = "") As DRAVOLIOToastOptions
            Return Create().WithTitle(title).WithMessage(message).WithTone(DRAVOLIOToastTone.Danger)
        End Function
        ''' <summary>
        ''' Assigning these properties directly bypasses the policy normalization that the matching
        ''' `With…` methods apply. For example, setting `Title = " a  b "` keeps the spaces, while
        ''' `WithTitle(" a  b ")` stores "a b".
        ''' </summary>
        Public Property Title As String = String.Empty
        Public Property Message As String = String.Empty
        Public Property Tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Info
        ''' <summary>
        ''' A value of 0 means no timed lifetime. `ResolveLifetimeFraction` returns 0 for any
        ''' non-positive duration.
        ''' </summary>
        Public Property DurationMs As Integer = 4200
        Public Property Dismissible As Boolean = True
        Public Property ActionText As String = String.Empty
        Public Property ActionCallback As Action = Nothing
        Public Property UndoCallback As Action = Nothing
        Public Property ShowLifetimeBar As Boolean = True
        Public Property SurfaceMaterial As String = "auto"

        ''' <summary>
        ''' Each builder method mutates this instance and returns `Me`, so reusing one options
        ''' object across several toasts shares every change made later.
        ''' </summary>
        Public Function WithTitle(text As String) As DRAVOLIOToastOptions
            Title = DRAVOLIOToastVisualLifecyclePolicy.NormalizeTitle(text)
            Return Me
        End Function
        Public Function WithMessage(text As String) As DRAVOLIOToastOptions
            Message = DRAVOLIOToastVisualLifecyclePolicy.NormalizeMessage(text)
            Return Me
        End Function
        Public Function WithTone(value As DRAVOLIOToastTone) As DRAVOLIOToastOptions
            Tone = DRAVOLIOToastVisualLifecyclePolicy.NormalizeTone(value)
            Return Me
        End Function
        Public Function WithDuration(milliseconds As Integer) As DRAVOLIOToastOptions
            DurationMs = DRAVOLIOToastVisualLifecyclePolicy.NormalizeDurationMs(milliseconds)
            Return Me
        End Function
        ''' <summary>
        ''' Produces the same `DurationMs` as `WithDuration(0)` or any negative value, because
        ''' `NormalizeDurationMs` maps non-positive input to 0.
        ''' </summary>
        Public Function Persistent() As DRAVOLIOToastOptions
            DurationMs = 0
            Return Me
        End Function
        Public Function WithDismissible(Optional value As Boolean = True) As DRAVOLIOToastOptions
            Dismissible = value
            Return Me
        End Function
        Public Function NotDismissible() As DRAVOLIOToastOptions
            Dismissible = False
            Return Me
        End Function
        ''' <summary>
        ''' Only the label text is normalized; the callback is stored as given and may be `Nothing`.
        ''' </summary>
        Public Function WithAction(text As String, callback As Action) As DRAVOLIOToastOptions
            ActionText = DRAVOLIOToastVisualLifecyclePolicy.NormalizeActionText(text)
            ActionCallback = callback
            Return Me
        End Function
        Public Function WithUndo(callback As Action) As DRAVOLIOToastOptions
            UndoCallback = callback
            Return Me
        End Function
        Public Function WithoutUndo() As DRAVOLIOToastOptions
            UndoCallback = Nothing
            Return Me
        End Function
        Public Function WithLifetimeBar(Optional visible As Boolean = True) As DRAVOLIOToastOptions
            ShowLifetimeBar = visible
            Return Me
        End Function
        Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOToastOptions
            SurfaceMaterial = DRAVOLIOToastVisualLifecyclePolicy.NormalizeSurfaceMaterial(materialKey)
            Return Me
        End Function
        Public Function WithoutLifetimeBar() As DRAVOLIOToastOptions
            ShowLifetimeBar = False
            Return Me
        End Function
    End Class
    ''' <summary>
    ''' `ToastId` can only be set through the `Friend` constructor, so only code in this assembly
    ''' creates these arguments.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOToastEventArgs
        Inherits EventArgs
        Public ReadOnly Property ToastId As Integer
        Friend Sub New(toastId As Integer)
            Me.ToastId = toastId
        End Sub
    End Class
    ''' <summary>
    ''' Mutable value type: copies do not share changes made to `ToastId` or `Part`.
    ''' </summary>
    Friend Structure DRAVOLIOToastHitInfo
        Friend Shared ReadOnly Property Empty As DRAVOLIOToastHitInfo
            Get
                Return New DRAVOLIOToastHitInfo() With {.ToastId = 0, .Part = DRAVOLIOToastHitPart.None}
            End Get
        End Property
        Friend ToastId As Integer
        Friend Part As DRAVOLIOToastHitPart
        ''' <summary>
        ''' Any non-positive id or a `None` part counts as empty, so `{ToastId = 5, Part = None}`
        ''' and `{ToastId = 0, Part = &lt;anything&gt;}` are both empty.
        ''' </summary>
        Friend ReadOnly Property IsEmpty As Boolean
            Get
                Return ToastId <= 0 OrElse Part = DRAVOLIOToastHitPart.None
            End Get
        End Property
    End Structure
    ''' <summary>
    ''' Mutable per-toast runtime record. `RemainingMs` is a `Double` so it can be decreased by
    ''' fractional elapsed times. Open and close progress are `Single` values alongside
    ''' whole-millisecond elapsed counters.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOToastItem
        Friend Property Id As Integer
        Friend Property Title As String = String.Empty
        Friend Property Message As String = String.Empty
        Friend Property Tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Info
        Friend Property DurationMs As Integer
        Friend Property RemainingMs As Double
        Friend Property Dismissible As Boolean
        Friend Property ActionText As String = String.Empty
        Friend Property ActionCallback As Action = Nothing
        Friend Property UndoCallback As Action = Nothing
        Friend Property ShowLifetimeBar As Boolean
        Friend Property SurfaceMaterialKey As String = "auto"
        Friend Property OpenProgress As Single = 0F
        Friend Property CloseProgress As Single = 0F
        Friend Property OpenElapsedMs As Integer = 0
        Friend Property CloseElapsedMs As Integer = 0
        Friend Property IsClosing As Boolean = False
        Friend Property IsHovered As Boolean = False
        Friend Property IsActionHovered As Boolean = False
        Friend Property IsActionPressed As Boolean = False
        Friend Property IsUndoHovered As Boolean = False
        Friend Property IsUndoPressed As Boolean = False
        Friend Property IsCloseHovered As Boolean = False
        Friend Property IsClosePressed As Boolean = False
    End Class
    Friend NotInheritable Class DRAVOLIOToastReadinessManifest
        Friend ReadOnly Property Status As DRAVOLIOToastReadinessStatus
        Friend ReadOnly Property HasVisualLifecyclePolicy As Boolean
        Friend ReadOnly Property HasContinuousLifetimePolicy As Boolean
        Friend ReadOnly Property HasFloatRuntimeBoundary As Boolean
        Friend ReadOnly Property HasReducedMotionBoundary As Boolean
        Friend ReadOnly Property PublicToastItemRouteAbsent As Boolean
        Friend ReadOnly Property ParallelToastServiceAbsent As Boolean
        Friend Sub New(status As DRAVOLIOToastReadinessStatus, hasVisualLifecyclePolicy As Boolean, hasContinuousLifetimePolicy As Boolean,
                       hasFloatRuntimeBoundary As Boolean, hasReducedMotionBoundary As Boolean, publicToastItemRouteAbsent As Boolean,
                       parallelToastServiceAbsent As Boolean)
            Me.Status = status
            Me.HasVisualLifecyclePolicy = hasVisualLifecyclePolicy
            Me.HasContinuousLifetimePolicy = hasContinuousLifetimePolicy
            Me.HasFloatRuntimeBoundary = hasFloatRuntimeBoundary
            Me.HasReducedMotionBoundary = hasReducedMotionBoundary
            Me.PublicToastItemRouteAbsent = publicToastItemRouteAbsent
            Me.ParallelToastServiceAbsent = parallelToastServiceAbsent
        End Sub
        ''' <summary>
        ''' Builds the manifest with status `Ready` and all six boolean flags set to `True`.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOToastReadinessManifest
            Return New DRAVOLIOToastReadinessManifest(DRAVOLIOToastReadinessStatus.Ready, True, True, True, True, True, True)
        End Function
    End Class
    ''' <summary>
    ''' Static-only policy; the private constructor prevents instances. It clamps sizes to the
    ''' upper-bound constants and normalizes text and tone.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOToastVisualLifecyclePolicy
        Friend Const DefaultMessageText As String = "Toast"
        Friend Const MaxVisibleUpperBound As Integer = 8
        Friend Const MaxQueueUpperBound As Integer = 64
        Friend Const MaxDurationMs As Integer = 60000
        Private Sub New()
        End Sub
        Friend Shared Function NormalizeTitle(value As String) As String
            Return NormalizeText(value, String.Empty)
        End Function
        Friend Shared Function NormalizeMessage(value As String) As String
            Return NormalizeText(value, String.Empty)
        End Function
        ''' <summary>
        ''' Falls back to "Toast" only when both parts normalize to empty. When a title is present,
        ''' an empty message stays empty: title "Saved" with message "  " returns "".
        ''' </summary>
        Friend Shared Function ResolveMessageText(title As String, message As String) As String
            Dim normalizedTitle As String = NormalizeTitle(title)
            Dim normalizedMessage As String = NormalizeMessage(message)
            If normalizedTitle.Length = 0 AndAlso normalizedMessage.Length = 0 Then Return DefaultMessageText
            Return normalizedMessage
        End Function
        Friend Shared Function NormalizeActionText(value As String) As String
            Return NormalizeText(value, String.Empty)
        End Function
        Friend Shared Function NormalizeText(value As String, fallback As String) As String
            Dim source As String = If(value, String.Empty)
            If source.Length = 0 Then Return If(fallback, String.Empty)
            Dim builder As New StringBuilder(source.Length)
            Dim lastWasWhitespace As Boolean = False
            For Each character As Char In source
                ' `IsControl` is tested before `IsWhiteSpace` because tab, LF and CR are both.
                ' They must take this branch so that other control whitespace is removed rather
                ' than turned into a space.
                If Char.IsControl(character) Then
                    If (character = ControlChars.Tab OrElse character = ControlChars.Lf OrElse character = ControlChars.Cr) AndAlso Not lastWasWhitespace Then
                        builder.Append(" "c)
                        lastWasWhitespace = True
                    End If
                ElseIf Char.IsWhiteSpace(character) Then
                    If Not lastWasWhitespace Then
                        builder.Append(" "c)
                        lastWasWhitespace = True
                    End If
                Else
                    builder.Append(character)
                    lastWasWhitespace = False
                End If
            Next
            Dim result As String = builder.ToString().Trim()
            Return If(result.Length = 0, If(fallback, String.Empty), result)
        End Function
        ''' <summary>
        ''' Any value outside the five listed members, such as an integer cast to the enum, is
        ''' mapped to `Info`.
        ''' </summary>
        Friend Shared Function NormalizeTone(value As DRAVOLIOToastTone) As DRAVOLIOToastTone
            Select Case value
                Case DRAVOLIOToastTone.Info,
                     DRAVOLIOToastTone.Success,
                     DRAVOLIOToastTone.Warning,
                     DRAVOLIOToastTone.Danger,
                     DRAVOLIOToastTone.Neutral
                    Return value
                Case Else
                    Return DRAVOLIOToastTone.Info
            End Select
        End Function
        ''' <summary>
        ''' Non-positive input gives 0, meaning persistent, and anything above `MaxDurationMs` is
        ''' capped: 90000 gives 60000, -5 gives 0.
        ''' </summary>
        Friend Shared Function NormalizeDurationMs(value As Integer) As Integer
            If value <= 0 Then Return 0
            Return Math.Min(MaxDurationMs, value)
        End Function
        ''' <summary>
        ''' Clamps to the range 1 through `MaxVisibleUpperBound`, so 0 gives 1 and 20 gives 8.
        ''' </summary>
        Friend Shared Function NormalizeMaxVisible(value As Integer) As Integer
            Return Math.Max(1, Math.Min(MaxVisibleUpperBound, value))
        End Function
        ''' <summary>
        ''' Unlike the visible count, the queue may be 0; the range is 0 through
        ''' `MaxQueueUpperBound`, so -3 gives 0 and 100 gives 64.
        ''' </summary>
        Friend Shared Function NormalizeMaxQueue(value As Integer) As Integer
            Return Math.Max(0, Math.Min(MaxQueueUpperBound, value))
        End Function
        Friend Shared Function NormalizeSurfaceMaterial(value As String) As String
            Return DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
        End Function
        Friend Shared Function ShouldPauseLifetime(item As DRAVOLIOToastItem) As Boolean
            Return False
        End Function
        ''' <summary>
        ''' Returns False for a null or closing item; otherwise the result is the negation of
        ''' `ShouldPauseLifetime`.
        ''' </summary>
        Friend Shared Function ShouldAdvanceLifetime(item As DRAVOLIOToastItem) As Boolean
            If item Is Nothing OrElse item.IsClosing Then Return False
            Return Not ShouldPauseLifetime(item)
        End Function
        ''' <summary>
        ''' Returns remaining time as a share of the total, clamped to 0..1. For example, 2100 of
        ''' 4200 ms gives 0.5, and a negative remainder after overshoot gives 0. Persistent items,
        ''' and a `NaN` `RemainingMs`, give 0.
        ''' </summary>
        Friend Shared Function ResolveLifetimeFraction(item As DRAVOLIOToastItem) As Single
            If item Is Nothing OrElse item.DurationMs <= 0 Then Return 0.0F
            Dim fraction As Double = item.RemainingMs / Math.Max(1.0R, item.DurationMs)
            If Double.IsNaN(fraction) OrElse Double.IsInfinity(fraction) Then Return 0.0F
            Return CSng(Math.Max(0.0R, Math.Min(1.0R, fraction)))
        End Function
        ''' <summary>
        ''' True if either string contains a character in the ranges checked by `ContainsRtlText`;
        ''' null or empty strings count as false.
        ''' </summary>
        Friend Shared Function ResolveTextIsRtl(title As String, message As String) As Boolean
            Return ContainsRtlText(title) OrElse ContainsRtlText(message)
        End Function
        Friend Shared Function HasContinuousLifetimePolicy() As Boolean
            Return True
        End Function
        Friend Shared Function HasFloatRuntimeBoundary() As Boolean
            Return True
        End Function
        Friend Shared Function HasNoParallelToastServiceRoute() As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Scans UTF-16 code units one at a time and returns on the first match.
        ''' </summary>
        Private Shared Function ContainsRtlText(value As String) As Boolean
            If String.IsNullOrEmpty(value) Then Return False
            For Each character As Char In value
                Select Case Convert.ToInt32(character)
                    Case &H590I To &H8FFI, &HFB1DI To &HFDFFI, &HFE70I To &HFEFFI
                        Return True
                End Select
            Next
            Return False
        End Function
    End Class
End Namespace
