' Holds the fixed color and number bundles that selector items, segmented controls, tabs, lists
' and backgrounds read when they are themed. Small structures and classes carry the values for
' each part. Recipe classes group those parts, and each theme class takes a recipe in its
' constructor and exposes the parts through its interface properties. The expected order is to
' build the part values first, wrap them in a recipe, and then pass the recipe to the matching
' theme constructor. Checks run only at construction: reference-typed parts are null-checked, and
' the background theme clamps its two octave counts to at least 1. Nothing in this file changes a
' stored value after its constructor returns.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports SkiaSharp

Namespace ZenleNor.Theming

    ''' <summary>
    ''' Title text and divider colors for a selector item. Because it is a structure, every copy is
    ''' independent. Both fields are ReadOnly, so a different color pair means constructing a new
    ''' value.
    ''' </summary>
    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOSelectorItemTitleTheme
        Friend ReadOnly TextColor As SKColor
        Friend ReadOnly DividerColor As SKColor

        ''' <summary>
        ''' Arguments are positional, with the text color first. Like every VB structure, this one
        ''' also has an implicit parameterless constructor, which leaves both colors with all
        ''' channels at zero.
        ''' </summary>
        Friend Sub New(ByVal textColor As SKColor, ByVal dividerColor As SKColor)
            Me.TextColor = textColor
            Me.DividerColor = dividerColor
        End Sub
    End Structure

    ''' <summary>
    ''' Core colors for a selector item. The seven ReadOnly fields are either filled explicitly or
    ''' derived by the four-argument constructor, which copies the icon color into the last three.
    ''' </summary>
    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOSelectorItemCoreTheme
        Friend ReadOnly Hairline As SKColor
        Friend ReadOnly ShadowUmbraBase As SKColor
        Friend ReadOnly TextColor As SKColor
        Friend ReadOnly IconColor As SKColor
        Friend ReadOnly IconLiftColor As SKColor
        Friend ReadOnly IconGlowColor As SKColor
        Friend ReadOnly IconSelectedColor As SKColor

        Friend Sub New(ByVal hairline As SKColor, ByVal shadowUmbraBase As SKColor, ByVal textColor As SKColor, ByVal iconColor As SKColor, ByVal iconLiftColor As SKColor, ByVal iconGlowColor As SKColor, ByVal iconSelectedColor As SKColor)
            Me.Hairline = hairline
            Me.ShadowUmbraBase = shadowUmbraBase
            Me.TextColor = textColor
            Me.IconColor = iconColor
            Me.IconLiftColor = iconLiftColor
            Me.IconGlowColor = iconGlowColor
            Me.IconSelectedColor = iconSelectedColor
        End Sub

        ''' <summary>
        ''' Shorthand for callers with no separate icon states. IconLiftColor, IconGlowColor and
        ''' IconSelectedColor all take iconColor. For example, passing a mid gray makes all four
        ''' icon fields read back that same gray.
        ''' </summary>
        Friend Sub New(ByVal hairline As SKColor, ByVal shadowUmbraBase As SKColor, ByVal textColor As SKColor, ByVal iconColor As SKColor)
            Me.Hairline = hairline
            Me.ShadowUmbraBase = shadowUmbraBase
            Me.TextColor = textColor
            Me.IconColor = iconColor
            Me.IconLiftColor = iconColor
            Me.IconGlowColor = iconColor
            Me.IconSelectedColor = iconColor
        End Sub
    End Structure

    ''' <summary>
    ''' Chip fill colors plus an optional wash layer and inner gloss layer. WashAlpha and
    ''' InnerGlossAlpha are bytes stored apart from the alpha channels of WashColor and
    ''' InnerGlossColor. Nothing here combines them, so a reader sees both values unchanged.
    ''' </summary>
    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOSelectorItemChipTheme
        Friend ReadOnly BaseTop As SKColor
        Friend ReadOnly BaseBottom As SKColor
        Friend ReadOnly BaseRim As SKColor
        Friend ReadOnly WashColor As SKColor
        Friend ReadOnly WashAlpha As Byte
        Friend ReadOnly InnerGlossColor As SKColor
        Friend ReadOnly InnerGlossAlpha As Byte
        ''' <summary>
        ''' The three Single fields are stored as given, with no range check. Negative or NaN values
        ''' pass straight through to whatever code reads them.
        ''' </summary>
        Friend ReadOnly InnerGlossFadeT As Single
        Friend ReadOnly InnerInsetMul As Single
        Friend ReadOnly InnerRadMul As Single

        Friend Sub New(ByVal baseTop As SKColor, ByVal baseBottom As SKColor, ByVal baseRim As SKColor, ByVal washColor As SKColor, ByVal washAlpha As Byte, ByVal innerGlossColor As SKColor, ByVal innerGlossAlpha As Byte, ByVal innerGlossFadeT As Single, ByVal innerInsetMul As Single, ByVal innerRadMul As Single)
            Me.BaseTop = baseTop
            Me.BaseBottom = baseBottom
            Me.BaseRim = baseRim
            Me.WashColor = washColor
            Me.WashAlpha = washAlpha
            Me.InnerGlossColor = innerGlossColor
            Me.InnerGlossAlpha = innerGlossAlpha
            Me.InnerGlossFadeT = innerGlossFadeT
            Me.InnerInsetMul = innerInsetMul
            Me.InnerRadMul = innerRadMul
        End Sub

        ''' <summary>
        ''' The three-argument form turns the wash and gloss off by giving them transparent colors
        ''' and zero alpha. It fills the Singles with the fixed defaults 0.28, 0.08 and 0.82. The
        ''' same numbers are written out again in the track theme's short constructor, so changing
        ''' them here leaves that one untouched. The implicit parameterless constructor gives 0 for
        ''' all three Singles instead of these defaults.
        ''' </summary>
        Friend Sub New(ByVal baseTop As SKColor, ByVal baseBottom As SKColor, ByVal baseRim As SKColor)
            Me.BaseTop = baseTop
            Me.BaseBottom = baseBottom
            Me.BaseRim = baseRim
            Me.WashColor = SKColors.Transparent
            Me.WashAlpha = 0
            Me.InnerGlossColor = SKColors.Transparent
            Me.InnerGlossAlpha = 0
            Me.InnerGlossFadeT = 0.28F
            Me.InnerInsetMul = 0.08F
            Me.InnerRadMul = 0.82F
        End Sub
    End Structure

    ''' <summary>
    ''' Background and text colors for a selector item's badge. Like the title theme, it is a
    ''' ReadOnly pair fixed at construction.
    ''' </summary>
    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOSelectorItemBadgeTheme
        Friend ReadOnly BackColor As SKColor
        Friend ReadOnly TextColor As SKColor

        Friend Sub New(ByVal backColor As SKColor, ByVal textColor As SKColor)
            Me.BackColor = backColor
            Me.TextColor = textColor
        End Sub
    End Structure

    ''' <summary>
    ''' Track fill for a segmented control. It has the same value set as the chip theme under Fill
    ''' and Rim names. As a structure, it is copied into every recipe and theme that holds it.
    ''' </summary>
    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOSegmentedControlTrackTheme
        Friend ReadOnly FillTop As SKColor
        Friend ReadOnly FillBottom As SKColor
        Friend ReadOnly RimColor As SKColor
        Friend ReadOnly WashColor As SKColor
        Friend ReadOnly WashAlpha As Byte
        Friend ReadOnly InnerGlossColor As SKColor
        Friend ReadOnly InnerGlossAlpha As Byte
        Friend ReadOnly InnerGlossFadeT As Single
        Friend ReadOnly InnerInsetMul As Single
        Friend ReadOnly InnerRadMul As Single

        ''' <summary>
        ''' The long form takes fill top, fill bottom and rim first, then the wash and gloss
        ''' settings. The tab strip class takes the same ten values but puts the rim color last, so
        ''' code that moves values between the two must reorder the arguments.
        ''' </summary>
        Friend Sub New(ByVal fillTop As SKColor, ByVal fillBottom As SKColor, ByVal rimColor As SKColor, ByVal washColor As SKColor, ByVal washAlpha As Byte, ByVal innerGlossColor As SKColor, ByVal innerGlossAlpha As Byte, ByVal innerGlossFadeT As Single, ByVal innerInsetMul As Single, ByVal innerRadMul As Single)
            Me.FillTop = fillTop
            Me.FillBottom = fillBottom
            Me.RimColor = rimColor
            Me.WashColor = washColor
            Me.WashAlpha = washAlpha
            Me.InnerGlossColor = innerGlossColor
            Me.InnerGlossAlpha = innerGlossAlpha
            Me.InnerGlossFadeT = innerGlossFadeT
            Me.InnerInsetMul = innerInsetMul
            Me.InnerRadMul = innerRadMul
        End Sub

        ''' <summary>
        ''' Uses the same defaults as the chip theme's short form. Wash and gloss are off through
        ''' transparent colors and zero alpha, and the Singles are set to 0.28, 0.08 and 0.82.
        ''' </summary>
        Friend Sub New(ByVal fillTop As SKColor, ByVal fillBottom As SKColor, ByVal rimColor As SKColor)
            Me.FillTop = fillTop
            Me.FillBottom = fillBottom
            Me.RimColor = rimColor
            Me.WashColor = SKColors.Transparent
            Me.WashAlpha = 0
            Me.InnerGlossColor = SKColors.Transparent
            Me.InnerGlossAlpha = 0
            Me.InnerGlossFadeT = 0.28F
            Me.InnerInsetMul = 0.08F
            Me.InnerRadMul = 0.82F
        End Sub
    End Structure

    ''' <summary>
    ''' Top and bottom fill colors for the segmented control's indicator, fixed at construction.
    ''' </summary>
    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOSegmentedControlIndicatorTheme
        Friend ReadOnly FillTop As SKColor
        Friend ReadOnly FillBottom As SKColor

        Friend Sub New(ByVal fillTop As SKColor, ByVal fillBottom As SKColor)
            Me.FillTop = fillTop
            Me.FillBottom = fillBottom
        End Sub
    End Structure

    ''' <summary>
    ''' Text colors for idle and selected segments. The code that reads them decides which one
    ''' applies.
    ''' </summary>
    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOSegmentedControlTextTheme
        Friend ReadOnly Idle As SKColor
        Friend ReadOnly Selected As SKColor

        Friend Sub New(ByVal idle As SKColor, ByVal selected As SKColor)
            Me.Idle = idle
            Me.Selected = selected
        End Sub
    End Structure

    ''' <summary>
    ''' Groups the three list theme parts. The constructor rejects Nothing for each part, so
    ''' Surface, RowSurface and RowText are never Nothing on a constructed recipe.
    ''' </summary>
    Friend NotInheritable Class ListThemeRecipe
        Private ReadOnly _surface As DRAVOLIOListSurfaceTheme
        Private ReadOnly _rowSurface As DRAVOLIOListRowSurfaceTheme
        Private ReadOnly _rowText As DRAVOLIOListRowTextTheme

        ''' <summary>
        ''' The checks run in the order surface, rowSurface, rowText. When several arguments are
        ''' Nothing, the exception names the first of them, and no field is assigned until all three
        ''' checks pass.
        ''' </summary>
        Friend Sub New(ByVal surface As DRAVOLIOListSurfaceTheme, ByVal rowSurface As DRAVOLIOListRowSurfaceTheme, ByVal rowText As DRAVOLIOListRowTextTheme)
            If surface Is Nothing Then Throw New ArgumentNullException(NameOf(surface))
            If rowSurface Is Nothing Then Throw New ArgumentNullException(NameOf(rowSurface))
            If rowText Is Nothing Then Throw New ArgumentNullException(NameOf(rowText))

            _surface = surface
            _rowSurface = rowSurface
            _rowText = rowText
        End Sub

        ''' <summary>
        ''' Returns the reference stored by the constructor. The recipe keeps no copy of its own.
        ''' </summary>
        Friend ReadOnly Property Surface() As DRAVOLIOListSurfaceTheme
            Get
                Return _surface
            End Get
        End Property

        Friend ReadOnly Property RowSurface() As DRAVOLIOListRowSurfaceTheme
            Get
                Return _rowSurface
            End Get
        End Property

        Friend ReadOnly Property RowText() As DRAVOLIOListRowTextTheme
            Get
                Return _rowText
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Groups the four tab parts. All four part types are classes, so each one is null-checked
    ''' here. The recipe and any TabTheme built from it share the same part instances.
    ''' </summary>
    Friend NotInheritable Class TabThemeRecipe
        Private ReadOnly _strip As DRAVOLIOTabStripTheme
        Private ReadOnly _item As DRAVOLIOTabItemTheme
        Private ReadOnly _nav As DRAVOLIOTabNavTheme
        Private ReadOnly _text As DRAVOLIOTabTextTheme

        ''' <summary>
        ''' The checks run in the order strip, item, nav, text, and the first Nothing in that order
        ''' is the one reported.
        ''' </summary>
        Friend Sub New(ByVal strip As DRAVOLIOTabStripTheme, ByVal item As DRAVOLIOTabItemTheme, ByVal nav As DRAVOLIOTabNavTheme, ByVal text As DRAVOLIOTabTextTheme)
            If strip Is Nothing Then Throw New ArgumentNullException(NameOf(strip))
            If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
            If nav Is Nothing Then Throw New ArgumentNullException(NameOf(nav))
            If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))

            _strip = strip
            _item = item
            _nav = nav
            _text = text
        End Sub

        Friend ReadOnly Property Strip() As DRAVOLIOTabStripTheme
            Get
                Return _strip
            End Get
        End Property

        Friend ReadOnly Property Item() As DRAVOLIOTabItemTheme
            Get
                Return _item
            End Get
        End Property

        Friend ReadOnly Property Nav() As DRAVOLIOTabNavTheme
            Get
                Return _nav
            End Get
        End Property

        Friend ReadOnly Property Text() As DRAVOLIOTabTextTheme
            Get
                Return _text
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Unlike the list and tab recipes, this one has no null checks, because its three parts are
    ''' structures and cannot be Nothing. In VB, passing Nothing for a part gives that structure's
    ''' zero default. For a track, that means every color has all channels at zero and every Single
    ''' is 0.
    ''' </summary>
    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class SegmentedControlThemeRecipe
        Private ReadOnly _track As DRAVOLIOSegmentedControlTrackTheme
        Private ReadOnly _indicator As DRAVOLIOSegmentedControlIndicatorTheme
        Private ReadOnly _text As DRAVOLIOSegmentedControlTextTheme

        ''' <summary>
        ''' Each argument is copied into its field on entry. Changing the caller's variables
        ''' afterwards does not affect the recipe.
        ''' </summary>
        Friend Sub New(ByVal track As DRAVOLIOSegmentedControlTrackTheme, ByVal indicator As DRAVOLIOSegmentedControlIndicatorTheme, ByVal text As DRAVOLIOSegmentedControlTextTheme)
            _track = track
            _indicator = indicator
            _text = text
        End Sub

        Friend ReadOnly Property Track() As DRAVOLIOSegmentedControlTrackTheme
            Get
                Return _track
            End Get
        End Property

        Friend ReadOnly Property Indicator() As DRAVOLIOSegmentedControlIndicatorTheme
            Get
                Return _indicator
            End Get
        End Property

        Friend ReadOnly Property Text() As DRAVOLIOSegmentedControlTextTheme
            Get
                Return _text
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Follows the segmented recipe's pattern, holding four structure parts taken in title, core,
    ''' chip, badge order. Passing Nothing for any of them stores that structure's zero default
    ''' rather than raising an error.
    ''' </summary>
    Friend NotInheritable Class SelectorItemThemeRecipe
        Private ReadOnly _title As DRAVOLIOSelectorItemTitleTheme
        Private ReadOnly _core As DRAVOLIOSelectorItemCoreTheme
        Private ReadOnly _chip As DRAVOLIOSelectorItemChipTheme
        Private ReadOnly _badge As DRAVOLIOSelectorItemBadgeTheme

        Friend Sub New(ByVal title As DRAVOLIOSelectorItemTitleTheme, ByVal core As DRAVOLIOSelectorItemCoreTheme, ByVal chip As DRAVOLIOSelectorItemChipTheme, ByVal badge As DRAVOLIOSelectorItemBadgeTheme)
            _title = title
            _core = core
            _chip = chip
            _badge = badge
        End Sub

        Friend ReadOnly Property Title() As DRAVOLIOSelectorItemTitleTheme
            Get
                Return _title
            End Get
        End Property

        Friend ReadOnly Property Core() As DRAVOLIOSelectorItemCoreTheme
            Get
                Return _core
            End Get
        End Property

        Friend ReadOnly Property Chip() As DRAVOLIOSelectorItemChipTheme
            Get
                Return _chip
            End Get
        End Property

        Friend ReadOnly Property Badge() As DRAVOLIOSelectorItemBadgeTheme
            Get
                Return _badge
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Tab item fill settings with the same ten values as the chip theme, but held in a class, so
    ''' the recipe and the theme share one instance. The backing fields are not ReadOnly, but they
    ''' are private and only the constructor assigns them, so the values stay fixed after
    ''' construction. There is no short constructor, so callers must supply the wash, gloss and all
    ''' three Singles explicitly.
    ''' </summary>
    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOTabItemTheme
        ''' <summary>
        ''' Parameter order matches the chip structure's long constructor: base colors and rim, wash
        ''' color and alpha, gloss color and alpha, then the fade, inset and radius values.
        ''' </summary>
        Friend Sub New(ByVal baseTop As SKColor, ByVal baseBottom As SKColor, ByVal baseRim As SKColor, ByVal washColor As SKColor, ByVal washAlpha As Byte, ByVal innerGlossColor As SKColor, ByVal innerGlossAlpha As Byte, ByVal innerGlossFadeT As Single, ByVal innerInsetMul As Single, ByVal innerRadMul As Single)
            _BaseTop = baseTop
            _BaseBottom = baseBottom
            _BaseRim = baseRim
            _WashColor = washColor
            _WashAlpha = washAlpha
            _InnerGlossColor = innerGlossColor
            _InnerGlossAlpha = innerGlossAlpha
            _InnerGlossFadeT = innerGlossFadeT
            _InnerInsetMul = innerInsetMul
            _InnerRadMul = innerRadMul
        End Sub

        Friend ReadOnly Property BaseTop() As SKColor
            Get
                Return _BaseTop
            End Get
        End Property

        Private _BaseTop As SKColor
        Friend ReadOnly Property BaseBottom() As SKColor
            Get
                Return _BaseBottom
            End Get
        End Property

        Private _BaseBottom As SKColor
        Friend ReadOnly Property BaseRim() As SKColor
            Get
                Return _BaseRim
            End Get
        End Property

        Private _BaseRim As SKColor
        Friend ReadOnly Property WashColor() As SKColor
            Get
                Return _WashColor
            End Get
        End Property

        Private _WashColor As SKColor
        ''' <summary>
        ''' Returned exactly as given. A zero alpha paired with a visible WashColor is kept as is,
        ''' because this class checks no value.
        ''' </summary>
        Friend ReadOnly Property WashAlpha() As Byte
            Get
                Return _WashAlpha
            End Get
        End Property

        Private _WashAlpha As Byte
        Friend ReadOnly Property InnerGlossColor() As SKColor
            Get
                Return _InnerGlossColor
            End Get
        End Property

        Private _InnerGlossColor As SKColor
        Friend ReadOnly Property InnerGlossAlpha() As Byte
            Get
                Return _InnerGlossAlpha
            End Get
        End Property

        Private _InnerGlossAlpha As Byte
        ''' <summary>
        ''' The three Single properties return the constructor arguments unchanged, with no clamping
        ''' or defaulting in this class.
        ''' </summary>
        Friend ReadOnly Property InnerGlossFadeT() As Single
            Get
                Return _InnerGlossFadeT
            End Get
        End Property

        Private _InnerGlossFadeT As Single
        Friend ReadOnly Property InnerInsetMul() As Single
            Get
                Return _InnerInsetMul
            End Get
        End Property

        Private _InnerInsetMul As Single
        Friend ReadOnly Property InnerRadMul() As Single
            Get
                Return _InnerRadMul
            End Get
        End Property

        Private _InnerRadMul As Single
    End Class

    ''' <summary>
    ''' A single icon color for tab navigation. It is held in a class, so the recipe and the theme
    ''' share one instance.
    ''' </summary>
    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOTabNavTheme
        Friend Sub New(ByVal iconColor As SKColor)
            _IconColor = iconColor
        End Sub

        Friend ReadOnly Property IconColor() As SKColor
            Get
                Return _IconColor
            End Get
        End Property

        Private _IconColor As SKColor
    End Class

    ''' <summary>
    ''' Tab strip fill settings, the class counterpart of the segmented track structure with the
    ''' same value set.
    ''' </summary>
    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOTabStripTheme
        ''' <summary>
        ''' The rim color is the last parameter here, whereas the track structure and the tab item
        ''' class take it third. WashColor and InnerGlossColor share its SKColor type, so a rim
        ''' value passed in their position still compiles. Named arguments keep the positions
        ''' explicit.
        ''' </summary>
        Friend Sub New(ByVal fillTop As SKColor, ByVal fillBottom As SKColor, ByVal washColor As SKColor, ByVal washAlpha As Byte, ByVal innerGlossColor As SKColor, ByVal innerGlossAlpha As Byte, ByVal innerGlossFadeT As Single, ByVal innerInsetMul As Single, ByVal innerRadMul As Single, ByVal rimColor As SKColor)
            _FillTop = fillTop
            _FillBottom = fillBottom
            _WashColor = washColor
            _WashAlpha = washAlpha
            _InnerGlossColor = innerGlossColor
            _InnerGlossAlpha = innerGlossAlpha
            _InnerGlossFadeT = innerGlossFadeT
            _InnerInsetMul = innerInsetMul
            _InnerRadMul = innerRadMul
            _RimColor = rimColor
        End Sub

        Friend ReadOnly Property FillTop() As SKColor
            Get
                Return _FillTop
            End Get
        End Property

        Private _FillTop As SKColor
        Friend ReadOnly Property FillBottom() As SKColor
            Get
                Return _FillBottom
            End Get
        End Property

        Private _FillBottom As SKColor
        Friend ReadOnly Property WashColor() As SKColor
            Get
                Return _WashColor
            End Get
        End Property

        Private _WashColor As SKColor
        Friend ReadOnly Property WashAlpha() As Byte
            Get
                Return _WashAlpha
            End Get
        End Property

        Private _WashAlpha As Byte
        Friend ReadOnly Property InnerGlossColor() As SKColor
            Get
                Return _InnerGlossColor
            End Get
        End Property

        Private _InnerGlossColor As SKColor
        Friend ReadOnly Property InnerGlossAlpha() As Byte
            Get
                Return _InnerGlossAlpha
            End Get
        End Property

        Private _InnerGlossAlpha As Byte
        Friend ReadOnly Property InnerGlossFadeT() As Single
            Get
                Return _InnerGlossFadeT
            End Get
        End Property

        Private _InnerGlossFadeT As Single
        Friend ReadOnly Property InnerInsetMul() As Single
            Get
                Return _InnerInsetMul
            End Get
        End Property

        Private _InnerInsetMul As Single
        Friend ReadOnly Property InnerRadMul() As Single
            Get
                Return _InnerRadMul
            End Get
        End Property

        Private _InnerRadMul As Single
        Friend ReadOnly Property RimColor() As SKColor
            Get
                Return _RimColor
            End Get
        End Property

        Private _RimColor As SKColor
    End Class

    ''' <summary>
    ''' Normal and disabled text colors for tabs. The code that reads them chooses between them.
    ''' </summary>
    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOTabTextTheme
        Friend Sub New(ByVal normal As SKColor, ByVal disabled As SKColor)
            _Normal = normal
            _Disabled = disabled
        End Sub

        Friend ReadOnly Property Normal() As SKColor
            Get
                Return _Normal
            End Get
        End Property

        Private _Normal As SKColor
        Friend ReadOnly Property Disabled() As SKColor
            Get
                Return _Disabled
            End Get
        End Property

        Private _Disabled As SKColor
    End Class

    ''' <summary>
    ''' Concrete selector item theme behind IMASSelectorItemTheme. It copies the four structure
    ''' parts out of a recipe at construction, so the theme keeps its own values and does not keep
    ''' the recipe.
    ''' </summary>
    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class SelectorItemTheme
        Implements IMASSelectorItemTheme

        Private ReadOnly _core As DRAVOLIOSelectorItemCoreTheme
        Private ReadOnly _title As DRAVOLIOSelectorItemTitleTheme
        Private ReadOnly _badge As DRAVOLIOSelectorItemBadgeTheme
        Private ReadOnly _chip As DRAVOLIOSelectorItemChipTheme

        ''' <summary>
        ''' Only the recipe is null-checked, because its parts are structures. Each recipe property
        ''' just returns its field, so the order of these four reads makes no difference.
        ''' </summary>
        Friend Sub New(ByVal recipe As SelectorItemThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))

            _core = recipe.Core
            _title = recipe.Title
            _badge = recipe.Badge
            _chip = recipe.Chip
        End Sub

        ''' <summary>
        ''' Returns a copy of the stored structure. Its fields are ReadOnly, so even that copy
        ''' cannot be altered field by field.
        ''' </summary>
        Public ReadOnly Property Core() As DRAVOLIOSelectorItemCoreTheme Implements IMASSelectorItemTheme.Core
            Get
                Return _core
            End Get
        End Property

        Public ReadOnly Property Title() As DRAVOLIOSelectorItemTitleTheme Implements IMASSelectorItemTheme.Title
            Get
                Return _title
            End Get
        End Property

        Public ReadOnly Property Badge() As DRAVOLIOSelectorItemBadgeTheme Implements IMASSelectorItemTheme.Badge
            Get
                Return _badge
            End Get
        End Property

        Public ReadOnly Property Chip() As DRAVOLIOSelectorItemChipTheme Implements IMASSelectorItemTheme.Chip
            Get
                Return _chip
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Concrete tab theme behind IMASTabTheme. Its four parts are classes, so the theme holds the
    ''' same instances as the recipe it was built from.
    ''' </summary>
    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class TabTheme
        Implements IMASTabTheme

        Private ReadOnly _strip As DRAVOLIOTabStripTheme
        Private ReadOnly _item As DRAVOLIOTabItemTheme
        Private ReadOnly _nav As DRAVOLIOTabNavTheme
        Private ReadOnly _text As DRAVOLIOTabTextTheme

        ''' <summary>
        ''' Only the recipe needs checking. TabThemeRecipe's single constructor rejects Nothing for
        ''' every part, so these four reads always yield instances.
        ''' </summary>
        Friend Sub New(ByVal recipe As TabThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))

            _strip = recipe.Strip
            _item = recipe.Item
            _nav = recipe.Nav
            _text = recipe.Text
        End Sub

        Public ReadOnly Property Strip() As DRAVOLIOTabStripTheme Implements IMASTabTheme.Strip
            Get
                Return _strip
            End Get
        End Property

        Public ReadOnly Property Item() As DRAVOLIOTabItemTheme Implements IMASTabTheme.Item
            Get
                Return _item
            End Get
        End Property

        Public ReadOnly Property Nav() As DRAVOLIOTabNavTheme Implements IMASTabTheme.Nav
            Get
                Return _nav
            End Get
        End Property

        Public ReadOnly Property Text() As DRAVOLIOTabTextTheme Implements IMASTabTheme.Text
            Get
                Return _text
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Concrete segmented control theme behind IMASSegmentedControlTheme. It copies the track,
    ''' indicator and text structures out of its recipe.
    ''' </summary>
    Friend NotInheritable Class SegmentedControlTheme
        Implements IMASSegmentedControlTheme

        Private ReadOnly _track As DRAVOLIOSegmentedControlTrackTheme
        Private ReadOnly _indicator As DRAVOLIOSegmentedControlIndicatorTheme
        Private ReadOnly _text As DRAVOLIOSegmentedControlTextTheme

        ''' <summary>
        ''' After this constructor, the theme does not depend on the recipe object. The two hold
        ''' equal but separate structure values.
        ''' </summary>
        Friend Sub New(ByVal recipe As SegmentedControlThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))

            _track = recipe.Track
            _indicator = recipe.Indicator
            _text = recipe.Text
        End Sub

        Public ReadOnly Property Track() As DRAVOLIOSegmentedControlTrackTheme Implements IMASSegmentedControlTheme.Track
            Get
                Return _track
            End Get
        End Property

        Public ReadOnly Property Indicator() As DRAVOLIOSegmentedControlIndicatorTheme Implements IMASSegmentedControlTheme.Indicator
            Get
                Return _indicator
            End Get
        End Property

        Public ReadOnly Property Text() As DRAVOLIOSegmentedControlTextTheme Implements IMASSegmentedControlTheme.Text
            Get
                Return _text
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One background palette made of a base background, a cold tint, a wash base and a vignette
    ''' base. All four are SKColor values taken as given, so there is no null check and no recipe
    ''' step.
    ''' </summary>
    Friend NotInheritable Class BackgroundPaletteTheme
        Implements IMASBackgroundPaletteTheme

        Private ReadOnly _baseBg As SKColor
        Private ReadOnly _coldTint As SKColor
        Private ReadOnly _washBase As SKColor
        Private ReadOnly _vignetteBase As SKColor

        ''' <summary>
        ''' The order is base, cold tint, wash, vignette. All four parameters share one type, so
        ''' swapped arguments still compile.
        ''' </summary>
        Friend Sub New(ByVal baseBg As SKColor, ByVal coldTint As SKColor, ByVal washBase As SKColor, ByVal vignetteBase As SKColor)
            _baseBg = baseBg
            _coldTint = coldTint
            _washBase = washBase
            _vignetteBase = vignetteBase
        End Sub

        Public ReadOnly Property BaseBg() As SKColor Implements IMASBackgroundPaletteTheme.BaseBg
            Get
                Return _baseBg
            End Get
        End Property

        Public ReadOnly Property ColdTint() As SKColor Implements IMASBackgroundPaletteTheme.ColdTint
            Get
                Return _coldTint
            End Get
        End Property

        Public ReadOnly Property WashBase() As SKColor Implements IMASBackgroundPaletteTheme.WashBase
            Get
                Return _washBase
            End Get
        End Property

        Public ReadOnly Property VignetteBase() As SKColor Implements IMASBackgroundPaletteTheme.VignetteBase
            Get
                Return _vignetteBase
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Concrete background theme behind IMASBackgroundTheme. It holds two palettes plus numeric
    ''' settings for lift, cooling, vignette, noise and overlay. Every value is read from a
    ''' BackgroundThemeRecipe once, in the constructor.
    ''' </summary>
    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class BackgroundTheme
        Implements IMASBackgroundTheme

        ''' <summary>
        ''' Palettes are stored as the references the recipe returns. They are not copied.
        ''' </summary>
        Private ReadOnly _default As IMASBackgroundPaletteTheme
        Private ReadOnly _secondary As IMASBackgroundPaletteTheme
        Private ReadOnly _topLift As Single
        Private ReadOnly _bottomCool As Single
        Private ReadOnly _vignetteAlpha As Byte
        Private ReadOnly _noiseEnabled As Boolean
        Private ReadOnly _noiseAlpha As Byte
        Private ReadOnly _noiseFrequency As Single
        ''' <summary>
        ''' The two octave counts are the only settings given a lower bound, applied in the
        ''' constructor.
        ''' </summary>
        Private ReadOnly _noiseOctaves As Integer
        Private ReadOnly _overlayTintStrength As Single
        Private ReadOnly _overlayTintMix As Single
        Private ReadOnly _overlayGrainAlpha As Byte
        Private ReadOnly _overlayGrainScale As Single
        Private ReadOnly _overlayNoiseFrequency As Single
        Private ReadOnly _overlayNoiseOctaves As Integer
        Private ReadOnly _vignetteRadiusFactor As Single
        Private ReadOnly _topGlowHeightBias As Single
        Private ReadOnly _vignetteCenterLiftMul As Single
        Private ReadOnly _vignetteInnerStopBase As Single
        Private ReadOnly _vignetteInnerStopLiftMul As Single
        Private ReadOnly _vignetteInnerStopMax As Single

        ''' <summary>
        ''' A missing recipe is reported as an argument error. A recipe whose Default or Secondary
        ''' palette is Nothing raises InvalidOperationException with a fixed message instead,
        ''' because the argument itself is present. Both palette checks run before any field is
        ''' assigned, so a failed call leaves no partly filled instance in use.
        ''' </summary>
        Friend Sub New(ByVal recipe As BackgroundThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            ' Default is bracketed because it is a VB keyword; Secondary needs no brackets.
            If recipe.[Default] Is Nothing Then Throw New InvalidOperationException("Recipe.Default is Nothing.")
            If recipe.Secondary Is Nothing Then Throw New InvalidOperationException("Recipe.Secondary is Nothing.")

            _default = recipe.[Default]
            _secondary = recipe.Secondary
            _topLift = recipe.TopLift
            _bottomCool = recipe.BottomCool
            _vignetteAlpha = recipe.VignetteAlpha
            _noiseEnabled = recipe.NoiseEnabled
            _noiseAlpha = recipe.NoiseAlpha
            _noiseFrequency = recipe.NoiseFrequency
            ' The octave count is clamped to at least 1 through Math.Max. A recipe value of 0 or
            ' -3 becomes 1, while 4 stays 4. No upper bound is applied.
            _noiseOctaves = Math.Max(1, recipe.NoiseOctaves)
            ' The remaining Single and Byte settings pass through unchanged. The Byte type limits
            ' the alpha settings to 0 through 255, but the Singles may be negative or NaN as far
            ' as this class is concerned.
            _overlayTintStrength = recipe.OverlayTintStrength
            _overlayTintMix = recipe.OverlayTintMix
            _overlayGrainAlpha = recipe.OverlayGrainAlpha
            _overlayGrainScale = recipe.OverlayGrainScale
            _overlayNoiseFrequency = recipe.OverlayNoiseFrequency
            ' The overlay octave count gets the same clamp, applied on its own. It does not depend
            ' on NoiseEnabled or on the other octave count.
            _overlayNoiseOctaves = Math.Max(1, recipe.OverlayNoiseOctaves)
            _vignetteRadiusFactor = recipe.VignetteRadiusFactor
            _topGlowHeightBias = recipe.TopGlowHeightBias
            _vignetteCenterLiftMul = recipe.VignetteCenterLiftMul
            _vignetteInnerStopBase = recipe.VignetteInnerStopBase
            _vignetteInnerStopLiftMul = recipe.VignetteInnerStopLiftMul
            _vignetteInnerStopMax = recipe.VignetteInnerStopMax
        End Sub

        ''' <summary>
        ''' Never Nothing, because the constructor rejects a recipe without a Default palette.
        ''' </summary>
        Public ReadOnly Property [Default]() As IMASBackgroundPaletteTheme Implements IMASBackgroundTheme.[Default]
            Get
                Return _default
            End Get
        End Property

        ''' <summary>
        ''' Never Nothing, for the same reason: the constructor checks Secondary before storing it.
        ''' </summary>
        Public ReadOnly Property Secondary() As IMASBackgroundPaletteTheme Implements IMASBackgroundTheme.Secondary
            Get
                Return _secondary
            End Get
        End Property

        Public ReadOnly Property TopLift() As Single Implements IMASBackgroundTheme.TopLift
            Get
                Return _topLift
            End Get
        End Property

        Public ReadOnly Property BottomCool() As Single Implements IMASBackgroundTheme.BottomCool
            Get
                Return _bottomCool
            End Get
        End Property

        Public ReadOnly Property VignetteAlpha() As Byte Implements IMASBackgroundTheme.VignetteAlpha
            Get
                Return _vignetteAlpha
            End Get
        End Property

        ''' <summary>
        ''' Only the stored flag. NoiseAlpha, NoiseFrequency and NoiseOctaves are still kept and
        ''' returned when this is False.
        ''' </summary>
        Public ReadOnly Property NoiseEnabled() As Boolean Implements IMASBackgroundTheme.NoiseEnabled
            Get
                Return _noiseEnabled
            End Get
        End Property

        Public ReadOnly Property NoiseAlpha() As Byte Implements IMASBackgroundTheme.NoiseAlpha
            Get
                Return _noiseAlpha
            End Get
        End Property

        Public ReadOnly Property NoiseFrequency() As Single Implements IMASBackgroundTheme.NoiseFrequency
            Get
                Return _noiseFrequency
            End Get
        End Property

        ''' <summary>
        ''' At least 1, because of the clamp in the constructor, whatever the recipe held.
        ''' </summary>
        Public ReadOnly Property NoiseOctaves() As Integer Implements IMASBackgroundTheme.NoiseOctaves
            Get
                Return _noiseOctaves
            End Get
        End Property

        Public ReadOnly Property OverlayTintStrength() As Single Implements IMASBackgroundTheme.OverlayTintStrength
            Get
                Return _overlayTintStrength
            End Get
        End Property

        Public ReadOnly Property OverlayTintMix() As Single Implements IMASBackgroundTheme.OverlayTintMix
            Get
                Return _overlayTintMix
            End Get
        End Property

        Public ReadOnly Property OverlayGrainAlpha() As Byte Implements IMASBackgroundTheme.OverlayGrainAlpha
            Get
                Return _overlayGrainAlpha
            End Get
        End Property

        Public ReadOnly Property OverlayGrainScale() As Single Implements IMASBackgroundTheme.OverlayGrainScale
            Get
                Return _overlayGrainScale
            End Get
        End Property

        Public ReadOnly Property OverlayNoiseFrequency() As Single Implements IMASBackgroundTheme.OverlayNoiseFrequency
            Get
                Return _overlayNoiseFrequency
            End Get
        End Property

        ''' <summary>
        ''' At least 1, because the constructor clamps it the same way as NoiseOctaves.
        ''' </summary>
        Public ReadOnly Property OverlayNoiseOctaves() As Integer Implements IMASBackgroundTheme.OverlayNoiseOctaves
            Get
                Return _overlayNoiseOctaves
            End Get
        End Property

        ''' <summary>
        ''' Returned as the recipe gave it. This class applies no range to the vignette radius, the
        ''' glow bias or the inner stop settings below.
        ''' </summary>
        Public ReadOnly Property VignetteRadiusFactor() As Single Implements IMASBackgroundTheme.VignetteRadiusFactor
            Get
                Return _vignetteRadiusFactor
            End Get
        End Property

        Public ReadOnly Property TopGlowHeightBias() As Single Implements IMASBackgroundTheme.TopGlowHeightBias
            Get
                Return _topGlowHeightBias
            End Get
        End Property

        Public ReadOnly Property VignetteCenterLiftMul() As Single Implements IMASBackgroundTheme.VignetteCenterLiftMul
            Get
                Return _vignetteCenterLiftMul
            End Get
        End Property

        Public ReadOnly Property VignetteInnerStopBase() As Single Implements IMASBackgroundTheme.VignetteInnerStopBase
            Get
                Return _vignetteInnerStopBase
            End Get
        End Property

        Public ReadOnly Property VignetteInnerStopLiftMul() As Single Implements IMASBackgroundTheme.VignetteInnerStopLiftMul
            Get
                Return _vignetteInnerStopLiftMul
            End Get
        End Property

        ''' <summary>
        ''' Stored as given. Nothing here compares it with VignetteInnerStopBase or
        ''' VignetteInnerStopLiftMul, so any ordering between the three is left to the code that
        ''' reads them.
        ''' </summary>
        Public ReadOnly Property VignetteInnerStopMax() As Single Implements IMASBackgroundTheme.VignetteInnerStopMax
            Get
                Return _vignetteInnerStopMax
            End Get
        End Property
    End Class
End Namespace
