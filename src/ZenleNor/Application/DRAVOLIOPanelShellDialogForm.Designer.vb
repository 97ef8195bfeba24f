Imports ZenleNor.Diagnostics

Namespace ZenleNor.Application
    Partial Class DRAVOLIOPanelShellDialogForm

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                _isClosingDialog = True
                Try
                    If _sceneHost IsNot Nothing Then
                        _sceneHost.Dispose()
                    End If
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                                                               "DRAVOLIOPanelShellDialogForm.Dispose.SceneHost",
                                                               NameOf(Dispose))
                Finally
                    _isHostDisposed = True
                End Try

                Try
                    If _app IsNot Nothing Then
                        _app.Dispose()
                    End If
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                                                               "DRAVOLIOPanelShellDialogForm.Dispose.Application",
                                                               NameOf(Dispose))
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

    End Class
End Namespace
