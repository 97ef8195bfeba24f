Namespace JalriRex.Architecture

    ''' <summary>
    ''' Describes a declared structural relation between two components.
    ''' This is a graph edge for documentation and debug specifications.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentRelation

        Friend ReadOnly Property SourceType As Type
        Friend ReadOnly Property TargetType As Type
        Friend ReadOnly Property RelationKind As DRAVOLIOComponentRelationKind
        Friend ReadOnly Property Description As String

        ''' <summary>
        ''' Nothing is validated. The types may be Nothing, as the builder stores missing endpoints
        ''' that way, and the description is kept as given, even Nothing.
        ''' </summary>
        Friend Sub New(
            sourceType As Type,
            targetType As Type,
            relationKind As DRAVOLIOComponentRelationKind,
            description As String)

            Me.SourceType = sourceType
            Me.TargetType = targetType
            Me.RelationKind = relationKind
            Me.Description = description
        End Sub

        ''' <summary>
        ''' Example: "DRAVOLIOFileBrowser --[Contains]--&gt; DRAVOLIOListView". Type.Name omits the
        ''' namespace, so same-named types print alike.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sourceName = If(Me.SourceType Is Nothing, "<null>", Me.SourceType.Name)
            Dim targetName = If(Me.TargetType Is Nothing, "<null>", Me.TargetType.Name)

            Return sourceName & " --[" & Me.RelationKind.ToString() & "]--> " & targetName
        End Function

    End Class

End Namespace
