' Builds a foundation and a family set from two factories and holds the pair. The private
' constructor leaves Build as the only way to create one.
Namespace ZenleNor.Theming

    Friend NotInheritable Class ThemeAssembly
        Private ReadOnly _foundation As IJalriRexFoundation
        Private ReadOnly _families As IJalriRexFamilies

        Private Sub New(foundation As IJalriRexFoundation, families As IJalriRexFamilies)
            ' These checks catch a factory that returns Nothing, though the exception names
            ' foundation or families rather than the factory.
            If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))
            If families Is Nothing Then Throw New ArgumentNullException(NameOf(families))

            _foundation = foundation
            _families = families
        End Sub

        Friend ReadOnly Property Foundation As IJalriRexFoundation
            Get
                Return _foundation
            End Get
        End Property

        Friend ReadOnly Property Families As IJalriRexFamilies
            Get
                Return _families
            End Get
        End Property

        Friend Shared Function Build(foundationFactory As IThemeFoundationFactory,
                                    familyFactory As IThemeFamilyFactory) As ThemeAssembly

            If foundationFactory Is Nothing Then Throw New ArgumentNullException(NameOf(foundationFactory))
            If familyFactory Is Nothing Then Throw New ArgumentNullException(NameOf(familyFactory))

            Dim fr As IJalriRexFoundation = foundationFactory.BuildFoundation()
            ' The family factory receives the built foundation, so the foundation must be built
            ' first.
            Dim ff As IJalriRexFamilies = familyFactory.BuildFamilies(fr)

            Return New ThemeAssembly(fr, ff)
        End Function
    End Class

End Namespace
