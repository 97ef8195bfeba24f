Option Explicit On
Option Strict On
Imports JalriRex.Diagnostics
Imports JalriRex.Theming

Namespace JalriRex.Controls

    Partial Class DRAVOLIOWinControlBase
        Inherits UserControl

        Protected Overrides Sub Dispose(disposing As Boolean)
            If _disposed Then
                MyBase.Dispose(disposing)
                Exit Sub
            End If

            If disposing Then
                Try
                    RemoveHandler ThemeManager.CurrentChangedCore, AddressOf OnThemeManagerCurrentChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                Try
                    DetachFromParentThemeSource()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try

                Try
                    _themeHost.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
            End If

            _disposed = True
            MyBase.Dispose(disposing)
        End Sub

        Private Sub InitializeComponent()
            SuspendLayout()
            Name = "DRAVOLIOWinControlBase"
            ResumeLayout(False)
        End Sub

    End Class

End Namespace
