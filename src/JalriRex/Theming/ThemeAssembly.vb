' Pairs a theme foundation with the theme families derived from it. Instances come only from the
' shared Build method, because the constructor is private, and both parts are exposed read-only
' and never replaced.
Namespace JalriRex.Theming
    Friend NotInheritable Class ThemeAssembly
        Private ReadOnly _foundation As IThemeFoundation
        Private ReadOnly _families As IThemeFamilies

        Private Sub New(foundation As IThemeFoundation, families As IThemeFamilies)
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If
            If families Is Nothing Then
                Throw New ArgumentNullException(NameOf(families))
            End If
            _foundation = foundation
            _families = families
        End Sub

        Public ReadOnly Property Foundation As IThemeFoundation
            Get
                Return _foundation
            End Get
        End Property

        Public ReadOnly Property Families As IThemeFamilies
            Get
                Return _families
            End Get
        End Property

        ''' <summary>
        ''' The foundation is built first and then passed to the family factory, so the families are
        ''' always made from the same foundation stored beside them. An exception from either
        ''' factory propagates, and no instance is created.
        ''' </summary>
        Public Shared Function Build(foundationFactory As IThemeFoundationFactory, familyFactory As IThemeFamilyFactory) As ThemeAssembly
            If foundationFactory Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundationFactory))
            End If
            If familyFactory Is Nothing Then
                Throw New ArgumentNullException(NameOf(familyFactory))
            End If

            Dim foundation As IThemeFoundation = foundationFactory.BuildFoundation()
            Dim families As IThemeFamilies = familyFactory.BuildFamilies(foundation)
            Return New ThemeAssembly(foundation, families)
        End Function
    End Class
End Namespace
