' Describes a progress bar as immutable parts: size metrics, track colors, top, mid and bottom
' fill colors for four states, and text colors. ProgressThemeRecipe bundles the four parts, and
' ProgressTheme copies each one out of the recipe once, at construction, and serves them through
' IMASProgressTheme. Because every part is a structure, the theme holds its own copies and never
' shares an instance with the recipe.
Imports System.ComponentModel
Imports SkiaSharp

Namespace ZenleNor.Theming
''' <summary>
''' A set of three colors from top to bottom. DRAVOLIOProgressFillTheme uses four of these, one for
''' each state.
''' </summary>
Friend Structure ProgressFillStateTheme
    Friend Sub New(top As SKColor,
                   mid As SKColor,
                   bottom As SKColor)
        Me.Top = top
        Me.Mid = mid
        Me.Bottom = bottom
    End Sub

    Friend ReadOnly Top As SKColor
    Friend ReadOnly Mid As SKColor
    Friend ReadOnly Bottom As SKColor
End Structure

<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend Structure DRAVOLIOProgressFillTheme
    ''' <summary>
    ''' Each state arrives as a whole ProgressFillStateTheme, so Fill.Warning.Mid, for example,
    ''' reads the middle color of the warning set.
    ''' </summary>
    Friend Sub New(normalState As ProgressFillStateTheme,
                   successState As ProgressFillStateTheme,
                   warningState As ProgressFillStateTheme,
                   dangerState As ProgressFillStateTheme)
        Me.Normal = normalState
        Me.Success = successState
        Me.Warning = warningState
        Me.Danger = dangerState
    End Sub

    Friend ReadOnly Normal As ProgressFillStateTheme
    Friend ReadOnly Success As ProgressFillStateTheme
    Friend ReadOnly Warning As ProgressFillStateTheme
    Friend ReadOnly Danger As ProgressFillStateTheme
End Structure

<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend Structure DRAVOLIOProgressMetricsTheme
    ''' <summary>
    ''' The values are stored as given with no range checks, so zero or negative sizes pass through
    ''' unchanged.
    ''' </summary>
    Friend Sub New(minHeightDip As Single,
                   cornerRadiusDip As Single,
                   minimumVisibleFillWidthDip As Single)
        Me.MinHeightDip = minHeightDip
        Me.CornerRadiusDip = cornerRadiusDip
        Me.MinimumVisibleFillWidthDip = minimumVisibleFillWidthDip
    End Sub

    Friend ReadOnly MinHeightDip As Single
    Friend ReadOnly CornerRadiusDip As Single
    Friend ReadOnly MinimumVisibleFillWidthDip As Single
End Structure

<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend Structure DRAVOLIOProgressTrackTheme
    ''' <summary>
    ''' Two colors, the track background and its border, which are set only here.
    ''' </summary>
    Friend Sub New(background As SKColor,
                   border As SKColor)
        Me.Background = background
        Me.Border = border
    End Sub

    Friend ReadOnly Background As SKColor
    Friend ReadOnly Border As SKColor
End Structure

<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend Structure DRAVOLIOProgressTextTheme
    ''' <summary>
    ''' normalCol and mutedCol become Normal and Muted; neither is validated.
    ''' </summary>
    Friend Sub New(normalCol As SKColor,
                   mutedCol As SKColor)
        Me.Normal = normalCol
        Me.Muted = mutedCol
    End Sub

    Friend ReadOnly Normal As SKColor
    Friend ReadOnly Muted As SKColor
End Structure

<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class ProgressTheme
    Implements IMASProgressTheme

    Private ReadOnly _metrics As DRAVOLIOProgressMetricsTheme
    Private ReadOnly _track As DRAVOLIOProgressTrackTheme
    Private ReadOnly _fill As DRAVOLIOProgressFillTheme
    Private ReadOnly _text As DRAVOLIOProgressTextTheme

    ''' <summary>
    ''' Only the recipe needs a Nothing check, because its four parts are structures and cannot be
    ''' Nothing.
    ''' </summary>
    Friend Sub New(recipe As ProgressThemeRecipe)
        If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))

        ' Assigning a structure copies it, so these fields hold values fixed at construction.
        _metrics = recipe.Metrics
        _track = recipe.Track
        _fill = recipe.Fill
        _text = recipe.Text
    End Sub

    Public ReadOnly Property Metrics As DRAVOLIOProgressMetricsTheme Implements IMASProgressTheme.Metrics
        Get
            Return _metrics
        End Get
    End Property

    Public ReadOnly Property Track As DRAVOLIOProgressTrackTheme Implements IMASProgressTheme.Track
        Get
            Return _track
        End Get
    End Property

    Public ReadOnly Property Fill As DRAVOLIOProgressFillTheme Implements IMASProgressTheme.Fill
        Get
            Return _fill
        End Get
    End Property

    Public ReadOnly Property Text As DRAVOLIOProgressTextTheme Implements IMASProgressTheme.Text
        Get
            Return _text
        End Get
    End Property
End Class
End Namespace
