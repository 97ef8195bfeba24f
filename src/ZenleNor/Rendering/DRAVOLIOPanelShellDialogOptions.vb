' Holds the settings for a panel shell dialog, with defaults for a compact, closable dialog frame,
' plus four preset factories and copy helpers. Each preset builds a fresh instance and sets
' header, strength and padding values, while the draw flags, the icon style and any property a
' preset does not name keep their defaults. WithTitle and SafeClone both go through Clone, so
' trimming and value normalization happen whenever a copy is made rather than when a property is
' set. CreateSpec in the dialog host reads only such a copy.
Imports ZenleNor.Icons

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Properties are plain mutable values that are not checked on assignment; whatever is set here
    ''' stays as given until Clone passes it through the normalizer.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPanelShellDialogOptions
        Public Sub New()
        End Sub

        Friend Property Title As String = String.Empty
        Friend Property Subtitle As String = String.Empty
        Friend Property IconKind As DRAVOLIOIconKind = DRAVOLIOIconKind.Info
        ''' <summary>
        ''' ShowIcon defaults to False, but every preset sets it to True, so a bare instance and the
        ''' presets differ here.
        ''' </summary>
        Friend Property ShowIcon As Boolean = False
        Friend Property ShowCloseButton As Boolean = True
        Friend Property HeaderSize As DRAVOLIOPanelShellHeaderSize = DRAVOLIOPanelShellHeaderSize.Compact
        Friend Property Density As DRAVOLIOPanelShellDensity = DRAVOLIOPanelShellDensity.Normal
        Friend Property BorderStrength As DRAVOLIOPanelShellStrength = DRAVOLIOPanelShellStrength.Level5
        Friend Property SurfaceStrength As DRAVOLIOPanelShellStrength = DRAVOLIOPanelShellStrength.Level5
        ''' <summary>
        ''' The two key defaults also appear as literals in every preset and as fallbacks in Clone,
        ''' so changing one place alone leaves the others on the old key.
        ''' </summary>
        Friend Property SurfaceVisualStyleKey As String = "platform.dialog-frame"
        Friend Property SurfaceMaterialKey As String = "auto"

        ''' <summary>
        ''' Every preset overrides all four paddings, so the default of 14 applies only to instances
        ''' built directly.
        ''' </summary>
        Friend Property PaddingLeftDip As Single = 14.0F
        Friend Property PaddingTopDip As Single = 14.0F
        Friend Property PaddingRightDip As Single = 14.0F
        Friend Property PaddingBottomDip As Single = 14.0F

        ''' <summary>
        ''' No preset sets these five flags or HeaderIconStyle, so every preset keeps True and
        ''' Outline; CreateSpec passes them into the header spec's Copy call.
        ''' </summary>
        Friend Property DrawSeparator As Boolean = True
        Friend Property DrawGloss As Boolean = True
        Friend Property DrawCrown As Boolean = True
        Friend Property DrawSeam As Boolean = True
        Friend Property DrawInnerRim As Boolean = True
        Friend Property HeaderIconStyle As DRAVOLIOIconStyle = DRAVOLIOIconStyle.Outline
        ''' <summary>
        ''' IsDragTarget reads this directly from the caller's options; a value of False stops a
        ''' header hit from counting as a drag target.
        ''' </summary>
        Friend Property AllowHeaderDrag As Boolean = True

        ''' <summary>
        ''' Both horizontal sides use the same X token. SafeClone also falls back to this preset for
        ''' null options, so its values are what the dialog host draws when it gets no options.
        ''' </summary>
        Friend Shared Function SelectionDialog(Optional title As String = "Selection") As DRAVOLIOPanelShellDialogOptions
            Return New DRAVOLIOPanelShellDialogOptions() With {
                .Title = NormalizeText(title),
                .Subtitle = String.Empty,
                .IconKind = DRAVOLIOIconKind.Info,
                .ShowIcon = True,
                .ShowCloseButton = True,
                .HeaderSize = DRAVOLIOPanelShellHeaderSize.Compact,
                .Density = DRAVOLIOPanelShellDensity.Normal,
                .BorderStrength = DRAVOLIOPanelShellStrength.Level5,
                .SurfaceStrength = DRAVOLIOPanelShellStrength.Level5,
                .SurfaceVisualStyleKey = "platform.dialog-frame",
                .SurfaceMaterialKey = "auto",
                .PaddingLeftDip = ZenleNor.Values.PanelShellTokens.SelectionDialogPaddingXDip,
                .PaddingTopDip = ZenleNor.Values.PanelShellTokens.SelectionDialogPaddingTopDip,
                .PaddingRightDip = ZenleNor.Values.PanelShellTokens.SelectionDialogPaddingXDip,
                .PaddingBottomDip = ZenleNor.Values.PanelShellTokens.SelectionDialogPaddingBottomDip,
                .AllowHeaderDrag = True
            }
        End Function

        ''' <summary>
        ''' Differs from FileExplorer only in its default title and its uniform padding of 10,
        ''' against FileExplorer's 8.
        ''' </summary>
        Friend Shared Function FilePicker(Optional title As String = "File Picker") As DRAVOLIOPanelShellDialogOptions
            Return New DRAVOLIOPanelShellDialogOptions() With {
                .Title = NormalizeText(title),
                .Subtitle = String.Empty,
                .IconKind = DRAVOLIOIconKind.Folder,
                .ShowIcon = True,
                .ShowCloseButton = True,
                .HeaderSize = DRAVOLIOPanelShellHeaderSize.Compact,
                .Density = DRAVOLIOPanelShellDensity.Normal,
                .BorderStrength = DRAVOLIOPanelShellStrength.Level5,
                .SurfaceStrength = DRAVOLIOPanelShellStrength.Level5,
                .SurfaceVisualStyleKey = "platform.dialog-frame",
                .SurfaceMaterialKey = "auto",
                .PaddingLeftDip = 10.0F,
                .PaddingTopDip = 10.0F,
                .PaddingRightDip = 10.0F,
                .PaddingBottomDip = 10.0F,
                .AllowHeaderDrag = True
            }
        End Function

        Friend Shared Function FileExplorer(Optional title As String = "File Explorer") As DRAVOLIOPanelShellDialogOptions
            Return New DRAVOLIOPanelShellDialogOptions() With {
                .Title = NormalizeText(title),
                .Subtitle = String.Empty,
                .IconKind = DRAVOLIOIconKind.Folder,
                .ShowIcon = True,
                .ShowCloseButton = True,
                .HeaderSize = DRAVOLIOPanelShellHeaderSize.Compact,
                .Density = DRAVOLIOPanelShellDensity.Normal,
                .BorderStrength = DRAVOLIOPanelShellStrength.Level5,
                .SurfaceStrength = DRAVOLIOPanelShellStrength.Level5,
                .SurfaceVisualStyleKey = "platform.dialog-frame",
                .SurfaceMaterialKey = "auto",
                .PaddingLeftDip = 8.0F,
                .PaddingTopDip = 8.0F,
                .PaddingRightDip = 8.0F,
                .PaddingBottomDip = 8.0F,
                .AllowHeaderDrag = True
            }
        End Function

        ''' <summary>
        ''' The only preset with Level3 border and surface strengths instead of Level5, and the only
        ''' one with an empty default title. Its padding comes from message box tokens.
        ''' </summary>
        Friend Shared Function MessageBox(Optional title As String = "") As DRAVOLIOPanelShellDialogOptions
            Return New DRAVOLIOPanelShellDialogOptions() With {
                .Title = NormalizeText(title),
                .Subtitle = String.Empty,
                .IconKind = DRAVOLIOIconKind.Info,
                .ShowIcon = True,
                .ShowCloseButton = True,
                .HeaderSize = DRAVOLIOPanelShellHeaderSize.Compact,
                .Density = DRAVOLIOPanelShellDensity.Normal,
                .BorderStrength = DRAVOLIOPanelShellStrength.Level3,
                .SurfaceStrength = DRAVOLIOPanelShellStrength.Level3,
                .SurfaceVisualStyleKey = "platform.dialog-frame",
                .SurfaceMaterialKey = "auto",
                .PaddingLeftDip = ZenleNor.Values.MessageBoxTokens.BodyPaddingLeftDip,
                .PaddingTopDip = ZenleNor.Values.MessageBoxTokens.BodyPaddingTopDip,
                .PaddingRightDip = ZenleNor.Values.MessageBoxTokens.BodyPaddingRightDip,
                .PaddingBottomDip = ZenleNor.Values.MessageBoxTokens.BodyPaddingBottomDip,
                .AllowHeaderDrag = True
            }
        End Function

        ''' <summary>
        ''' Returns a normalized clone with the new title and leaves this instance untouched, so a
        ''' shared preset can be varied safely for other holders. For example, WithTitle("  Open  ")
        ''' gives "Open", and Nothing gives an empty title.
        ''' </summary>
        Friend Function WithTitle(value As String) As DRAVOLIOPanelShellDialogOptions
            Dim copy = Clone()
            copy.Title = NormalizeText(value)
            Return copy
        End Function

        ''' <summary>
        ''' Not a plain copy: text is trimmed and enums, keys and padding go through
        ''' DRAVOLIOPanelShellValueNormalizer, so a clone can differ from its source. A new property
        ''' not listed here resets to its default in every clone.
        ''' </summary>
        Friend Function Clone() As DRAVOLIOPanelShellDialogOptions
            ' IconKind, the Show flags, the draw flags, HeaderIconStyle and AllowHeaderDrag are
            ' copied as they are, with no normalization.
            Return New DRAVOLIOPanelShellDialogOptions() With {
                .Title = NormalizeText(Title),
                .Subtitle = NormalizeText(Subtitle),
                .IconKind = IconKind,
                .ShowIcon = ShowIcon,
                .ShowCloseButton = ShowCloseButton,
                .HeaderSize = DRAVOLIOPanelShellValueNormalizer.NormalizeHeaderSize(HeaderSize),
                .Density = DRAVOLIOPanelShellValueNormalizer.NormalizeDensity(Density),
                .BorderStrength = DRAVOLIOPanelShellValueNormalizer.NormalizeStrength(BorderStrength),
                .SurfaceStrength = DRAVOLIOPanelShellValueNormalizer.NormalizeStrength(SurfaceStrength),
                .SurfaceVisualStyleKey = DRAVOLIOPanelShellValueNormalizer.NormalizeKey(SurfaceVisualStyleKey, "platform.dialog-frame"),
                .SurfaceMaterialKey = DRAVOLIOPanelShellValueNormalizer.NormalizeKey(SurfaceMaterialKey, "auto"),
                .PaddingLeftDip = DRAVOLIOPanelShellValueNormalizer.NormalizeNonNegativeDip(PaddingLeftDip, 0.0F),
                .PaddingTopDip = DRAVOLIOPanelShellValueNormalizer.NormalizeNonNegativeDip(PaddingTopDip, 0.0F),
                .PaddingRightDip = DRAVOLIOPanelShellValueNormalizer.NormalizeNonNegativeDip(PaddingRightDip, 0.0F),
                .PaddingBottomDip = DRAVOLIOPanelShellValueNormalizer.NormalizeNonNegativeDip(PaddingBottomDip, 0.0F),
                .DrawSeparator = DrawSeparator,
                .DrawGloss = DrawGloss,
                .DrawCrown = DrawCrown,
                .DrawSeam = DrawSeam,
                .DrawInnerRim = DrawInnerRim,
                .HeaderIconStyle = HeaderIconStyle,
                .AllowHeaderDrag = AllowHeaderDrag
            }
        End Function

        ''' <summary>
        ''' Nothing becomes empty, then outer white space is removed, so "  Report " becomes
        ''' "Report" and "   " becomes empty.
        ''' </summary>
        Private Shared Function NormalizeText(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' Nothing yields the SelectionDialog preset titled "Selection"; anything else yields a
        ''' normalized Clone. In both cases the result is a new instance that the caller may change
        ''' freely.
        ''' </summary>
        Friend Shared Function SafeClone(source As DRAVOLIOPanelShellDialogOptions) As DRAVOLIOPanelShellDialogOptions
            Return If(source IsNot Nothing, source.Clone(), SelectionDialog("Selection"))
        End Function
    End Class

End Namespace
