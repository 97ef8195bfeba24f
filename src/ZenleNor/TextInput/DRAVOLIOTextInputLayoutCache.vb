' Keeps one layout snapshot for a text input and rebuilds it only when its inputs change.
' GetOrBuild compares the cached snapshot against the current text version, caret, selection,
' paint signature, content rect, scroll offsets and environment stamp, and returns it on a match.
' Otherwise it asks the snapshot builder for a new snapshot and adds paragraph layout for
' multiline input. InvalidateLayout and InvalidateTheme force a rebuild by setting the dirty flag
' and bumping the version stamped into each snapshot. Hits, misses and invalidations are all
' reported to the performance system.
Imports ZenleNor.Performance
Imports ZenleNor.RuntimeEnvironment
Imports ZenleNor.TextRendering
Imports SkiaSharp

Namespace ZenleNor.TextInput

    Friend NotInheritable Class DRAVOLIOTextInputLayoutCache

        Private ReadOnly _snapshotBuilder As DRAVOLIOTextInputLayoutSnapshotBuilder
        Private _snapshot As DRAVOLIOTextInputLayoutSnapshot
        ''' <summary>
        ''' Set by the constructor and by both invalidations; cleared only after a rebuild.
        ''' </summary>
        Private _dirty As Boolean
        ''' <summary>
        ''' Counters copied into each built snapshot; if a snapshot's copy differs from the current
        ''' count, it cannot be reused.
        ''' </summary>
        Private _layoutVersion As Integer
        Private _themeVersion As Integer

        Public Sub New()
            _snapshotBuilder = New DRAVOLIOTextInputLayoutSnapshotBuilder()
            _dirty = True
        End Sub

        Friend Sub InvalidateLayout()
            _dirty = True
            _layoutVersion += 1
            DRAVOLIOPerformanceSystem.RecordCacheInvalidated(DRAVOLIOPerformanceCacheKind.TextInputLayout)
        End Sub

        Friend Sub InvalidateTheme()
            _dirty = True
            _themeVersion += 1
            DRAVOLIOPerformanceSystem.RecordCacheInvalidated(DRAVOLIOPerformanceCacheKind.TextInputLayout)
        End Sub

        Friend Function GetOrBuild(ByVal state As DRAVOLIOTextInputState,
                                   ByVal layout As DRAVOLIOTextInputLayoutEngine,
                                   ByVal paint As SKPaint,
                                   ByVal contentR As SKRect,
                                   ByVal scrollOffsetPx As Single,
                                   ByVal multiline As Boolean,
                                   ByVal multilineWordWrap As Boolean,
                                   ByVal multilineVerticalScrollOffsetPx As Single,
                                   ByVal crispRendering As Boolean,
                                   ByVal environmentStamp As DRAVOLIORuntimeEnvironmentStamp) As DRAVOLIOTextInputLayoutSnapshot
            ' When an input is missing, the caller gets a fresh empty snapshot that is neither
            ' cached nor counted as a hit or miss, and the cached snapshot is left as it was.
            If state Is Nothing OrElse layout Is Nothing OrElse paint Is Nothing Then
                Return New DRAVOLIOTextInputLayoutSnapshot()
            End If

            ' Nothing is treated as Empty, so the stamp that is stored and compared is never
            ' Nothing.
            Dim resolvedEnvironmentStamp = If(environmentStamp, DRAVOLIORuntimeEnvironmentStamp.Empty)
            Dim paintSignature = DRAVOLIOTextInputLayoutSnapshotBuilder.CreatePaintSignature(paint)

            ' On a hit, the cached object itself is returned, not a copy.
            If CanReuseSnapshot(state, paintSignature, contentR, scrollOffsetPx, multilineVerticalScrollOffsetPx, resolvedEnvironmentStamp) Then
                DRAVOLIOPerformanceSystem.RecordCacheHit(DRAVOLIOPerformanceCacheKind.TextInputLayout)
                Return _snapshot
            End If

            DRAVOLIOPerformanceSystem.RecordCacheMiss(DRAVOLIOPerformanceCacheKind.TextInputLayout)
            ' The previous snapshot is replaced, not updated, so callers still holding the old
            ' instance keep its old values.
            _snapshot = _snapshotBuilder.Build(state, layout, paint, contentR, scrollOffsetPx, crispRendering)
            _snapshot.CrispRendering = crispRendering
            If multiline Then
                ' Word-wrapped text only scrolls vertically, so the horizontal offset is passed as
                ' 0 when wrapping and as scrollOffsetPx otherwise.
                _snapshot.ParagraphLayout = layout.BuildParagraphLayout(contentR,
                                                                        paint,
                                                                        If(state.DisplayText, String.Empty),
                                                                        multilineWordWrap,
                                                                        multilineVerticalScrollOffsetPx,
                                                                        If(multilineWordWrap, 0.0F, scrollOffsetPx),
                                                                        True,
                                                                        crispRendering)
                _snapshot.VerticalScrollOffsetPx = multilineVerticalScrollOffsetPx
                If _snapshot.ParagraphLayout IsNot Nothing Then
                    ' For multiline input, the caret X taken from the paragraph layout overrides
                    ' the one the builder computed.
                    Dim caretPoint = _snapshot.ParagraphLayout.GetCaretPoint(_snapshot.CaretIndex)
                    _snapshot.CaretX = caretPoint.X
                End If
            Else
                ' Single-line snapshots record 0, so they are only reused when the caller passes a
                ' vertical offset within 0.01 of 0.
                _snapshot.VerticalScrollOffsetPx = 0.0F
            End If
            _snapshot.LayoutVersion = _layoutVersion
            _snapshot.ThemeVersion = _themeVersion
            _snapshot.EnvironmentStamp = resolvedEnvironmentStamp
            _dirty = False
            Return _snapshot
        End Function

        Private Function CanReuseSnapshot(ByVal state As DRAVOLIOTextInputState,
                                          ByVal paintSignature As String,
                                          ByVal contentR As SKRect,
                                          ByVal scrollOffsetPx As Single,
                                          ByVal multilineVerticalScrollOffsetPx As Single,
                                          ByVal environmentStamp As DRAVOLIORuntimeEnvironmentStamp) As Boolean
            ' The multiline, word-wrap and crisp-rendering flags are not compared, so a call that
            ' differs only in those flags gets the cached snapshot back unless an invalidation
            ' came first. Scroll offsets must match within 0.01 px; every other value must be
            ' exactly equal.
            If _snapshot Is Nothing OrElse _dirty Then Return False
            Return _snapshot.TextVersion = state.Version AndAlso
                _snapshot.LayoutVersion = _layoutVersion AndAlso
                _snapshot.ThemeVersion = _themeVersion AndAlso
                If(_snapshot.EnvironmentStamp, DRAVOLIORuntimeEnvironmentStamp.Empty).SameAs(environmentStamp) AndAlso
                String.Equals(_snapshot.PaintSignature, paintSignature, StringComparison.Ordinal) AndAlso
                _snapshot.ContentRect.Equals(contentR) AndAlso
                Math.Abs(_snapshot.ScrollOffsetPx - scrollOffsetPx) < 0.01F AndAlso
                Math.Abs(_snapshot.VerticalScrollOffsetPx - multilineVerticalScrollOffsetPx) < 0.01F AndAlso
                _snapshot.CaretIndex = state.CaretIndex AndAlso
                _snapshot.SelectionStart = state.SelectionStart AndAlso
                _snapshot.SelectionLength = state.SelectionLength
        End Function

    End Class

End Namespace
