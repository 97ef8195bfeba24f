' Outcome of an icon lookup, created only through the three shared factories, so each instance
' comes in one consistent shape. Each private constructor sets at most one presence flag, so
' HasSkImage and HasDravolioIcon are never both true. ImageRole is Icon unless FromImage is given
' another role.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Namespace ZenleNor.Icons

    ''' <summary>
    ''' Holds an SKImage, a DRAVOLIOIconKind, or nothing at all (None). HasIcon is true when either
    ''' of the first two is present.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Public NotInheritable Class DRAVOLIOIconResult

        ''' <summary>
        ''' Used by None: there is no image and no kind, both flags are False, and IconKind keeps
        ''' its default value.
        ''' </summary>
        Private Sub New()
            Me._ImageRole = DRAVOLIOIconImageRole.Icon
        End Sub

        Private Sub New(
            ByVal image As SKImage,
            ByVal role As DRAVOLIOIconImageRole
        )
            Me._Image = image
            Me._ImageRole = role
            ' Reached only from FromImage after its null check, so this is always True.
            Me._HasSkImage = image IsNot Nothing
        End Sub

        Private Sub New(
            ByVal kind As DRAVOLIOIconKind
        )
            Me._IconKind = kind
            ' Set whatever the kind's value is, so any kind, including the enum's default, counts
            ' as an icon.
            Me._HasDravolioIcon = True
            Me._ImageRole = DRAVOLIOIconImageRole.Icon
        End Sub

        Public ReadOnly Property ImageRole As DRAVOLIOIconImageRole
            Get
                Return Me._ImageRole
            End Get
        End Property

        Public ReadOnly Property HasSkImage As Boolean
            Get
                Return Me._HasSkImage
            End Get
        End Property

        Public ReadOnly Property Image As SKImage
            Get
                Return Me._Image
            End Get
        End Property

        Public ReadOnly Property HasDravolioIcon As Boolean
            Get
                Return Me._HasDravolioIcon
            End Get
        End Property

        Public ReadOnly Property IconKind As DRAVOLIOIconKind
            Get
                Return Me._IconKind
            End Get
        End Property

        Public ReadOnly Property HasIcon As Boolean
            Get
                Return Me.HasSkImage OrElse Me.HasDravolioIcon
            End Get
        End Property

        ''' <summary>
        ''' Creates a new empty instance on every call rather than sharing one.
        ''' </summary>
        Public Shared Function None() As DRAVOLIOIconResult
            Return New DRAVOLIOIconResult()
        End Function

        Public Shared Function FromImage(
            ByVal image As SKImage,
            Optional ByVal role As DRAVOLIOIconImageRole = DRAVOLIOIconImageRole.Icon
        ) As DRAVOLIOIconResult

            ' A null image yields None, so any role passed along with it is dropped and ImageRole
            ' reports Icon.
            If image Is Nothing Then
                Return DRAVOLIOIconResult.None()
            End If

            Return New DRAVOLIOIconResult(image, role)
        End Function

        Public Shared Function FromDravolioIcon(
            ByVal kind As DRAVOLIOIconKind
        ) As DRAVOLIOIconResult

            Return New DRAVOLIOIconResult(kind)
        End Function

        ''' <summary>
        ''' All fields are set only in the constructors.
        ''' </summary>
        Private ReadOnly _Image As SKImage
        Private ReadOnly _HasSkImage As Boolean
        Private ReadOnly _ImageRole As DRAVOLIOIconImageRole
        Private ReadOnly _HasDravolioIcon As Boolean
        Private ReadOnly _IconKind As DRAVOLIOIconKind

    End Class

End Namespace
