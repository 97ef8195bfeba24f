Imports SkiaSharp

Namespace JalriRex.Theming
''' <summary>
''' Private state tones for a fill gradient band.
''' </summary>
Friend Structure ProgressFillStateTheme

    ''' <summary>
    ''' Leading fill color.
    ''' </summary>
    Public ReadOnly Top As SKColor

    ''' <summary>
    ''' Middle fill color.
    ''' </summary>
    Public ReadOnly Mid As SKColor

    ''' <summary>
    ''' Trailing fill color.
    ''' </summary>
    Public ReadOnly Bottom As SKColor

    ''' <summary>
    ''' Creates progress fill tones for one state.
    ''' </summary>
    Public Sub New(ByVal top As SKColor, ByVal mid As SKColor, ByVal bottom As SKColor)
        ' Top, Mid and Bottom are set once here; the structure is Friend, so its tones are visible
        ' only inside this assembly.
        Me.Top = top
        Me.Mid = mid
        Me.Bottom = bottom
    End Sub

End Structure

''' <summary>
''' Frozen fill state tones for control-local progress styling.
''' </summary>
Public Structure ProgressFillTheme

    ''' <summary>
    ''' Normal progress fill tones.
    ''' </summary>
    Friend ReadOnly Normal As ProgressFillStateTheme

    ''' <summary>
    ''' Success progress fill tones.
    ''' </summary>
    Friend ReadOnly Success As ProgressFillStateTheme

    ''' <summary>
    ''' Warning progress fill tones.
    ''' </summary>
    Friend ReadOnly Warning As ProgressFillStateTheme

    ''' <summary>
    ''' Danger progress fill tones.
    ''' </summary>
    Friend ReadOnly Danger As ProgressFillStateTheme

    ''' <summary>
    ''' Creates a progress fill state palette.
    ''' </summary>
    ''' <param name="normalState">Normal fill tones.</param>
    ''' <param name="successState">Success fill tones.</param>
    ''' <param name="warningState">Warning fill tones.</param>
    ''' <param name="dangerState">Danger fill tones.</param>
    Friend Sub New(
        ByVal normalState As ProgressFillStateTheme,
        ByVal successState As ProgressFillStateTheme,
        ByVal warningState As ProgressFillStateTheme,
        ByVal dangerState As ProgressFillStateTheme
    )


        ' The four states are Friend, so outside the assembly a ProgressFillTheme can be passed
        ' around but not inspected. Outside code can still obtain a default instance through the
        ' parameterless form every structure has, and its four states then hold default colours.
        Normal = normalState
        Success = successState
        Warning = warningState
        Danger = dangerState

    End Sub
End Structure

''' <summary>
''' Control-local progress metrics.
''' </summary>
Public Structure ProgressMetricsTheme

    ''' <summary>
    ''' Minimum progress height in device-independent pixels.
    ''' </summary>
    Public ReadOnly MinHeightDip As Single

    ''' <summary>
    ''' Progress corner radius in device-independent pixels.
    ''' </summary>
    Public ReadOnly CornerRadiusDip As Single

    ''' <summary>
    ''' Minimum visible fill width in device-independent pixels.
    ''' </summary>
    Public ReadOnly MinimumVisibleFillWidthDip As Single

    ''' <summary>
    ''' Creates progress metrics.
    ''' </summary>
    Public Sub New(
        ByVal minHeightDip As Single,
        ByVal cornerRadiusDip As Single,
        ByVal minimumVisibleFillWidthDip As Single
    )

        ' No check is made, so zero, negative or NaN values are stored as given. Values are in
        ' DIP, where 96 DIP span one inch; at 144 DPI a MinHeightDip of 8 covers 12 device pixels.
        Me.MinHeightDip = minHeightDip
        Me.CornerRadiusDip = cornerRadiusDip
        Me.MinimumVisibleFillWidthDip = minimumVisibleFillWidthDip

    End Sub

End Structure

''' <summary>
''' Control-local progress text colors.
''' </summary>
Public Structure ProgressTextTheme

    ''' <summary>
    ''' Normal progress text color.
    ''' </summary>
    Public ReadOnly Normal As SKColor

    ''' <summary>
    ''' Muted progress text color.
    ''' </summary>
    Public ReadOnly Muted As SKColor

    ''' <summary>
    ''' Creates progress text colors.
    ''' </summary>
    Public Sub New(ByVal normalCol As SKColor, ByVal mutedCol As SKColor)
        ' normalCol goes to Normal and mutedCol to Muted; both are SKColor, so a swapped call
        ' compiles.
        Me.Normal = normalCol
        Me.Muted = mutedCol
    End Sub

End Structure

''' <summary>
''' Control-local progress track colors.
''' </summary>
Public Structure ProgressTrackTheme

    ''' <summary>
    ''' Track background color.
    ''' </summary>
    Public ReadOnly Background As SKColor

    ''' <summary>
    ''' Track border color.
    ''' </summary>
    Public ReadOnly Border As SKColor

    ''' <summary>
    ''' Creates progress track colors.
    ''' </summary>
    Public Sub New(ByVal background As SKColor, ByVal border As SKColor)
        Me.Background = background
        Me.Border = border
    End Sub

End Structure

''' <summary>
''' Internal recipe bundle for control-local progress styling.
''' </summary>
Friend NotInheritable Class ProgressThemeRecipe

    Private ReadOnly _metrics As ProgressMetricsTheme
    Private ReadOnly _track As ProgressTrackTheme
    Private ReadOnly _fill As ProgressFillTheme
    Private ReadOnly _text As ProgressTextTheme

    ''' <summary>
    ''' Creates immutable progress recipe data.
    ''' </summary>
    ''' <param name="metrics">Progress metrics.</param>
    ''' <param name="track">Track colors.</param>
    ''' <param name="fill">Fill state palette.</param>
    ''' <param name="text">Text colors.</param>
    Public Sub New(ByVal metrics As ProgressMetricsTheme,
                   ByVal track As ProgressTrackTheme,
                   ByVal fill As ProgressFillTheme,
                   ByVal text As ProgressTextTheme)
        ' All four parts are structures copied in by value, so the recipe needs no null checks and
        ' keeps its own copies.
        _metrics = metrics
        _track = track
        _fill = fill
        _text = text
    End Sub

    ''' <summary>
    ''' Progress metrics.
    ''' </summary>
    Public ReadOnly Property Metrics As ProgressMetricsTheme
        Get
            Return _metrics
        End Get
    End Property

    ''' <summary>
    ''' Progress track colors.
    ''' </summary>
    Public ReadOnly Property Track As ProgressTrackTheme
        Get
            Return _track
        End Get
    End Property

    ''' <summary>
    ''' Progress fill palette.
    ''' </summary>
    Public ReadOnly Property Fill As ProgressFillTheme
        Get
            Return _fill
        End Get
    End Property

    ''' <summary>
    ''' Progress text colors.
    ''' </summary>
    Public ReadOnly Property Text As ProgressTextTheme
        Get
            Return _text
        End Get
    End Property

End Class

''' <summary>
''' Public stateful theme facade for control-local progress styling.
''' </summary>
Public NotInheritable Class ProgressTheme
    Implements IProgressTheme

    Private ReadOnly _metrics As ProgressMetricsTheme
    Private ReadOnly _track As ProgressTrackTheme
    Private ReadOnly _fill As ProgressFillTheme
    Private ReadOnly _text As ProgressTextTheme

    ''' <summary>
    ''' Creates a theme facade from immutable recipe data.
    ''' </summary>
    ''' <param name="recipe">Immutable progress recipe.</param>
    Friend Sub New(ByVal recipe As ProgressThemeRecipe)

        ' Fail with the parameter name here; reading Metrics from a null recipe would otherwise
        ' throw a less specific NullReferenceException.
        If recipe Is Nothing Then
            Throw New ArgumentNullException(NameOf(recipe))
        End If

        ' Structure properties return copies, so the facade keeps values of its own rather than
        ' references into the recipe.
        _metrics = recipe.Metrics
        _track = recipe.Track
        _fill = recipe.Fill
        _text = recipe.Text

    End Sub

    ''' <summary>
    ''' Control-local progress metrics.
    ''' </summary>
    Public ReadOnly Property Metrics As ProgressMetricsTheme Implements IProgressTheme.Metrics
        Get
            ' Returns a copy; callers cannot change the theme's metrics through it.
            Return _metrics
        End Get
    End Property

    ''' <summary>
    ''' Control-local progress track colors.
    ''' </summary>
    Public ReadOnly Property Track As ProgressTrackTheme Implements IProgressTheme.Track
        Get
            Return _track
        End Get
    End Property

    ''' <summary>
    ''' Control-local progress fill palette.
    ''' </summary>
    Public ReadOnly Property Fill As ProgressFillTheme Implements IProgressTheme.Fill
        Get
            ' Outside this assembly the returned palette exposes no readable state, since its
            ' fields are Friend.
            Return _fill
        End Get
    End Property

    ''' <summary>
    ''' Control-local progress text colors.
    ''' </summary>
    Public ReadOnly Property Text As ProgressTextTheme Implements IProgressTheme.Text
        Get
            Return _text
        End Get
    End Property

End Class
End Namespace
