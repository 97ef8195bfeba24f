' Provides inline clamping helpers that keep layout math in logical units free of NaN and negative
' values. Each helper returns a usable value instead of throwing, so one bad number cannot stop a
' measure or arrange pass.
Option Strict On
Option Explicit On
Imports System.Runtime.CompilerServices
Imports SkiaSharp

Namespace JalriRex.Composition
''' <summary>
''' Shared layout geometry normalization helpers for 176.
''' All internal layout math remains scale-free and operates in logical units.
''' </summary>
Module DRAVOLIOLayoutGeometry

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function SafeNonNegative(ByVal value As Single) As Single
        ' NaN, either infinity and negative values all become 0, so -3 becomes 0 and 12.5 stays
        ' 12.5.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
            Return 0.0F
        End If
        Return value
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function SafeAvailable(ByVal value As Single) As Single
        ' Unlike SafeNonNegative, positive infinity is kept, so an unbounded available size
        ' survives. NaN, negative infinity and negative values still become 0.
        If Single.IsNaN(value) OrElse value < 0.0F Then
            Return 0.0F
        End If
        Return value
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function SafeRect(ByVal value As SKRect) As SKRect
        ' Delegates to DRAVOLIOLayoutContext so rectangles are cleaned by one shared rule.
        Return DRAVOLIOLayoutContext.SafeRect(value)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function SafeSize(ByVal value As SKSize) As SKSize
        Dim w As Single = SafeNonNegative(value.Width)
        Dim h As Single = SafeNonNegative(value.Height)
        If Single.IsInfinity(w) Then w = 0.0F
        If Single.IsInfinity(h) Then h = 0.0F
        Return New SKSize(w, h)
    End Function

End Module
End Namespace
