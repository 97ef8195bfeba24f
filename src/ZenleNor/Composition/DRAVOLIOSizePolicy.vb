' Describes how a layout slot's size is decided, as an immutable policy of one kind (Auto, Fill,
' Fixed, Range or Stretch) built only through the shared factory functions. HasInvalidValues lets
' a caller check and report bad inputs before layout runs. ResolvePreferred turns a measured
' current size into a preferred size and never throws. The shared helpers turn NaN, infinite or
' negative numbers into zero, so every resolved size comes out finite and non-negative.
Imports System.ComponentModel

Namespace ZenleNor.Composition
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOSizePolicy
        Friend ReadOnly Property Kind As DRAVOLIOSizePolicyKind
        Friend ReadOnly Property Value As Single
        Friend ReadOnly Property Min As Single
        Friend ReadOnly Property Max As Single
        Friend ReadOnly Property Weight As Single

        ''' <summary>
        ''' The constructor is private, so each instance comes from a factory; every factory sets
        ''' the fields its kind ignores to zero and sets Max to positive infinity.
        ''' </summary>
        Private Sub New(kind As DRAVOLIOSizePolicyKind, value As Single, min As Single, max As Single, weight As Single)
            Me._Kind = kind
            Me._Value = value
            Me._Min = min
            Me._Max = max
            Me._Weight = weight
        End Sub

        Friend Shared Function Auto() As DRAVOLIOSizePolicy
            Return New DRAVOLIOSizePolicy(DRAVOLIOSizePolicyKind.Auto, 0.0F, 0.0F, Single.PositiveInfinity, 0.0F)
        End Function

        ''' <summary>
        ''' The weight is not checked here; HasInvalidValues flags a zero, negative or non-finite
        ''' weight, and SafeWeight falls back to 1.
        ''' </summary>
        Friend Shared Function Fill(Optional weight As Single = 1.0F) As DRAVOLIOSizePolicy
            Return New DRAVOLIOSizePolicy(DRAVOLIOSizePolicyKind.Fill, 0.0F, 0.0F, Single.PositiveInfinity, weight)
        End Function

        Friend Shared Function Fixed(value As Single) As DRAVOLIOSizePolicy
            Return New DRAVOLIOSizePolicy(DRAVOLIOSizePolicyKind.Fixed, value, 0.0F, Single.PositiveInfinity, 0.0F)
        End Function

        ''' <summary>
        ''' Inverted bounds are accepted, as in Range(10, 5); HasInvalidValues reports them, and
        ''' Clamp then collapses the maximum onto the minimum.
        ''' </summary>
        Friend Shared Function Range(Optional min As Single = 0.0F, Optional max As Single = Single.PositiveInfinity) As DRAVOLIOSizePolicy
            Return New DRAVOLIOSizePolicy(DRAVOLIOSizePolicyKind.Range, 0.0F, min, max, 0.0F)
        End Function

        Friend Shared Function Stretch() As DRAVOLIOSizePolicy
            Return New DRAVOLIOSizePolicy(DRAVOLIOSizePolicyKind.Stretch, 0.0F, 0.0F, Single.PositiveInfinity, 0.0F)
        End Function

        ''' <summary>
        ''' Auto and Stretch are never invalid. For Range, Max may be positive infinity (no upper
        ''' bound) but not NaN or negative infinity.
        ''' </summary>
        Friend ReadOnly Property HasInvalidValues As Boolean
            Get
                Select Case Me.Kind
                    Case DRAVOLIOSizePolicyKind.Fixed
                        Return IsInvalidNonNegative(Me.Value)

                    Case DRAVOLIOSizePolicyKind.Fill
                        Return Not IsFinitePositive(Me.Weight)

                    Case DRAVOLIOSizePolicyKind.Range
                        Return IsInvalidNonNegative(Me.Min) OrElse Single.IsNaN(Me.Max) OrElse Single.IsNegativeInfinity(Me.Max) OrElse Me.Max < Me.Min

                    Case Else
                        Return False
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Only Fixed ignores the current value. Auto and Fill fall to Case Else and return the
        ''' sanitized current value, and Fill's weight plays no part here. Example with Range(10,
        ''' 50): a current value of 80 gives 50, while -3 or NaN is first turned into 0 and then
        ''' raised to 10.
        ''' </summary>
        Friend Function ResolvePreferred(currentValue As Single) As Single
            Select Case Me.Kind
                Case DRAVOLIOSizePolicyKind.Fixed
                    Return SanitizeNonNegative(Me.Value)

                Case DRAVOLIOSizePolicyKind.Range
                    Return Clamp(SanitizeNonNegative(currentValue), Me.Min, Me.Max)

                Case DRAVOLIOSizePolicyKind.Stretch
                    Return SanitizeNonNegative(currentValue)

                Case Else
                    Return SanitizeNonNegative(currentValue)
            End Select
        End Function

        ''' <summary>
        ''' Fill(0) or Fill(Single.NaN) yields 1, so a caller that divides space by weight always
        ''' gets a finite positive share.
        ''' </summary>
        Friend Function SafeWeight() As Single
            If Not IsFinitePositive(Me.Weight) Then
                Return 1.0F
            End If

            Return Me.Weight
        End Function

        Friend Shared Function SanitizeNonNegative(value As Single) As Single
            If IsInvalidNonNegative(value) Then
                Return 0.0F
            End If

            Return value
        End Function

        ''' <summary>
        ''' Both infinities count as invalid, so a size of positive infinity also sanitizes to zero.
        ''' </summary>
        Friend Shared Function IsInvalidNonNegative(value As Single) As Boolean
            Return Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F
        End Function

        Friend Shared Function IsFinitePositive(value As Single) As Boolean
            Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value) AndAlso value > 0.0F
        End Function

        ''' <summary>
        ''' The value and min are sanitized, and a NaN max, or one below min, collapses to min.
        ''' Example: Clamp(7, 10, 4) moves max from 4 up to 10 and returns 10. A positive-infinity
        ''' max means there is no upper bound.
        ''' </summary>
        Friend Shared Function Clamp(value As Single, min As Single, max As Single) As Single
            Dim safeValue As Single = SanitizeNonNegative(value)
            Dim safeMin As Single = SanitizeNonNegative(min)
            Dim safeMax As Single = max

            If Single.IsNaN(safeMax) OrElse safeMax < safeMin Then
                safeMax = safeMin
            End If

            If Single.IsPositiveInfinity(safeMax) Then
                Return Math.Max(safeMin, safeValue)
            End If

            If Single.IsNegativeInfinity(safeMax) Then
                safeMax = safeMin
            End If

            Return Math.Min(Math.Max(safeValue, safeMin), safeMax)
        End Function

    End Class
End Namespace
