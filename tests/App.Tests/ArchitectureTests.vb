Imports ZenleNor.Application
Imports ZenleNor.Architecture
Imports ZenleNor.Components
Imports ZenleNor.Theming

Public Class ArchitectureTests
    ''' <summary>
    ''' Resets the bootstrap and the architecture runtime together, so the next EnsureInitialized or
    ''' window creation starts from a reset state instead of one left by an earlier test.
    ''' </summary>
    Private Shared Sub RestartValidation()
        ZenleNorRuntimeBootstrap.ResetForTests()
        DRAVOLIOArchitectureRuntime.ResetForTests()
    End Sub

    <Fact>
    Public Sub StartupValidationPassesOnTheBuiltSdk()
        RestartValidation()
        ZenleNorRuntimeBootstrap.EnsureInitialized()

        Dim result = DRAVOLIOArchitectureValidator.Validate()
        ' If the check fails, its message lists every issue the validator reported, one per line.
        Assert.False(result.HasErrors, String.Join(Environment.NewLine, result.Issues))
        Dim descriptor As DRAVOLIOComponentDescriptor = Nothing
        Assert.True(DRAVOLIOArchitectureRuntime.TryGetDescriptor(GetType(DRAVOLIOTopBarComponent), descriptor))
        Assert.NotNull(DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTopBarComponent)))
    End Sub

    <Fact>
    Public Sub StartFailsWhenAComponentsContractIsRemoved()
        Try
            RestartValidation()
            ' Read before the private field is overwritten, so the filter below works on the full
            ' registered list and drops only the top bar's descriptor.
            Dim registered = DRAVOLIOComponentRegistry.Components
            ' Remove the top bar's registered contract, as a registration provider that dropped it would.
            GetType(DRAVOLIOComponentRegistry).GetField("_components", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).
                SetValue(Nothing, registered.Where(Function(d) d.ComponentType IsNot GetType(DRAVOLIOTopBarComponent)).ToArray())

            Using form As New Form()
                form.Show()
                Using app = DRAVOLIOApplication.Create()
                    ' Creating the window must throw and leave nothing behind: no window is
                    ' counted and the form gets no surface.
                    Dim ex = Assert.Throws(Of InvalidOperationException)(Function() app.CreateWindow(form))
                    Assert.Contains("DRAVOLIOTopBarComponent -> Architectural component is not registered", ex.Message)
                    Assert.Equal(0, app.WindowCount)
                    Assert.Null(TestWindow.FindSurface(form))
                End Using
            End Using
        Finally
            ' Runs even when an assert above fails, so later tests do not start from the altered
            ' component list.
            RestartValidation()
            ZenleNorRuntimeBootstrap.EnsureInitialized()
        End Try
    End Sub
End Class
