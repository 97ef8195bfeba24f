' Carries the three parts a ListTheme is built from and guards them. Each part must be non-null,
' so a ListTheme reading this recipe never receives Nothing. Friend visibility keeps recipe
' construction inside the assembly.
Option Strict On
Option Explicit On

Namespace JalriRex.Theming

    Friend NotInheritable Class ListThemeRecipe
        Private ReadOnly _surface As ListSurfaceTheme
        Private ReadOnly _rowSurface As ListRowSurfaceTheme
        Private ReadOnly _rowText As ListRowTextTheme

        Public Sub New(surface As ListSurfaceTheme,
                       rowSurface As ListRowSurfaceTheme,
                       rowText As ListRowTextTheme)
            ' The checks run in parameter order, so when several parts are missing the exception
            ' names the first one: surface, then rowSurface, then rowText.
            If surface Is Nothing Then Throw New ArgumentNullException(NameOf(surface))
            If rowSurface Is Nothing Then Throw New ArgumentNullException(NameOf(rowSurface))
            If rowText Is Nothing Then Throw New ArgumentNullException(NameOf(rowText))

            _surface = surface
            _rowSurface = rowSurface
            _rowText = rowText
        End Sub

        Public ReadOnly Property Surface As ListSurfaceTheme
            Get
                Return _surface
            End Get
        End Property

        Public ReadOnly Property RowSurface As ListRowSurfaceTheme
            Get
                Return _rowSurface
            End Get
        End Property

        Public ReadOnly Property RowText As ListRowTextTheme
            Get
                Return _rowText
            End Get
        End Property
    End Class

End Namespace
