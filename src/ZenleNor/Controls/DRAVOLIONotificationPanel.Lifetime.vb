' Disposes the panel's painter once; a local flag makes later calls return at once. The painter is
' disposed only on the explicit disposing path, and a failure there is swallowed as cleanup
' diagnostics. On the first call the base class is then disposed in both paths.
Imports System
Imports ZenleNor.Diagnostics
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Controls

    Partial Public NotInheritable Class DRAVOLIONotificationPanel

#Region "Dispose"

        Protected Overrides Sub Dispose(disposing As Boolean)
            If _disposedLocal Then Return
            _disposedLocal = True

            If disposing Then
                Try
                    _primitives.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Feedback\NotificationPanel\DRAVOLIONotificationPanel.Lifetime.vb", 31)
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

#End Region

    End Class


End Namespace
