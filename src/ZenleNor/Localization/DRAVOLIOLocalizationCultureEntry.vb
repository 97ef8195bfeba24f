Namespace ZenleNor.Localization
''' <summary>
''' Every string is trimmed and null becomes empty, so no property returns Nothing. A
''' whitespace-only separator or pattern becomes empty. Text direction and layout flow are
''' independent: IsRightToLeft does not imply UsesMirroredLayout.
''' </summary>
Friend NotInheritable Class DRAVOLIOLocalizationCultureEntry
    ''' <summary>
    ''' Enum arguments are stored as given, with no normalization and no range check, so a value
    ''' outside the named members is kept and later fails both mirrored-layout and right-to-left
    ''' tests.
    ''' </summary>
    Friend Sub New(ByVal cultureName As String, ByVal englishName As String, ByVal nativeName As String, ByVal displayName As String, ByVal textDirection As DRAVOLIOLocalizationTextDirection, ByVal layoutFlow As DRAVOLIOLocalizationLayoutFlow, ByVal decimalSeparator As String, ByVal shortDatePattern As String)
        Me.CultureName = Normalize(cultureName)
        Me.EnglishName = Normalize(englishName)
        Me.NativeName = Normalize(nativeName)
        Me.DisplayName = Normalize(displayName)
        Me.TextDirection = textDirection
        Me.LayoutFlow = layoutFlow
        Me.DecimalSeparator = Normalize(decimalSeparator)
        Me.ShortDatePattern = Normalize(shortDatePattern)
    End Sub

    ''' <summary>
    ''' Get-only auto-properties are assigned once in the constructor, so an entry never changes
    ''' after it is built.
    ''' </summary>
    Friend ReadOnly Property CultureName As String
    Friend ReadOnly Property EnglishName As String
    Friend ReadOnly Property NativeName As String
    Friend ReadOnly Property DisplayName As String
    Friend ReadOnly Property TextDirection As DRAVOLIOLocalizationTextDirection
    Friend ReadOnly Property LayoutFlow As DRAVOLIOLocalizationLayoutFlow
    Friend ReadOnly Property DecimalSeparator As String
    Friend ReadOnly Property ShortDatePattern As String

    ''' <summary>
    ''' Only the RightToLeft member yields True; every other TextDirection value, including an
    ''' unnamed numeric one, yields False.
    ''' </summary>
    Friend ReadOnly Property IsRightToLeft As Boolean
        Get
            Return Me.TextDirection = DRAVOLIOLocalizationTextDirection.RightToLeft
        End Get
    End Property

    ''' <summary>
    ''' Reads LayoutFlow alone, so an entry can mirror its layout while its text runs left to right.
    ''' </summary>
    Friend ReadOnly Property UsesMirroredLayout As Boolean
        Get
            Return Me.LayoutFlow = DRAVOLIOLocalizationLayoutFlow.Mirrored
        End Get
    End Property

    ''' <summary>
    ''' Trim strips only leading and trailing white space: " , " becomes ",", "   " becomes empty,
    ''' and the inner spaces of "dd MM yyyy" stay.
    ''' </summary>
    Private Shared Function Normalize(ByVal value As String) As String
        Return If(value, String.Empty).Trim()
    End Function

End Class
End Namespace
