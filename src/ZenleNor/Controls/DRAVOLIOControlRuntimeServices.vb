' Wraps the host callbacks a control may need: the float runtime, the drawing surface size in
' pixels, a size-layout request and a post to the UI thread. Each call runs inside a Try. An
' exception from a callback is handed to DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly, and a
' fallback is returned: Nothing, SKSizeI.Empty, no action, or False. The two getters get defaults
' when null. The two action callbacks stay optional, and their methods do nothing without them.
Imports ZenleNor.Diagnostics
Imports ZenleNor.FloatRuntime
Imports SkiaSharp

Namespace ZenleNor.Controls

    Friend NotInheritable Class DRAVOLIOControlRuntimeServices
        Private ReadOnly _getFloatRuntime As Func(Of DRAVOLIOFloatRuntime)
        Private ReadOnly _getSurfaceSizePx As Func(Of SKSizeI)
        Private ReadOnly _requestSizeLayoutRefresh As Action(Of String)
        Private ReadOnly _postToUiThread As Func(Of Action, Boolean)

        Friend Sub New(getFloatRuntime As Func(Of DRAVOLIOFloatRuntime),
                   getSurfaceSizePx As Func(Of SKSizeI),
                   Optional requestSizeLayoutRefresh As Action(Of String) = Nothing,
                   Optional postToUiThread As Func(Of Action, Boolean) = Nothing)

            ' Null getters become stubs, so the Try methods need no null check: a missing runtime
            ' getter yields Nothing and a missing size getter yields SKSizeI.Empty.
            _getFloatRuntime = If(getFloatRuntime, Function() Nothing)
            _getSurfaceSizePx = If(getSurfaceSizePx, Function() SKSizeI.Empty)
            _requestSizeLayoutRefresh = requestSizeLayoutRefresh
            _postToUiThread = postToUiThread
        End Sub

        Friend Function TryGetFloatRuntime() As DRAVOLIOFloatRuntime
            Try
                Return _getFloatRuntime()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOControlRuntimeServices.FloatRuntime", "TryGetFloatRuntime", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\Controls\Core\Services\DRAVOLIOControlRuntimeServices.vb", 43)
                Return Nothing
            End Try
        End Function

        Friend Function TryGetSurfaceSizePx() As SKSizeI
            Try
                Dim sizePx = _getSurfaceSizePx()
                ' A size with either side zero or negative counts as no surface; for example 800
                ' by 0 comes back as SKSizeI.Empty, the same value callers get when the getter
                ' throws.
                If sizePx.Width <= 0 OrElse sizePx.Height <= 0 Then
                    Return SKSizeI.Empty
                End If

                Return sizePx
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOControlRuntimeServices.SurfaceSize", "TryGetSurfaceSizePx", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\Controls\Core\Services\DRAVOLIOControlRuntimeServices.vb", 61)
                Return SKSizeI.Empty
            End Try
        End Function

        Friend Sub RequestSizeLayoutRefresh(reason As String)
            If _requestSizeLayoutRefresh Is Nothing Then
                Return
            End If

            Try
                ' A null reason is passed on as an empty string, so the callback never receives
                ' Nothing.
                _requestSizeLayoutRefresh(If(reason, String.Empty))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOControlRuntimeServices.SizeLayoutRefresh", "RequestSizeLayoutRefresh", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\Controls\Core\Services\DRAVOLIOControlRuntimeServices.vb", 77)
            End Try
        End Sub
        ''' <summary>
        ''' Returns True only when a poster was supplied, the action is not Nothing and the poster
        ''' itself returns True; diagnosticName, when given, replaces the default category passed
        ''' with a caught exception.
        ''' </summary>
        Friend Function PostToUiThread(action As Action, Optional diagnosticName As String = Nothing) As Boolean
            If action Is Nothing Then Return False
            If _postToUiThread Is Nothing Then Return False

            Try
                Return _postToUiThread(action)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, If(diagnosticName, "DRAVOLIOControlRuntimeServices.PostToUiThread"), "PostToUiThread", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\Controls\Core\Services\DRAVOLIOControlRuntimeServices.vb", 94)
                Return False
            End Try
        End Function

    End Class

End Namespace
