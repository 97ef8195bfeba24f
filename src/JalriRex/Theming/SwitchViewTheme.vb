' Defines the toggle switch label and thumb color groups, and the public ToggleSwitchTheme that
' exposes them through IToggleSwitchTheme together with a track group. The theme's Friend
' constructor takes a ToggleSwitchThemeRecipe, rejects Nothing, and copies the track, thumb and
' text groups once. The getters then return those stored values. The two color groups use
' auto-implemented read-only properties, so each color is set only in its constructor.
Imports SkiaSharp

Namespace JalriRex.Theming
''' <summary>
''' Control-local text colors for toggle switch labels.
''' </summary>
Public NotInheritable Class ToggleSwitchTextTheme

    Public Sub New(normal As SKColor, disabled As SKColor)
        Me.Normal = normal
        Me.Disabled = disabled
    End Sub

    Public ReadOnly Property Normal As SKColor

    Public ReadOnly Property Disabled As SKColor

End Class

''' <summary>
''' Control-local thumb fill and border colors for toggle switches.
''' </summary>
Public NotInheritable Class ToggleSwitchThumbTheme

    ''' <summary>
    ''' Six same-typed parameters are assigned by position: off fill and border, on fill and border,
    ''' disabled fill and border. Passing them in another order compiles but swaps colors.
    ''' </summary>
    Public Sub New(offFill As SKColor, offBorder As SKColor, onFill As SKColor, onBorder As SKColor, disabledFill As SKColor, disabledBorder As SKColor)
        Me.OffFill = offFill
        Me.OffBorder = offBorder
        Me.OnFill = onFill
        Me.OnBorder = onBorder
        Me.DisabledFill = disabledFill
        Me.DisabledBorder = disabledBorder
    End Sub

    Public ReadOnly Property OffFill As SKColor

    Public ReadOnly Property OffBorder As SKColor

    Public ReadOnly Property OnFill As SKColor

    Public ReadOnly Property OnBorder As SKColor

    Public ReadOnly Property DisabledFill As SKColor

    Public ReadOnly Property DisabledBorder As SKColor

End Class

''' <summary>
''' Public stateful theme facade for ToggleSwitch styling.
''' </summary>
Public NotInheritable Class ToggleSwitchTheme
    Implements IToggleSwitchTheme

    Private ReadOnly _track As ToggleSwitchTrackTheme
    Private ReadOnly _thumb As ToggleSwitchThumbTheme
    Private ReadOnly _text As ToggleSwitchTextTheme

    Friend Sub New(recipe As ToggleSwitchThemeRecipe)
        ' Each group is read once from the recipe. Later reads of Track, Thumb and Text return the
        ' stored values without consulting the recipe again.
        If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
        _track = recipe.Track
        _thumb = recipe.Thumb
        _text = recipe.Text
    End Sub

    Public ReadOnly Property Track As ToggleSwitchTrackTheme Implements IToggleSwitchTheme.Track

        Get
            Return _track
        End Get

    End Property

    Public ReadOnly Property Thumb As ToggleSwitchThumbTheme Implements IToggleSwitchTheme.Thumb

        Get
            Return _thumb
        End Get

    End Property

    Public ReadOnly Property Text As ToggleSwitchTextTheme Implements IToggleSwitchTheme.Text

        Get
            Return _text
        End Get

    End Property

End Class
End Namespace
