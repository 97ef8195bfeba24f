' Bundles the painters and renderers that a text input draws with, each created once per instance.
' The same objects are exposed through read-only properties. Dispose runs at most once and
' disposes the shadow and surface painters.
Imports System
Imports ZenleNor.Rendering

Namespace ZenleNor.TextInput

    Friend NotInheritable Class DRAVOLIOTextInputRenderResources
        Implements IDisposable

        Private ReadOnly _surface As New DRAVOLIOVisualPrimitivesPainter
        Private ReadOnly _shadow As New DRAVOLIOShadowPainter
        Private ReadOnly _caret As New DRAVOLIOTextCaretEngine
        Private ReadOnly _singleLineRenderer As New DRAVOLIOTextInputRenderer
        Private ReadOnly _multilineRenderer As New DRAVOLIOTextMultilineRenderer
        Private ReadOnly _styledRenderer As New DRAVOLIOTextInputStyledRenderer
        Private ReadOnly _multilineStyledRenderer As New DRAVOLIOTextMultilineStyledRenderer
        Private _disposed As Boolean

        Friend ReadOnly Property Surface As DRAVOLIOVisualPrimitivesPainter
            Get
                Return _surface
            End Get
        End Property

        Friend ReadOnly Property Shadow As DRAVOLIOShadowPainter
            Get
                Return _shadow
            End Get
        End Property

        Friend ReadOnly Property Caret As DRAVOLIOTextCaretEngine
            Get
                Return _caret
            End Get
        End Property

        Friend ReadOnly Property SingleLineRenderer As DRAVOLIOTextInputRenderer
            Get
                Return _singleLineRenderer
            End Get
        End Property

        Friend ReadOnly Property MultilineRenderer As DRAVOLIOTextMultilineRenderer
            Get
                Return _multilineRenderer
            End Get
        End Property

        Friend ReadOnly Property StyledRenderer As DRAVOLIOTextInputStyledRenderer
            Get
                Return _styledRenderer
            End Get
        End Property

        Friend ReadOnly Property MultilineStyledRenderer As DRAVOLIOTextMultilineStyledRenderer
            Get
                Return _multilineStyledRenderer
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose

            ' The flag makes repeated Dispose calls no-ops.
            If _disposed Then
                Return
            End If

            ' Set before disposing, so a re-entrant call during disposal returns immediately.
            _disposed = True

            ' Each disposal has its own Try, so a failure from the shadow painter still lets the
            ' surface painter be disposed. Failures are passed to the render-fallback silencer
            ' instead of escaping Dispose.
            Try
                _shadow.Dispose()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, NameOf(Dispose))
            End Try

            Try
                _surface.Dispose()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, NameOf(Dispose))
            End Try

        End Sub

    End Class

End Namespace
