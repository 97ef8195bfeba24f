Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming

Namespace ZenleNor.Controls

    Partial Class DRAVOLIOWinControlBase
        Inherits UserControl

#Region "Dispose"

        Protected Overrides Sub Dispose(disposing As Boolean)
            If _disposed Then
                MyBase.Dispose(disposing)
                Return
            End If

            If disposing Then
                Try
                    RemoveHandler ThemeManager.CurrentChangedCore, AddressOf OnThemeManagerCurrentChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "Dispose")
                End Try

                Try
                    DetachFromParentThemeSource()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "Dispose")
                End Try

                Try
                    _themeHost.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "Dispose")
                End Try
            End If

            _disposed = True
            MyBase.Dispose(disposing)
        End Sub

#End Region

        Private Sub InitializeComponent()
            SuspendLayout()
            ' 
            ' DRAVOLIOWinControlBase
            ' 
            Name = "DRAVOLIOWinControlBase"
            ResumeLayout(False)

        End Sub

    End Class

End Namespace
