' Defines the group box and list themes and the pieces they are built from. The group box path
' mirrors the panel shell one. GroupBoxThemeRecipe gathers four structures, and GroupBoxTheme
' copies them out in its constructor and serves them through IMASGroupBoxTheme. Within that path,
' GroupBoxTitlePlateVisualTheme supplies the normal and disabled plate colors, used three times
' inside the title plate group. The list path differs: its three groups (surface, row surface and
' row text) are classes, so ListTheme stores references to whatever instances its recipe returns
' rather than copies. No member in this file writes a field outside a constructor.
Imports System.ComponentModel
Imports SkiaSharp

Namespace ZenleNor.Theming

    ''' <summary>
    ''' Ten colors in two mirrored halves: one half for the enabled plate, and the Disabled-prefixed
    ''' half for the disabled plate. DRAVOLIOGroupBoxTitlePlateTheme holds three of these.
    ''' </summary>
    Friend Structure GroupBoxTitlePlateVisualTheme
        Friend ReadOnly Shadow As SKColor
        Friend ReadOnly Top As SKColor
        Friend ReadOnly Bottom As SKColor
        Friend ReadOnly OuterStroke As SKColor
        Friend ReadOnly InnerStroke As SKColor
        Friend ReadOnly DisabledShadow As SKColor
        Friend ReadOnly DisabledTop As SKColor
        Friend ReadOnly DisabledBottom As SKColor
        Friend ReadOnly DisabledOuterStroke As SKColor
        Friend ReadOnly DisabledInnerStroke As SKColor

        ''' <summary>
        ''' Every parameter is SKColor, so swapped arguments still compile. The five disabled colors
        ''' must follow the five enabled ones, in the same shadow, top, bottom, outer stroke, inner
        ''' stroke order.
        ''' </summary>
        Friend Sub New(shadow As SKColor,
                       top As SKColor,
                       bottom As SKColor,
                       outerStroke As SKColor,
                       innerStroke As SKColor,
                       disabledShadow As SKColor,
                       disabledTop As SKColor,
                       disabledBottom As SKColor,
                       disabledOuterStroke As SKColor,
                       disabledInnerStroke As SKColor)
            Me.Shadow = shadow
            Me.Top = top
            Me.Bottom = bottom
            Me.OuterStroke = outerStroke
            Me.InnerStroke = innerStroke
            Me.DisabledShadow = disabledShadow
            Me.DisabledTop = disabledTop
            Me.DisabledBottom = disabledBottom
            Me.DisabledOuterStroke = disabledOuterStroke
            Me.DisabledInnerStroke = disabledInnerStroke
        End Sub
    End Structure

    ''' <summary>
    ''' Copies the four recipe groups once and never changes afterwards. Because the groups are
    ''' structures, each property returns a copy of the value the theme holds.
    ''' </summary>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class GroupBoxTheme
        Implements IMASGroupBoxTheme

        Friend Sub New(recipe As GroupBoxThemeRecipe)
            ' A missing recipe fails here with ArgumentNullException before any field is set. The
            ' groups themselves need no such check, since value types cannot be Nothing.
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))

            _surface = recipe.Surface
            _titlePlate = recipe.TitlePlate
            _text = recipe.Text
            _separator = recipe.Separator
        End Sub


        Private ReadOnly _surface As DRAVOLIOGroupBoxSurfaceTheme
        Private ReadOnly _titlePlate As DRAVOLIOGroupBoxTitlePlateTheme
        Private ReadOnly _text As DRAVOLIOGroupBoxTextTheme
        Private ReadOnly _separator As DRAVOLIOGroupBoxSeparatorTheme

        Public ReadOnly Property Surface As DRAVOLIOGroupBoxSurfaceTheme Implements IMASGroupBoxTheme.Surface
            Get
                Return _surface
            End Get
        End Property

        Public ReadOnly Property TitlePlate As DRAVOLIOGroupBoxTitlePlateTheme Implements IMASGroupBoxTheme.TitlePlate
            Get
                Return _titlePlate
            End Get
        End Property

        Public ReadOnly Property Text As DRAVOLIOGroupBoxTextTheme Implements IMASGroupBoxTheme.Text
            Get
                Return _text
            End Get
        End Property

        Public ReadOnly Property Separator As DRAVOLIOGroupBoxSeparatorTheme Implements IMASGroupBoxTheme.Separator
            Get
                Return _separator
            End Get
        End Property

    End Class
    ''' <summary>
    ''' Carries the four group box groups into GroupBoxTheme without validating them. Every argument
    ''' is a structure, so the recipe always has four values to hand over.
    ''' </summary>
    Friend NotInheritable Class GroupBoxThemeRecipe
        Friend Sub New(surface As DRAVOLIOGroupBoxSurfaceTheme,
                       titlePlate As DRAVOLIOGroupBoxTitlePlateTheme,
                       text As DRAVOLIOGroupBoxTextTheme,
                       separator As DRAVOLIOGroupBoxSeparatorTheme)
            _surface = surface
            _titlePlate = titlePlate
            _text = text
            _separator = separator
        End Sub
        Private ReadOnly _surface As DRAVOLIOGroupBoxSurfaceTheme
        Private ReadOnly _titlePlate As DRAVOLIOGroupBoxTitlePlateTheme
        Private ReadOnly _text As DRAVOLIOGroupBoxTextTheme
        Private ReadOnly _separator As DRAVOLIOGroupBoxSeparatorTheme
        Friend ReadOnly Property Surface As DRAVOLIOGroupBoxSurfaceTheme
            Get
                Return _surface
            End Get
        End Property
        Friend ReadOnly Property TitlePlate As DRAVOLIOGroupBoxTitlePlateTheme
            Get
                Return _titlePlate
            End Get
        End Property
        Friend ReadOnly Property Text As DRAVOLIOGroupBoxTextTheme
            Get
                Return _text
            End Get
        End Property
        Friend ReadOnly Property Separator As DRAVOLIOGroupBoxSeparatorTheme
            Get
                Return _separator
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A class rather than a structure, so every holder of a reference sees the same fill and
    ''' border colors.
    ''' </summary>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOListRowSurfaceTheme

        Friend Sub New(fill As SKColor, border As SKColor)
            _Fill = fill
            _Border = border
        End Sub

        ''' <summary>
        ''' Not declared ReadOnly, yet only the constructor assigns them, so Fill and Border stay as
        ''' first given.
        ''' </summary>
        Private _Fill As SKColor
        Private _Border As SKColor

        Friend ReadOnly Property Fill As SKColor
            Get
                Return _Fill
            End Get
        End Property
        Friend ReadOnly Property Border As SKColor
            Get
                Return _Border
            End Get
        End Property
    End Class
    ''' <summary>
    ''' This is shared by reference like DRAVOLIOListRowSurfaceTheme, and it is likewise fixed once
    ''' constructed.
    ''' </summary>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOListRowTextTheme

        Friend Sub New(normalCol As SKColor, disabledCol As SKColor)
            _Normal = normalCol
            _Disabled = disabledCol
        End Sub

        Private _Normal As SKColor
        Private _Disabled As SKColor

        Friend ReadOnly Property Normal As SKColor
            Get
                Return _Normal
            End Get
        End Property
        Friend ReadOnly Property Disabled As SKColor
            Get
                Return _Disabled
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Gathers fourteen list surface colors into one class that is shared by reference and fixed at
    ''' construction. Unlike the panel shell, the surface, border and shadow colors live together
    ''' here rather than in separate groups.
    ''' </summary>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOListSurfaceTheme

        ''' <summary>
        ''' The parameters are not grouped by kind. The fallback fill and hairlines come first, then
        ''' the surface colors, wash and tint, and then the borders, with shadowBase sitting between
        ''' borderInner and borderAccent. Since every parameter is SKColor, a misplaced argument
        ''' compiles and only shows up as a wrong color.
        ''' </summary>
        Friend Sub New(fallbackFill As SKColor, borderHairline As SKColor, separatorHairline As SKColor,
                       surfaceTop As SKColor, surfaceMid As SKColor, surfaceBot As SKColor, materialWash As SKColor,
                       coldTint As SKColor, borderOuter As SKColor, borderInner As SKColor, shadowBase As SKColor,
                       borderAccent As SKColor, topLift As SKColor, bottomAnchor As SKColor)
            _FallbackFill = fallbackFill
            _BorderHairline = borderHairline
            _SeparatorHairline = separatorHairline

            _SurfaceTop = surfaceTop
            _SurfaceMid = surfaceMid
            _SurfaceBot = surfaceBot

            _MaterialWash = materialWash
            _ColdTint = coldTint

            _BorderOuter = borderOuter
            _BorderInner = borderInner
            _ShadowBase = shadowBase
            _BorderAccent = borderAccent
            _TopLift = topLift
            _BottomAnchor = bottomAnchor
        End Sub

        ''' <summary>
        ''' Fourteen backing fields in the same order as the constructor parameters, each assigned
        ''' exactly once there.
        ''' </summary>
        Private _FallbackFill As SKColor
        Private _BorderHairline As SKColor
        Private _SeparatorHairline As SKColor
        Private _SurfaceTop As SKColor
        Private _SurfaceMid As SKColor
        Private _SurfaceBot As SKColor
        Private _MaterialWash As SKColor
        Private _ColdTint As SKColor
        Private _BorderOuter As SKColor
        Private _BorderInner As SKColor
        Private _ShadowBase As SKColor
        Private _BorderAccent As SKColor
        Private _TopLift As SKColor
        Private _BottomAnchor As SKColor

        Friend ReadOnly Property FallbackFill As SKColor
            Get
                Return _FallbackFill
            End Get
        End Property

        Friend ReadOnly Property BorderHairline As SKColor
            Get
                Return _BorderHairline
            End Get
        End Property

        Friend ReadOnly Property SeparatorHairline As SKColor
            Get
                Return _SeparatorHairline
            End Get
        End Property

        Friend ReadOnly Property SurfaceTop As SKColor
            Get
                Return _SurfaceTop
            End Get
        End Property

        Friend ReadOnly Property SurfaceMid As SKColor
            Get
                Return _SurfaceMid
            End Get
        End Property

        Friend ReadOnly Property SurfaceBot As SKColor
            Get
                Return _SurfaceBot
            End Get
        End Property

        Friend ReadOnly Property MaterialWash As SKColor
            Get
                Return _MaterialWash
            End Get
        End Property

        Friend ReadOnly Property ColdTint As SKColor
            Get
                Return _ColdTint
            End Get
        End Property

        Friend ReadOnly Property BorderOuter As SKColor
            Get
                Return _BorderOuter
            End Get
        End Property

        Friend ReadOnly Property BorderInner As SKColor
            Get
                Return _BorderInner
            End Get
        End Property

        Friend ReadOnly Property ShadowBase As SKColor
            Get
                Return _ShadowBase
            End Get
        End Property

        Friend ReadOnly Property BorderAccent As SKColor
            Get
                Return _BorderAccent
            End Get
        End Property

        Friend ReadOnly Property TopLift As SKColor
            Get
                Return _TopLift
            End Get
        End Property

        Friend ReadOnly Property BottomAnchor As SKColor
            Get
                Return _BottomAnchor
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Unlike GroupBoxTheme and PanelShellTheme, its groups are reference types. The theme
    ''' therefore keeps the very objects its recipe returns for surface, row surface and row text.
    ''' </summary>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class ListTheme
        Implements IMASListTheme


        Friend Sub New(recipe As ListThemeRecipe)
            ' Only the recipe itself is checked for Nothing. Because the three groups are classes,
            ' a Nothing group from the recipe is stored as Nothing and returned as such by the
            ' matching property.
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            _surface = recipe.Surface
            _rowSurface = recipe.RowSurface
            _rowText = recipe.RowText
        End Sub

        ''' <summary>
        ''' ReadOnly, so these references cannot be replaced after construction, and the objects
        ''' they point to do not change once built.
        ''' </summary>
        Private ReadOnly _surface As DRAVOLIOListSurfaceTheme
        Private ReadOnly _rowSurface As DRAVOLIOListRowSurfaceTheme
        Private ReadOnly _rowText As DRAVOLIOListRowTextTheme

        ''' <summary>
        ''' Each of these three properties hands out the stored reference itself, not a copy, so
        ''' every caller receives the same object.
        ''' </summary>
        Public ReadOnly Property Surface As DRAVOLIOListSurfaceTheme Implements IMASListTheme.Surface
            Get
                Return _surface
            End Get
        End Property

        Public ReadOnly Property RowSurface As DRAVOLIOListRowSurfaceTheme Implements IMASListTheme.RowSurface
            Get
                Return _rowSurface
            End Get
        End Property

        Public ReadOnly Property RowText As DRAVOLIOListRowTextTheme Implements IMASListTheme.RowText
            Get
                Return _rowText
            End Get
        End Property
    End Class

End Namespace
