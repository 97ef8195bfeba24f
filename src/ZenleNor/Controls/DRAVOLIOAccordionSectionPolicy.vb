' Shared helpers that clamp accordion section inputs (title, section count, which section stays
' open, vertical placement), plus four constant route flags.
' DRAVOLIOAccordionReadinessManifest.CreateCurrent reads these flags when it builds its readiness
' result.
Imports System

Namespace ZenleNor.Controls

    ''' <summary>
    ''' Pure contract policy for future Accordion sections built from DRAVOLIOExpander disclosure.
    ''' This is intentionally limited to type/state/layout vocabulary and non-visual rules.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAccordionSectionPolicy

        Private Sub New()
        End Sub

        Friend Shared Function NormalizeSectionTitle(value As String) As String
            ' A null title is treated as empty, and surrounding whitespace is trimmed before any
            ' length check. A blank title becomes "Details", and anything longer than 72
            ' characters is cut to its first 72.
            Dim normalized As String = If(value, String.Empty).Trim()
            If normalized.Length = 0 Then Return "Details"
            If normalized.Length > 72 Then Return normalized.Substring(0, 72)
            Return normalized
        End Function

        Friend Shared Function NormalizeAllowMultiple(value As Boolean) As Boolean
            Return value
        End Function

        Friend Shared Function NormalizeSectionCount(count As Integer) As Integer
            ' Negative counts clamp to 0 and large counts cap at 48, so -3 gives 0 and 60 gives
            ' 48.
            If count < 0 Then Return 0
            Return Math.Min(count, 48)
        End Function

        ''' <summary>
        ''' The preferred index wins when it is in range, then the fallback, else -1. With
        ''' sectionCount 4, the pair (7, 2) gives 2 and the pair (7, 9) gives -1.
        ''' </summary>
        Friend Shared Function ResolveKeepExpandedIndex(preferredIndex As Integer, fallbackIndex As Integer, sectionCount As Integer) As Integer
            If sectionCount <= 0 Then Return -1
            If preferredIndex >= 0 AndAlso preferredIndex < sectionCount Then Return preferredIndex
            If fallbackIndex >= 0 AndAlso fallbackIndex < sectionCount Then Return fallbackIndex
            Return -1
        End Function

        Friend Shared Function ResolveSectionTop(previousBottom As Single, isFirst As Boolean) As Single
            ' The first section sits directly on previousBottom, and every later one adds
            ' SectionGapDip.
            If isFirst Then Return previousBottom
            Return previousBottom + Values.AccordionTokens.SectionGapDip
        End Function

        Friend Shared ReadOnly Property ReusesExpanderDisclosureRoute As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasSingleOpenPolicy As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoParallelSectionRegistry As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoAnimationClockOwner As Boolean
            Get
                Return True
            End Get
        End Property

    End Class

End Namespace
