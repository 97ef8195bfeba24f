' Holds the value types and helpers that sizing relies on: margins, per-axis size policies and a
' measurer that turns a control into a preferred or minimum size. Every public number passes
' through sanitizers that map NaN, infinity and negatives to zero (or, for a policy's Max, keep
' positive infinity as "unbounded"). Invalid input is therefore absorbed instead of thrown, and
' HasInvalidValues exists so callers can still detect and report it. The measurer tries a layout
' participant first, then the control's current bounds, then a fixed table by type name, and
' records a diagnostic warning only in that last case.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports SkiaSharp
Imports JalriRex.Controls
Imports JalriRex.Theming

Namespace JalriRex.Composition

    ''' <summary>
    ''' Being a structure, a Nothing or default thickness is all zeros, which is what
    ''' DRAVOLIOLayoutItem receives when no margin is given.
    ''' </summary>
    Public Structure DRAVOLIOLayoutThickness
        Public ReadOnly Property Left As Single
        Public ReadOnly Property Top As Single
        Public ReadOnly Property Right As Single
        Public ReadOnly Property Bottom As Single

        Public Sub New(left As Single, top As Single, right As Single, bottom As Single)
            Me.Left = left
            Me.Top = top
            Me.Right = right
            Me.Bottom = bottom
        End Sub

        Public ReadOnly Property Horizontal As Single
            Get
                ' Invalid sides count as zero rather than poisoning the sum; for example Left = -5
                ' and Right = 10 give Horizontal = 10.
                Return SafeValue(Left) + SafeValue(Right)
            End Get
        End Property

        Public ReadOnly Property Vertical As Single
            Get
                Return SafeValue(Top) + SafeValue(Bottom)
            End Get
        End Property

        ''' <summary>
        ''' Lets callers report bad margins even though Horizontal and Vertical already silently
        ''' zeroed them.
        ''' </summary>
        Friend ReadOnly Property HasInvalidValues As Boolean
            Get
                Return IsInvalid(Left) OrElse IsInvalid(Top) OrElse IsInvalid(Right) OrElse IsInvalid(Bottom)
            End Get
        End Property

        Friend Shared Function SafeValue(value As Single) As Single
            If IsInvalid(value) Then Return 0.0F
            Return value
        End Function

        Friend Shared Function IsInvalid(value As Single) As Boolean
            ' Negative infinity is caught by both the infinity test and the sign test, so any
            ' non-finite or negative side is rejected.
            Return Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F
        End Function

        Public Shared Function None() As DRAVOLIOLayoutThickness
            Return New DRAVOLIOLayoutThickness(0.0F, 0.0F, 0.0F, 0.0F)
        End Function

        Public Shared Function All(value As Single) As DRAVOLIOLayoutThickness
            Return New DRAVOLIOLayoutThickness(value, value, value, value)
        End Function

        Public Shared Function Symmetric(horizontal As Single, vertical As Single) As DRAVOLIOLayoutThickness
            Return New DRAVOLIOLayoutThickness(horizontal, vertical, horizontal, vertical)
        End Function
    End Structure

    ''' <summary>
    ''' Describes how one axis of an item is sized. The Kind decides which of Value, Min, Max and
    ''' Weight matter; the others keep the neutral defaults the factories give them, 0 or positive
    ''' infinity.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOSizePolicy
        Public ReadOnly Property Kind As DRAVOLIOSizePolicyKind
        Public ReadOnly Property Value As Single
        Public ReadOnly Property Min As Single
        Public ReadOnly Property Max As Single
        Public ReadOnly Property Weight As Single

        Private Sub New(kind As DRAVOLIOSizePolicyKind, value As Single, min As Single, max As Single, weight As Single)
            Me.Kind = kind
            Me.Value = value
            Me.Min = min
            Me.Max = max
            Me.Weight = weight
        End Sub

        Public Shared Function Auto() As DRAVOLIOSizePolicy
            Return New DRAVOLIOSizePolicy(DRAVOLIOSizePolicyKind.Auto, 0.0F, 0.0F, Single.PositiveInfinity, 0.0F)
        End Function

        ''' <summary>
        ''' A weight that is not finite and positive is not rejected here; HasInvalidValues flags it
        ''' and SafeWeight substitutes 1.
        ''' </summary>
        Public Shared Function Fill(Optional weight As Single = 1.0F) As DRAVOLIOSizePolicy
            Return New DRAVOLIOSizePolicy(DRAVOLIOSizePolicyKind.Fill, 0.0F, 0.0F, Single.PositiveInfinity, weight)
        End Function

        Public Shared Function Fixed(value As Single) As DRAVOLIOSizePolicy
            Return New DRAVOLIOSizePolicy(DRAVOLIOSizePolicyKind.Fixed, value, 0.0F, Single.PositiveInfinity, 0.0F)
        End Function

        Public Shared Function Range(Optional min As Single = 0.0F, Optional max As Single = Single.PositiveInfinity) As DRAVOLIOSizePolicy
            Return New DRAVOLIOSizePolicy(DRAVOLIOSizePolicyKind.Range, 0.0F, min, max, 0.0F)
        End Function

        Public Shared Function Stretch() As DRAVOLIOSizePolicy
            Return New DRAVOLIOSizePolicy(DRAVOLIOSizePolicyKind.Stretch, 0.0F, 0.0F, Single.PositiveInfinity, 0.0F)
        End Function

        ''' <summary>
        ''' Checks only the fields that the current Kind uses. Auto and Stretch have no inputs and
        ''' are never invalid. A Range may have Max = positive infinity, but not NaN, negative
        ''' infinity or a Max below Min.
        ''' </summary>
        Friend ReadOnly Property HasInvalidValues As Boolean
            Get
                Select Case Kind
                    Case DRAVOLIOSizePolicyKind.Fixed
                        Return IsInvalidNonNegative(Value)
                    Case DRAVOLIOSizePolicyKind.Fill
                        Return Not IsFinitePositive(Weight)
                    Case DRAVOLIOSizePolicyKind.Range
                        Return IsInvalidNonNegative(Min) OrElse Single.IsNaN(Max) OrElse Single.IsNegativeInfinity(Max) OrElse Max < Min
                    Case Else
                        Return False
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Fixed ignores the measured value entirely. Range clamps it, so Range(10, 50) turns 80
        ''' into 50 and NaN into 0, which then rises to 10. Auto, Stretch and Fill just pass the
        ''' sanitized measured value through.
        ''' </summary>
        Friend Function ResolvePreferred(currentValue As Single) As Single
            Select Case Kind
                Case DRAVOLIOSizePolicyKind.Fixed
                    Return SanitizeNonNegative(Value)
                Case DRAVOLIOSizePolicyKind.Range
                    Return Clamp(SanitizeNonNegative(currentValue), Min, Max)
                Case DRAVOLIOSizePolicyKind.Stretch
                    Return SanitizeNonNegative(currentValue)
                Case Else
                    Return SanitizeNonNegative(currentValue)
            End Select
        End Function

        ''' <summary>
        ''' Gives Fill distribution a usable weight even for a bad policy, so one invalid item
        ''' cannot produce NaN shares for its siblings.
        ''' </summary>
        Friend Function SafeWeight() As Single
            If Not IsFinitePositive(Weight) Then Return 1.0F
            Return Weight
        End Function

        Friend Shared Function SanitizeNonNegative(value As Single) As Single
            If IsInvalidNonNegative(value) Then Return 0.0F
            Return value
        End Function

        Friend Shared Function IsInvalidNonNegative(value As Single) As Boolean
            Return Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F
        End Function

        Friend Shared Function IsFinitePositive(value As Single) As Boolean
            Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value) AndAlso value > 0.0F
        End Function

        ''' <summary>
        ''' Never throws on a reversed or invalid range. A Max that is NaN or below Min collapses to
        ''' Min, so Clamp(5, 10, 3) returns 10. An infinite Max leaves the value bounded only from
        ''' below.
        ''' </summary>
        Friend Shared Function Clamp(value As Single, min As Single, max As Single) As Single
            Dim safeValue As Single = SanitizeNonNegative(value)
            Dim safeMin As Single = SanitizeNonNegative(min)
            Dim safeMax As Single = max

            If Single.IsNaN(safeMax) OrElse safeMax < safeMin Then safeMax = safeMin
            If Single.IsPositiveInfinity(safeMax) Then Return Math.Max(safeMin, safeValue)
            If Single.IsNegativeInfinity(safeMax) Then safeMax = safeMin
            Return Math.Min(Math.Max(safeValue, safeMin), safeMax)
        End Function
    End Class

    ''' <summary>
    ''' Stateless helper with a private constructor; only the shared members are meant to be called.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOControlLayoutMeasurer

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A participant's answer is used only if both dimensions are positive. Otherwise the
        ''' control's current bounds are tried, and only when those also lack area does the per-type
        ''' fallback apply, which is the one path that logs a warning.
        ''' </summary>
        Public Shared Function MeasurePreferred(
        control As ControlsBase,
        available As SKSize,
        context As DRAVOLIOLayoutMeasureContext
    ) As SKSize

            If control Is Nothing Then Return SKSize.Empty

            Dim participant = TryCast(control, IMASLayoutParticipant)
            If participant IsNot Nothing Then

                ' EnsureContext guarantees the participant never receives Nothing, even when the
                ' caller passed no context.
                Dim preferred =
                SanitizeSize(
                    participant.GetPreferredLayoutSize(
                        EnsureContext(available, context)
                    )
                )

                If HasUsableArea(preferred) Then
                    Return preferred
                End If

            End If

            Dim boundsSize = SizeFromBounds(control.BoundsLogical)
            If HasUsableArea(boundsSize) Then
                Return boundsSize
            End If

            Dim fallback = GetFallbackPreferredSize(control)
            ' When the caller passed no context, this warning is dropped, because the context
            ' built by EnsureContext is not kept.
            AddFallbackDiagnostic(control, fallback, context)
            Return fallback

        End Function

        ''' <summary>
        ''' Non-participants report a zero minimum, so only IMASLayoutParticipant controls can
        ''' resist shrinking.
        ''' </summary>
        Public Shared Function MeasureMin(control As ControlsBase, available As SKSize, context As DRAVOLIOLayoutMeasureContext) As SKSize
            If control Is Nothing Then Return SKSize.Empty

            Dim participant = TryCast(control, IMASLayoutParticipant)
            If participant IsNot Nothing Then
                Return SanitizeSize(participant.GetMinLayoutSize(EnsureContext(available, context)))
            End If

            Return SKSize.Empty
        End Function

        Private Shared Function EnsureContext(available As SKSize, context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOLayoutMeasureContext
            If context IsNot Nothing Then Return context
            Return New DRAVOLIOLayoutMeasureContext(available, Nothing, Nothing)
        End Function

        Private Shared Function SizeFromBounds(bounds As SKRect) As SKSize
            If bounds.IsEmpty Then Return SKSize.Empty
            ' A rectangle with inverted edges yields a negative width that is sanitized to 0, so
            ' HasUsableArea then rejects it.
            Return SanitizeSize(New SKSize(bounds.Width, bounds.Height))
        End Function

        Private Shared Function HasUsableArea(size As SKSize) As Boolean
            Return size.Width > 0.0F AndAlso size.Height > 0.0F
        End Function

        Friend Shared Function SanitizeSize(size As SKSize) As SKSize
            Return New SKSize(SanitizeLength(size.Width), SanitizeLength(size.Height))
        End Function

        Friend Shared Function SanitizeLength(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

        ''' <summary>
        ''' The match uses the runtime type's short name only, so a subclass with its own name falls
        ''' to the 100 x 32 default even if its base is listed.
        ''' </summary>
        Private Shared Function GetFallbackPreferredSize(control As ControlsBase) As SKSize
            Select Case control.GetType().Name
                Case "DRAVOLIOButton", "DRAVOLIOMenuButton"
                    Return New SKSize(120.0F, 44.0F)
                Case "DRAVOLIOLabel"
                    Return New SKSize(120.0F, 28.0F)
                Case "DRAVOLIOTextBox", "DRAVOLIOPasswordTextBox", "DRAVOLIOSearchTextBox", "DRAVOLIOPathTextBox", "DRAVOLIONumericTextBox", "DRAVOLIOMultilineTextBox"
                    Return New SKSize(180.0F, 44.0F)
                Case "DRAVOLIOComboBox"
                    Return New SKSize(180.0F, 44.0F)
                Case "DRAVOLIOCheckBox", "DRAVOLIORadioButton", "DRAVOLIOToggleSwitch"
                    Return New SKSize(120.0F, 32.0F)
                Case "DRAVOLIOListBox", "DRAVOLIOListView", "DRAVOLIOTreeView"
                    Return New SKSize(240.0F, 180.0F)
                Case "DRAVOLIOColorPicker"
                    Return New SKSize(320.0F, 360.0F)
                Case Else
                    Return New SKSize(100.0F, 32.0F)
            End Select
        End Function

        Private Shared Sub AddFallbackDiagnostic(control As ControlsBase, fallback As SKSize, context As DRAVOLIOLayoutMeasureContext)
            If context Is Nothing OrElse context.Diagnostics Is Nothing Then Return

            ' A blank control name falls back to the type name so the warning still identifies
            ' something.
            Dim controlIdentity = If(String.IsNullOrWhiteSpace(control.Name), control.GetType().Name, control.Name)
            context.Diagnostics.AddWarning(
                "DRAVOLIOLayout.AutoFallbackSize",
                "Auto layout used a centralized fallback size because the control did not provide a reliable preferred size.",
                "Control=" & controlIdentity & "; " &
                "Type=" & control.GetType().Name & "; " &
                "Size=" & fallback.Width.ToString(CultureInfo.InvariantCulture) & "x" & fallback.Height.ToString(CultureInfo.InvariantCulture))
        End Sub
    End Class

End Namespace
