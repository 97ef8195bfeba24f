' Holds the settings that DRAVOLIOApplicationStartupShellChrome turns into a panel shell spec:
' header text and parts, density, strengths, style and material keys, padding in dip, an outer
' margin in logical units, decorative draw flags and two behaviour switches. Setters store values
' exactly as given. Normalization happens only when Clone builds a copy, and the chrome class
' clones on every way in and out, so the chrome only ever works with normalized values. With its
' default title, StartupDialog gives the same values as the plain constructor.
Imports System.ComponentModel
Imports ZenleNor.Icons
Imports ZenleNor.Rendering

Namespace ZenleNor.Application
<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOApplicationStartupShellOptions
    Inherits Object

#Region "Factory"

    ''' <summary>
    ''' The With block runs after the constructor, so IconKind keeps the constructor's Info. The
    ''' title is trimmed, and a blank title becomes "DRAVOLIO".
    ''' </summary>
    Friend Shared Function StartupDialog(Optional title As String = "DRAVOLIO") As DRAVOLIOApplicationStartupShellOptions
        ' Every other value in the block repeats the constructor default, so with the default
        ' title the result equals a plain New instance.
        Return New DRAVOLIOApplicationStartupShellOptions() With {
            .Title = NormalizeTitle(title),
            .Subtitle = String.Empty,
            .ShowIcon = False,
            .ShowCloseButton = False,
            .HeaderSize = DRAVOLIOPanelShellHeaderSize.Compact,
            .Density = DRAVOLIOPanelShellDensity.Normal,
            .BorderStrength = DRAVOLIOPanelShellStrength.Level5,
            .SurfaceStrength = DRAVOLIOPanelShellStrength.Level5,
            .SurfaceVisualStyleKey = "platform.dialog-frame",
            .SurfaceMaterialKey = "auto",
            .PaddingLeftDip = 0.0F, .PaddingTopDip = 0.0F, .PaddingRightDip = 0.0F, .PaddingBottomDip = 0.0F,
            .ShellMarginLogical = 18.0F,
            .DrawSeparator = True, .DrawGloss = True, .DrawCrown = True, .DrawSeam = True, .DrawInnerRim = True,
            .AllowHeaderDrag = True,
            .ClearCanvasBeforeDraw = True
            }
    End Function

#End Region

    ''' <summary>
    ''' Not normalized on assignment: a blank value stays blank until Clone or the spec builder
    ''' replaces it with "DRAVOLIO".
    ''' </summary>
    Friend Property Title As String
    Friend Property Subtitle As String
    Friend Property ShowIcon As Boolean
    Friend Property IconKind As DRAVOLIOIconKind
    Friend Property ShowCloseButton As Boolean
    Friend Property HeaderSize As DRAVOLIOPanelShellHeaderSize
    Friend Property Density As DRAVOLIOPanelShellDensity
    Friend Property BorderStrength As DRAVOLIOPanelShellStrength
    Friend Property SurfaceStrength As DRAVOLIOPanelShellStrength
    ''' <summary>
    ''' Also free text here; the chrome trims both keys and substitutes the defaults when they are
    ''' blank.
    ''' </summary>
    Friend Property SurfaceVisualStyleKey As String
    Friend Property SurfaceMaterialKey As String
    ''' <summary>
    ''' The four padding values are forwarded to the spec in dip, without any dpi scaling by the
    ''' chrome.
    ''' </summary>
    Friend Property PaddingLeftDip As Single
    Friend Property PaddingTopDip As Single
    Friend Property PaddingRightDip As Single
    Friend Property PaddingBottomDip As Single
    ''' <summary>
    ''' Multiplied by the normalized dpi to give the pixel inset on all four sides; 18 at scale 1.25
    ''' gives 22.5 px.
    ''' </summary>
    Friend Property ShellMarginLogical As Single

    Friend Property DrawSeparator As Boolean
    Friend Property DrawGloss As Boolean
    Friend Property DrawCrown As Boolean
    Friend Property DrawSeam As Boolean
    Friend Property DrawInnerRim As Boolean
    ''' <summary>
    ''' Read by MouseDown on each press, so turning it off stops new drags but does not end one
    ''' already running.
    ''' </summary>
    Friend Property AllowHeaderDrag As Boolean
    ''' <summary>
    ''' When True, Draw clears the whole canvas to transparent before drawing the frame.
    ''' </summary>
    Friend Property ClearCanvasBeforeDraw As Boolean

    Public Sub New()
        Title = "DRAVOLIO"
        Subtitle = String.Empty
        ShowIcon = False
        IconKind = DRAVOLIOIconKind.Info
        ShowCloseButton = False
        HeaderSize = DRAVOLIOPanelShellHeaderSize.Compact
        Density = DRAVOLIOPanelShellDensity.Normal
        BorderStrength = DRAVOLIOPanelShellStrength.Level5
        SurfaceStrength = DRAVOLIOPanelShellStrength.Level5
        SurfaceVisualStyleKey = "platform.dialog-frame"
        SurfaceMaterialKey = "auto"
        PaddingLeftDip = 0.0F
        PaddingTopDip = 0.0F
        PaddingRightDip = 0.0F
        PaddingBottomDip = 0.0F
        ShellMarginLogical = 18.0F
        DrawSeparator = True
        DrawGloss = True
        DrawCrown = True
        DrawSeam = True
        DrawInnerRim = True
        AllowHeaderDrag = True
        ClearCanvasBeforeDraw = True
    End Sub

#Region "Clone"

    ''' <summary>
    ''' Clone normalizes while it copies, so the copy can differ from the source. For example, a
    ''' Title of "  " becomes "DRAVOLIO" and a Subtitle of Nothing becomes an empty string. The second
    ''' argument of each key and padding normalizer matches the constructor default.
    ''' </summary>
    Friend Function Clone() As DRAVOLIOApplicationStartupShellOptions
        ' IconKind and all Boolean flags are copied unchanged; only the text, enum, key and size
        ' values are normalized.
        Return New DRAVOLIOApplicationStartupShellOptions() With {
            .Title = NormalizeTitle(Me.Title),
            .Subtitle = NormalizeText(Me.Subtitle),
            .ShowIcon = Me.ShowIcon,
            .IconKind = Me.IconKind,
            .ShowCloseButton = Me.ShowCloseButton,
            .HeaderSize = DRAVOLIOPanelShellValueNormalizer.NormalizeHeaderSize(Me.HeaderSize),
            .Density = DRAVOLIOPanelShellValueNormalizer.NormalizeDensity(Me.Density),
            .BorderStrength = DRAVOLIOPanelShellValueNormalizer.NormalizeStrength(Me.BorderStrength),
            .SurfaceStrength = DRAVOLIOPanelShellValueNormalizer.NormalizeStrength(Me.SurfaceStrength),
            .SurfaceVisualStyleKey = DRAVOLIOPanelShellValueNormalizer.NormalizeKey(
                Me.SurfaceVisualStyleKey,
                "platform.dialog-frame"),
            .SurfaceMaterialKey = DRAVOLIOPanelShellValueNormalizer.NormalizeKey(
                Me.SurfaceMaterialKey,
                "auto"),
            .PaddingLeftDip = DRAVOLIOPanelShellValueNormalizer.NormalizeNonNegativeDip(
                Me.PaddingLeftDip,
                0.0F),
            .PaddingTopDip = DRAVOLIOPanelShellValueNormalizer.NormalizeNonNegativeDip(
                Me.PaddingTopDip,
                0.0F),
            .PaddingRightDip = DRAVOLIOPanelShellValueNormalizer.NormalizeNonNegativeDip(
                Me.PaddingRightDip,
                0.0F),
            .PaddingBottomDip = DRAVOLIOPanelShellValueNormalizer.NormalizeNonNegativeDip(
                Me.PaddingBottomDip,
                0.0F),
            .ShellMarginLogical = DRAVOLIOPanelShellValueNormalizer.NormalizeNonNegativeDip(
                Me.ShellMarginLogical,
                18.0F),
            .DrawSeparator = Me.DrawSeparator,
            .DrawGloss = Me.DrawGloss,
            .DrawCrown = Me.DrawCrown,
            .DrawSeam = Me.DrawSeam,
            .DrawInnerRim = Me.DrawInnerRim,
            .AllowHeaderDrag = Me.AllowHeaderDrag,
            .ClearCanvasBeforeDraw = Me.ClearCanvasBeforeDraw
            }
    End Function

#End Region

#Region "Normalization"

    ''' <summary>
    ''' Nothing, empty and whitespace-only titles all become "DRAVOLIO". Any other title is returned
    ''' trimmed.
    ''' </summary>
    Private Shared Function NormalizeTitle(value As String) As String
        Dim title As String = NormalizeText(value)
        If title.Length = 0 Then Return "DRAVOLIO"

        Return title
    End Function

    Private Shared Function NormalizeText(value As String) As String
        ' Nothing becomes an empty string before trimming, so callers never get Nothing back.
        Return If(value, String.Empty).Trim()
    End Function

#End Region

End Class
End Namespace
