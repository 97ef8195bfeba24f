' Holds the string keys of the known surface frame styles and tests whether a given key is one of
' them.
Option Strict On
Option Explicit On
Option Infer On

Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOSurfaceFrameIds

        Friend Const PlatformDefault As String = "platform.default"
        Friend Const SoftMist As String = "frame.soft-mist"
        Friend Const FrostedGlass As String = "frame.frosted-glass"
        Friend Const CrystalIce As String = "frame.crystal-ice"
        Friend Const WarmPaper As String = "frame.warm-paper"
        Friend Const GraphiteMetal As String = "frame.graphite-metal"

        Private Sub New()
        End Sub

        Friend Shared Function IsKnownFrameKey(frameKey As String) As Boolean
            ' Null becomes empty and surrounding whitespace is trimmed, so " FRAME.SOFT-MIST "
            ' matches SoftMist; blank input returns False.
            Dim normalized As String = If(frameKey, String.Empty).Trim()

            If normalized.Length = 0 Then
                Return False
            End If

            ' The key is compared ordinally and case-insensitively against each of the six
            ' constants, and a new frame constant has to be added to this chain to be recognised.
            Return String.Equals(normalized, PlatformDefault, StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(normalized, SoftMist, StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(normalized, FrostedGlass, StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(normalized, CrystalIce, StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(normalized, WarmPaper, StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(normalized, GraphiteMetal, StringComparison.OrdinalIgnoreCase)
        End Function

    End Class
End Namespace
