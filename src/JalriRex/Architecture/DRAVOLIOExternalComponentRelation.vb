Namespace JalriRex.Architecture

    ''' <summary>
    ''' Documents relationships that leave the core component graph.
    ''' Source and target are declared as architecture endpoints rather than
    ''' required core ComponentType registry entries.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOExternalComponentRelation

        Friend ReadOnly Property SourceType As Type
        Friend ReadOnly Property TargetType As Type
        Friend ReadOnly Property RelationKind As DRAVOLIOComponentRelationKind
        Friend ReadOnly Property Description As String

        ''' <summary>
        ''' A Nothing description is stored as an empty string, so Description is never Nothing. The
        ''' types are not validated.
        ''' </summary>
        Friend Sub New(
            sourceType As Type,
            targetType As Type,
            relationKind As DRAVOLIOComponentRelationKind,
            description As String)

            Me.SourceType = sourceType
            Me.TargetType = targetType
            Me.RelationKind = relationKind
            Me.Description = If(description, String.Empty)
        End Sub

        ''' <summary>
        ''' The "External" tag sets these apart in the report, for example "DRAVOLIOMenuButton
        ''' --[External Opens]--&gt; DRAVOLIODropDownMenuFloatContract".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sourceName = If(Me.SourceType Is Nothing, "<null>", Me.SourceType.Name)
            Dim targetName = If(Me.TargetType Is Nothing, "<null>", Me.TargetType.Name)

            Return sourceName & " --[External " & Me.RelationKind.ToString() & "]--> " & targetName
        End Function

    End Class

End Namespace
