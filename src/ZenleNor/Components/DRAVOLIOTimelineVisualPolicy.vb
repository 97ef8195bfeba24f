' Gathers the timeline's input normalization and small interaction rules as shared functions on a
' class with a private constructor. Text, item state, selected index and item count are each
' coerced into a bounded range before use. Row heights and marker ring sizes are picked from
' TimelineTokens, and arrow keys and text direction are mapped to selection steps. The two path
' properties feed DRAVOLIOTimelineReadinessManifest.CreateCurrent, so their values decide the
' manifest's IsReady.
Imports ZenleNor.Localization

Namespace ZenleNor.Components
    ''' <summary>
    ''' قواعد بصرية وتفاعلية خاصة بالتسلسل الزمني.
    ''' تبقى هنا لتسهيل الاختبار ولتجنب تكرار شروط المكون.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTimelineVisualPolicy
        Private Sub New()
        End Sub

        Friend Shared Function NormalizeText(value As String, fallback As String) As String
            ' Null becomes empty before trimming. Blank input takes the fallback untrimmed, and
            ' the 180-character cap applies to the fallback too. For example, "  " with fallback
            ' "Step" returns "Step".
            Dim text = If(value, String.Empty).Trim()
            If text.Length = 0 Then text = If(fallback, String.Empty)
            If text.Length > 180 Then text = text.Substring(0, 180)
            Return text
        End Function

        Friend Shared Function NormalizeState(value As DRAVOLIOTimelineItemState) As DRAVOLIOTimelineItemState
            Select Case value
                ' Any integer cast into the enum that is not one of these six members falls back
                ' to Normal.
                Case DRAVOLIOTimelineItemState.Normal,
                     DRAVOLIOTimelineItemState.Current,
                     DRAVOLIOTimelineItemState.Warning,
                     DRAVOLIOTimelineItemState.Error,
                     DRAVOLIOTimelineItemState.Completed,
                     DRAVOLIOTimelineItemState.Disabled
                    Return value
                Case Else
                    Return DRAVOLIOTimelineItemState.Normal
            End Select
        End Function

        Friend Shared Function NormalizeSelectedIndex(value As Integer, itemCount As Integer) As Integer
            ' -1 means no selection, for an empty list or a negative index. An index past the end
            ' clamps to the last item: value 9 with itemCount 5 returns 4.
            If itemCount <= 0 Then Return -1
            If value < 0 Then Return -1
            If value >= itemCount Then Return itemCount - 1
            Return value
        End Function

        Friend Shared Function NormalizeMaxItems(itemCount As Integer) As Integer
            ' A negative count becomes 0 before the MaxItems token caps it.
            Return System.Math.Min(If(itemCount < 0, 0, itemCount), Values.TimelineTokens.MaxItems)
        End Function

        Friend Shared Function ResolveRowHeightDip(compact As Boolean) As Single
            Return If(compact, Values.TimelineTokens.DenseRowHeightDip, Values.TimelineTokens.RowHeightDip)
        End Function

        Friend Shared Function ShouldDrawActiveMarkerRing(state As DRAVOLIOTimelineItemState, selected As Boolean) As Boolean
            ' The ring shows for the selected item or a Current item, whatever the other state is.
            Return selected OrElse state = DRAVOLIOTimelineItemState.Current
        End Function

        Friend Shared Function ResolveActiveMarkerRingSizeDip(markerSizeDip As Single) As Single
            Dim markerSize = System.Math.Max(1.0F, markerSizeDip)
            ' The marker size is floored at 1, and the ring is at least 8 dip larger than it and
            ' never below the token. For example, a marker of 10 gives 18 unless the token is
            ' larger.
            Return System.Math.Max(Values.TimelineTokens.ActiveMarkerRingSizeDip, markerSize + 8.0F)
        End Function

        Friend Shared Function ResolveKeyboardSelectionDelta(keyCode As System.Windows.Forms.Keys, isRtl As Boolean) As Integer
            Select Case keyCode
                ' Up and Down ignore direction. Under RTL, Left and Right swap, so Right steps to
                ' the previous item. Any other key returns 0, meaning no move.
                Case System.Windows.Forms.Keys.Down
                    Return 1
                Case System.Windows.Forms.Keys.Up
                    Return -1
                Case System.Windows.Forms.Keys.Right
                    Return If(isRtl, -1, 1)
                Case System.Windows.Forms.Keys.Left
                    Return If(isRtl, 1, -1)
                Case Else
                    Return 0
            End Select
        End Function

        Friend Shared Function ResolveTextIsRtl(text As String) As Boolean
            ' A right-to-left UI culture wins outright, so null or empty text still counts as RTL
            ' then.
            If DRAVOLIOLocalization.IsCurrentRightToLeft() Then Return True
            Dim value = If(text, String.Empty)
            For index As Integer = 0 To value.Length - 1
                Dim code = AscW(value(index))
                ' The loop returns on the first character in U+0590 to U+08FF, a span that
                ' includes the Hebrew and Arabic blocks.
                If code >= &H590 AndAlso code <= &H8FF Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' This constant, and the one below, are read by the readiness manifest, so setting either
        ''' to False makes IsReady False.
        ''' </summary>
        Friend Shared ReadOnly Property HasNoParallelHistoryPath As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoRunnerOrSchedulerPath As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function
    End Class
End Namespace
