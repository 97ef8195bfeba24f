' Defines the list theme exposed through IListTheme and the three color groups it is built from.
' Those groups are an outer surface set, a row fill and border pair, and row text colors for
' normal and disabled states. A ListTheme takes all three from a ListThemeRecipe in one step.
' Every part has read-only properties set only in its constructor, so the finished theme is
' immutable. The part classes are Public, but only code inside the assembly can create a
' ListTheme.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace JalriRex.Theming

    Public NotInheritable Class ListTheme
        Implements IListTheme

        Private ReadOnly _surface As ListSurfaceTheme
        Private ReadOnly _rowSurface As ListRowSurfaceTheme
        Private ReadOnly _rowText As ListRowTextTheme

        ''' <summary>
        ''' Friend, so outside code can receive a finished theme but cannot build one. The recipe's
        ''' own constructor already rejects Nothing parts, so once this check passes all three
        ''' properties are non-null.
        ''' </summary>
        Friend Sub New(recipe As ListThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))

            ' Copies the part references, not the parts themselves. Sharing them with the recipe
            ' cannot change the theme, because every part exposes only read-only properties.
            _surface = recipe.Surface
            _rowSurface = recipe.RowSurface
            _rowText = recipe.RowText
        End Sub

        Public ReadOnly Property Surface As ListSurfaceTheme Implements IListTheme.Surface
            Get
                Return _surface
            End Get
        End Property

        Public ReadOnly Property RowSurface As ListRowSurfaceTheme Implements IListTheme.RowSurface
            Get
                Return _rowSurface
            End Get
        End Property

        Public ReadOnly Property RowText As ListRowTextTheme Implements IListTheme.RowText
            Get
                Return _rowText
            End Get
        End Property

    End Class

    Public NotInheritable Class ListRowSurfaceTheme
        Public ReadOnly Property Fill As SKColor
        Public ReadOnly Property Border As SKColor

        ''' <summary>
        ''' There is no validation because SKColor is a value type, so there is no Nothing case to
        ''' reject.
        ''' </summary>
        Public Sub New(fill As SKColor, border As SKColor)
            Me.Fill = fill
            Me.Border = border
        End Sub
    End Class

    Public NotInheritable Class ListRowTextTheme
        Public ReadOnly Property Normal As SKColor
        Public ReadOnly Property Disabled As SKColor

        ''' <summary>
        ''' The parameter names differ from the property names, but the order matches: the first
        ''' color becomes Normal and the second becomes Disabled.
        ''' </summary>
        Public Sub New(normalCol As SKColor, disabledCol As SKColor)
            Me.Normal = normalCol
            Me.Disabled = disabledCol
        End Sub
    End Class

    Public NotInheritable Class ListSurfaceTheme
        Public ReadOnly Property FallbackFill As SKColor
        Public ReadOnly Property BorderHairline As SKColor
        Public ReadOnly Property SeparatorHairline As SKColor
        Public ReadOnly Property SurfaceTop As SKColor
        Public ReadOnly Property SurfaceMid As SKColor
        Public ReadOnly Property SurfaceBot As SKColor
        Public ReadOnly Property MaterialWash As SKColor
        Public ReadOnly Property ColdTint As SKColor
        Public ReadOnly Property BorderOuter As SKColor
        Public ReadOnly Property BorderInner As SKColor
        Public ReadOnly Property ShadowBase As SKColor
        Public ReadOnly Property BorderAccent As SKColor
        Public ReadOnly Property TopLift As SKColor
        Public ReadOnly Property BottomAnchor As SKColor

        ''' <summary>
        ''' Fourteen colors are taken by position, all of type SKColor, so swapping two arguments
        ''' still compiles. The parameter order follows the property declaration order above.
        ''' </summary>
        Public Sub New(fallbackFill As SKColor,
                       borderHairline As SKColor,
                       separatorHairline As SKColor,
                       surfaceTop As SKColor,
                       surfaceMid As SKColor,
                       surfaceBot As SKColor,
                       materialWash As SKColor,
                       coldTint As SKColor,
                       borderOuter As SKColor,
                       borderInner As SKColor,
                       shadowBase As SKColor,
                       borderAccent As SKColor,
                       topLift As SKColor,
                       bottomAnchor As SKColor)
            Me.FallbackFill = fallbackFill
            Me.BorderHairline = borderHairline
            Me.SeparatorHairline = separatorHairline
            Me.SurfaceTop = surfaceTop
            Me.SurfaceMid = surfaceMid
            Me.SurfaceBot = surfaceBot
            Me.MaterialWash = materialWash
            Me.ColdTint = coldTint
            Me.BorderOuter = borderOuter
            Me.BorderInner = borderInner
            Me.ShadowBase = shadowBase
            Me.BorderAccent = borderAccent
            Me.TopLift = topLift
            Me.BottomAnchor = bottomAnchor
        End Sub
    End Class

End Namespace
