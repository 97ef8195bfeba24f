' Holds two value types produced during arrange. DRAVOLIOLayoutPlacement pairs a control with its
' logical bounds and an optional clip, and the applier receives these through the arrange result.
' DRAVOLIOLayoutScrollRequest carries a scroll key, the viewport rectangle, and the content and
' viewport heights that the composition scroll state uses to work out offsets. Both are fixed once
' constructed.
Option Strict On
Option Explicit On

Imports SkiaSharp

Imports JalriRex.Controls

Namespace JalriRex.Composition
Public NotInheritable Class DRAVOLIOLayoutPlacement

    Public ReadOnly Property Control As ControlsBase
        Get
            Return _Control
        End Get
    End Property
    Private _Control As ControlsBase

    Public ReadOnly Property BoundsLogical As SKRect
        Get
            Return _BoundsLogical
        End Get
    End Property
    Private _BoundsLogical As SKRect

    Public ReadOnly Property ClipLogical As SKRect?
        Get
            Return _ClipLogical
        End Get
    End Property
    Private _ClipLogical As SKRect?

    ''' <summary>
    ''' Creates a placement with no clip.
    ''' </summary>
    Public Sub New(ByVal control As ControlsBase, ByVal boundsLogical As SKRect)
        Me.New(control, boundsLogical, Nothing)
    End Sub

    Public Sub New(ByVal control As ControlsBase, ByVal boundsLogical As SKRect, ByVal clipLogical As SKRect?)
        ' A placement always has a control, so consumers do not need to check for Nothing.
        If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
        _Control = control
        _BoundsLogical = boundsLogical
        _ClipLogical = clipLogical
    End Sub

End Class



''' <summary>
''' Friend, so scroll requests stay inside the assembly.
''' </summary>
Friend NotInheritable Class DRAVOLIOLayoutScrollRequest

    Public ReadOnly Property Key As String
        Get
            Return _Key
        End Get
    End Property
    Private _Key As String

    Public ReadOnly Property ViewportLogical As SKRect
        Get
            Return _ViewportLogical
        End Get
    End Property
    Private _ViewportLogical As SKRect

    Public ReadOnly Property ContentHeightLogical As Single
        Get
            Return _ContentHeightLogical
        End Get
    End Property
    Private _ContentHeightLogical As Single

    Public ReadOnly Property ViewportHeightLogical As Single
        Get
            Return _ViewportHeightLogical
        End Get
    End Property
    Private _ViewportHeightLogical As Single

    Public Sub New(ByVal key As String,
               ByVal viewportLogical As SKRect,
               ByVal contentHeightLogical As Single,
               ByVal viewportHeightLogical As Single)

        ' Trims the key, and a Nothing or blank key becomes "DRAVOLIOPage.Form.Scroll", so " List
        ' " becomes "List".
        _Key = NormalizeKey(key)
        _ViewportLogical = viewportLogical
        ' Both heights are clamped, so NaN, infinite or negative values arrive as 0.
        _ContentHeightLogical = SafeNonNegative(contentHeightLogical)
        _ViewportHeightLogical = SafeNonNegative(viewportHeightLogical)
    End Sub
    Private Shared Function NormalizeKey(ByVal value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return "DRAVOLIOPage.Form.Scroll"
        End If
        Return value.Trim()
    End Function
    Private Shared Function SafeNonNegative(ByVal value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
            Return 0.0F
        End If
        Return value
    End Function


End Class
End Namespace
