' Describes how one axis of a layout item gets its size. A policy is immutable and can only be
' created through the shared factories, because the constructor is private. Each factory fixes the
' kind and a clamped value, and -1 marks slots the kind does not use. ResolvePreferred turns a
' measured size into the axis size: Fixed and Min change it, while Auto, Preferred and Fill pass
' the cleaned measured value through. Containers use IsFill to find items that take the leftover
' space. HasInvalidValues is read by node validation to report bad input.
Option Strict On
Option Explicit On
Imports System.Runtime.CompilerServices

Namespace JalriRex.Composition
Public Enum DRAVOLIOSizePolicyKind
    [Auto] = 0
    Preferred = 1
    Fixed = 2
    Fill = 3
    Min = 4
End Enum

Public NotInheritable Class DRAVOLIOSizePolicy

    Private ReadOnly _Kind As DRAVOLIOSizePolicyKind
    Private ReadOnly _Value As Single
    Private ReadOnly _Minimum As Single
    Private ReadOnly _Maximum As Single
    ''' <summary>
    ''' True when any raw constructor argument was invalid before clamping. It is exposed as
    ''' HasInvalidValues.
    ''' </summary>
    Private ReadOnly _hasInvalidSpacing As Boolean

    Public ReadOnly Property Kind As DRAVOLIOSizePolicyKind
        Get
            Return _Kind
        End Get
    End Property

    Public ReadOnly Property Value As Single
        Get
            Return _Value
        End Get
    End Property

    Public ReadOnly Property Minimum As Single
        Get
            Return _Minimum
        End Get
    End Property

    Public ReadOnly Property Maximum As Single
        Get
            Return _Maximum
        End Get
    End Property

    Public ReadOnly Property HasInvalidValues As Boolean
        Get
            Return _hasInvalidSpacing
        End Get
    End Property

    Private Sub New(ByVal policyKind As DRAVOLIOSizePolicyKind,
                    ByVal policyValue As Single,
                    ByVal minValue As Single,
                    ByVal maxValue As Single)
        _Kind = policyKind
        ' Records whether any raw argument was NaN, infinite or negative (other than the -1 unused-slot
        ' marker) before clamping; ValidatePolicy reports it as an error.
        _hasInvalidSpacing = Single.IsNaN(policyValue) OrElse Single.IsInfinity(policyValue) OrElse (policyValue < 0.0F AndAlso policyValue <> -1.0F) OrElse
                             Single.IsNaN(minValue) OrElse Single.IsInfinity(minValue) OrElse (minValue < 0.0F AndAlso minValue <> -1.0F) OrElse
                             Single.IsNaN(maxValue) OrElse Single.IsInfinity(maxValue) OrElse (maxValue < 0.0F AndAlso maxValue <> -1.0F)

        ' The values are clamped only after the flag is computed, so -1 markers are stored as 0.
        ' Minimum and Maximum therefore read 0 for every shown factory.
        _Value = SafeNonNegative(policyValue)
        _Minimum = SafeNonNegative(minValue)
        _Maximum = SafeNonNegative(maxValue)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Shared Function SafeNonNegative(ByVal value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
            Return 0.0F
        Else
            Return value
        End If
    End Function

    Public Shared Function Automatic() As DRAVOLIOSizePolicy
        Return New DRAVOLIOSizePolicy(DRAVOLIOSizePolicyKind.Auto, -1.0F, -1.0F, -1.0F)
    End Function

    Public Shared Function Preferred() As DRAVOLIOSizePolicy
        Return New DRAVOLIOSizePolicy(DRAVOLIOSizePolicyKind.Preferred, -1.0F, -1.0F, -1.0F)
    End Function

    ''' <summary>
    ''' A NaN or negative value becomes 0, and a Fixed policy with 0 falls back to the measured size
    ''' in ResolvePreferred.
    ''' </summary>
    Public Shared Function FixedValue(ByVal value As Single) As DRAVOLIOSizePolicy
        Return New DRAVOLIOSizePolicy(DRAVOLIOSizePolicyKind.Fixed, SafeNonNegative(value), -1.0F, -1.0F)
    End Function

    Public Shared Function FillValue() As DRAVOLIOSizePolicy
        Return New DRAVOLIOSizePolicy(DRAVOLIOSizePolicyKind.Fill, -1.0F, -1.0F, -1.0F)
    End Function

    Public Shared Function MinimumValue(ByVal value As Single) As DRAVOLIOSizePolicy
        Return New DRAVOLIOSizePolicy(DRAVOLIOSizePolicyKind.Min, SafeNonNegative(value), -1.0F, -1.0F)
    End Function

    ''' <summary>
    ''' A measured value that is not finite and positive counts as 0. For example, Fixed(120) with
    ''' 80 gives 120, Fixed(0) with 80 gives 80, Min(50) with 30 gives 50, and Min(50) with NaN
    ''' gives 50.
    ''' </summary>
    Public Function ResolvePreferred(ByVal preferredValue As Single) As Single
        Dim safePreferred As Single = 0.0F
        If Not Single.IsNaN(preferredValue) AndAlso Not Single.IsInfinity(preferredValue) AndAlso preferredValue > 0.0F Then
            safePreferred = preferredValue
        End If

        Select Case Kind
            Case DRAVOLIOSizePolicyKind.Fixed
                Return If(Value > 0.0F, Value, safePreferred)
            Case DRAVOLIOSizePolicyKind.Min
                Return Math.Max(Value, safePreferred)
            Case Else
                Return safePreferred
        End Select
    End Function

    ''' <summary>
    ''' Fill only marks the item; ResolvePreferred still returns the measured size for it.
    ''' </summary>
    Public Function IsFill() As Boolean
        Return Kind = DRAVOLIOSizePolicyKind.Fill
    End Function

End Class
End Namespace
