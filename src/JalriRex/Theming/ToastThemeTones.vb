Imports SkiaSharp

Namespace JalriRex.Theming
''' <summary>
''' Internal semantic toast tones borrowed from the global notification roles.
''' </summary>
Friend NotInheritable Class ToastTonePaletteTheme

    ''' <summary>
    ''' Creates one semantic tone.
    ''' </summary>
    ''' <param name="accent">Accent stripe color.</param>
    ''' <param name="lifetimeBar">Lifetime bar fill color.</param>
    Public Sub New(accent As SKColor, lifetimeBar As SKColor)

        ' ToastTonePaletteTheme is Friend, so only code in this assembly can build or read a tone;
        ' the two colours are fixed after this.
        Me.Accent = accent
        Me.LifetimeBar = lifetimeBar

    End Sub

    ''' <summary>
    ''' Accent stripe color.
    ''' </summary>
    Public ReadOnly Property Accent As SKColor

    ''' <summary>
    ''' Lifetime bar fill color.
    ''' </summary>
    Public ReadOnly Property LifetimeBar As SKColor

End Class

''' <summary>
''' Public semantic toast tone facade.
''' </summary>
Public NotInheritable Class ToastTonesTheme

    Private ReadOnly _neutral As ToastTonePaletteTheme
    Private ReadOnly _info As ToastTonePaletteTheme
    Private ReadOnly _success As ToastTonePaletteTheme
    Private ReadOnly _warning As ToastTonePaletteTheme
    Private ReadOnly _danger As ToastTonePaletteTheme

    ''' <summary>
    ''' Creates the toast tone bundle.
    ''' </summary>
    ''' <param name="neutral">Neutral tone.</param>
    ''' <param name="info">Informational tone.</param>
    ''' <param name="success">Success tone.</param>
    ''' <param name="warning">Warning tone.</param>
    ''' <param name="danger">Danger tone.</param>
    Friend Sub New(
        neutral As ToastTonePaletteTheme,
        info As ToastTonePaletteTheme,
        success As ToastTonePaletteTheme,
        warning As ToastTonePaletteTheme,
        danger As ToastTonePaletteTheme
    )

        ' Every tone is required; each check names the missing one, so a built bundle never
        ' returns Nothing from its properties.
        If neutral Is Nothing Then Throw New ArgumentNullException(NameOf(neutral))
        If info Is Nothing Then Throw New ArgumentNullException(NameOf(info))
        If success Is Nothing Then Throw New ArgumentNullException(NameOf(success))
        If warning Is Nothing Then Throw New ArgumentNullException(NameOf(warning))
        If danger Is Nothing Then Throw New ArgumentNullException(NameOf(danger))

        ' Nothing rejects passing one instance for several roles; each of those properties then
        ' returns that same object.
        _neutral = neutral
        _info = info
        _success = success
        _warning = warning
        _danger = danger

    End Sub

    ''' <summary>
    ''' These accessors are Friend although the class is public, so tones are readable only inside
    ''' this assembly.
    ''' </summary>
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
End Namespace
