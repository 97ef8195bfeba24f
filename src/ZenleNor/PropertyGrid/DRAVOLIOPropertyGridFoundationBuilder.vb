Namespace ZenleNor.PropertyGrid
''' <summary>
''' Small builder boundary for DRAVOLIO PropertyGrid foundation experiments.
''' The object path creates a snapshot without rows/commands/editors; the tool
''' path still produces deterministic state for foundation tests.
''' </summary>
Friend NotInheritable Class DRAVOLIOPropertyGridFoundationBuilder

    Private Sub New()
    End Sub

    ' Inspects an ordinary .NET object and turns writable/read-only-aware
    ' public properties into a snapshot.
    Friend Shared Function BuildObjectSnapshot(source As Object) As DRAVOLIOPropertyGridSnapshot
        ' A Nothing source gives an empty snapshot.
        Return New DRAVOLIOPropertyGridSnapshot(DRAVOLIOPropertyGridObjectInspector.Inspect(source))
    End Function

    ' Sample state for a concrete tool/project target.
    ' It is not a runtime data source and not a visible tool panel.
    Friend Shared Function BuildSampleDeveloperToolSnapshot() As DRAVOLIOPropertyGridSnapshot
        ' Every call builds new states. The value types set each row's kind: Width and Height are
        ' Double, Visible is Boolean, and the rest are String.
        Dim items As New List(Of DRAVOLIOPropertyGridPropertyState) From {
            DRAVOLIOPropertyGridPropertyState.CreateManual("Identity", "Name", "ButtonPrimary", True),
            DRAVOLIOPropertyGridPropertyState.CreateManual("Identity", "Visible", True, True),
            DRAVOLIOPropertyGridPropertyState.CreateManual("Layout", "Width", 240.0, True),
            DRAVOLIOPropertyGridPropertyState.CreateManual("Layout", "Height", 40.0, True),
            DRAVOLIOPropertyGridPropertyState.CreateManual("Theme", "SurfaceMaterial", "frosted-glass", True)
        }

        Return New DRAVOLIOPropertyGridSnapshot(items)
    End Function

End Class
End Namespace
