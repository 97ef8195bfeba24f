' Releases the scroll adapter, row painter, frame painter and shadow painter when disposing. Each
' call sits in its own Try, so one failing Dispose does not stop the rest, and each caught
' exception goes to the silencer. The base disposal runs in every case.
Option Strict On
Option Explicit On

Namespace ZenleNor.Components
    Partial Public NotInheritable Class DRAVOLIOListBox

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                Try : _scroll?.Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing) : End Try
                Try : _rowPainter?.Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing) : End Try
                Try : _frameSurface?.Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing) : End Try
                Try : _shadowPainter.Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing) : End Try
            End If

            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
