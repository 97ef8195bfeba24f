' Records one audited element of the size-layout migration: its name, its category, the surfaces
' it is expected to use and actually uses, its status and a note.
Namespace ZenleNor.Layout
    Friend NotInheritable Class DRAVOLIOSizeLayoutMigrationAuditItem
        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Category As String
        Friend ReadOnly Property ExpectedSurfaces As DRAVOLIOSizeLayoutMigrationAuditSurface
        Friend ReadOnly Property ActualSurfaces As DRAVOLIOSizeLayoutMigrationAuditSurface
        Friend ReadOnly Property Status As DRAVOLIOSizeLayoutMigrationAuditStatus
        Friend ReadOnly Property Note As String

        ''' <summary>
        ''' Nothing strings become empty. The two surface values and the status are stored as given,
        ''' and the constructor does not check that the actual surfaces match the expected ones.
        ''' </summary>
        Friend Sub New(name As String,
                       category As String,
                       expectedSurfaces As DRAVOLIOSizeLayoutMigrationAuditSurface,
                       actualSurfaces As DRAVOLIOSizeLayoutMigrationAuditSurface,
                       status As DRAVOLIOSizeLayoutMigrationAuditStatus,
                       note As String)
            Me._Name = If(name, String.Empty)
            Me._Category = If(category, String.Empty)
            Me._ExpectedSurfaces = expectedSurfaces
            Me._ActualSurfaces = actualSurfaces
            Me._Status = status
            Me._Note = If(note, String.Empty)
        End Sub

    End Class

End Namespace
