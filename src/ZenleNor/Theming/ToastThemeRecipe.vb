' Builds the toast theme input in three layers. A tone palette pairs an accent color with a
' lifetime bar color, a tones object holds one palette for each of five tones, and
' ToastThemeRecipe pairs the tones with the text colors for ToastTheme. The palettes must exist
' before the tones object, and both text and tones before the recipe, since each constructor
' rejects Nothing.
Imports System.ComponentModel

Namespace ZenleNor.Theming
Friend NotInheritable Class ToastTonePaletteTheme
    ''' <summary>
    ''' No checks are made: both colors are structures and are stored as given.
    ''' </summary>
    Friend Sub New(accent As SkiaSharp.SKColor,
                   lifetimeBar As SkiaSharp.SKColor)
        Me.Accent = accent
        Me.LifetimeBar = lifetimeBar
    End Sub

    Friend ReadOnly Property Accent As SkiaSharp.SKColor
    Friend ReadOnly Property LifetimeBar As SkiaSharp.SKColor
End Class

<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOToastTonesTheme
    ''' <summary>
    ''' Five palettes, one for each tone, fixed at construction and read back through the matching
    ''' properties.
    ''' </summary>
    Private ReadOnly _neutral As ToastTonePaletteTheme
    Private ReadOnly _info As ToastTonePaletteTheme
    Private ReadOnly _success As ToastTonePaletteTheme
    Private ReadOnly _warning As ToastTonePaletteTheme
    Private ReadOnly _danger As ToastTonePaletteTheme

    Friend Sub New(neutral As ToastTonePaletteTheme,
                   info As ToastTonePaletteTheme,
                   success As ToastTonePaletteTheme,
                   warning As ToastTonePaletteTheme,
                   danger As ToastTonePaletteTheme)
        ' There is no check for duplicates, so one palette instance may serve several tones. For
        ' example, passing the same palette as warning and danger makes Warning and Danger return
        ' the same object.
        If neutral Is Nothing Then Throw New ArgumentNullException(NameOf(neutral))
        If info Is Nothing Then Throw New ArgumentNullException(NameOf(info))
        If success Is Nothing Then Throw New ArgumentNullException(NameOf(success))
        If warning Is Nothing Then Throw New ArgumentNullException(NameOf(warning))
        If danger Is Nothing Then Throw New ArgumentNullException(NameOf(danger))

        _neutral = neutral
        _info = info
        _success = success
        _warning = warning
        _danger = danger
    End Sub

    Friend ReadOnly Property Neutral As ToastTonePaletteTheme
        Get
            Return _neutral
        End Get
    End Property

    Friend ReadOnly Property Info As ToastTonePaletteTheme
        Get
            Return _info
        End Get
    End Property

    Friend ReadOnly Property Success As ToastTonePaletteTheme
        Get
            Return _success
        End Get
    End Property

    Friend ReadOnly Property Warning As ToastTonePaletteTheme
        Get
            Return _warning
        End Get
    End Property

    Friend ReadOnly Property Danger As ToastTonePaletteTheme
        Get
            Return _danger
        End Get
    End Property
End Class

''' <summary>
''' The final bundle handed to ToastTheme. Both parts are required and kept by reference.
''' </summary>
Friend NotInheritable Class ToastThemeRecipe
    Friend Sub New(text As DRAVOLIOToastTextTheme, tones As DRAVOLIOToastTonesTheme)
        ' Text is checked before tones, so with both Nothing the exception names text.
        If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
        If tones Is Nothing Then Throw New ArgumentNullException(NameOf(tones))

        _text = text
        _tones = tones
    End Sub

    Private ReadOnly _text As DRAVOLIOToastTextTheme
    Private ReadOnly _tones As DRAVOLIOToastTonesTheme

    Friend ReadOnly Property Text As DRAVOLIOToastTextTheme
        Get
            Return _text
        End Get
    End Property

    Friend ReadOnly Property Tones As DRAVOLIOToastTonesTheme
        Get
            Return _tones
        End Get
    End Property
End Class
End Namespace
