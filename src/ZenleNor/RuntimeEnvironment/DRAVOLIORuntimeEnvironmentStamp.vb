' Holds an immutable snapshot of environment revision counters (theme, DPI, density, font,
' localization, RTL, text direction) plus a culture name and a right-to-left flag. The constructor
' clamps negative counters to zero and trims the culture name, so any two stamps compare on
' normalized values. SameAs compares every field, treating Nothing as Empty. ToVirtualizationStamp
' copies the counters into the virtualization stamp builder and folds text direction and the RTL
' flag into the single RTL revision it passes on.
Imports ZenleNor.Virtualization

Namespace ZenleNor.RuntimeEnvironment
Friend NotInheritable Class DRAVOLIORuntimeEnvironmentStamp
    ''' <summary>
    ''' All counters are zero, the culture is empty and the direction is left-to-right. SameAs
    ''' substitutes this for a Nothing argument.
    ''' </summary>
    Private Shared ReadOnly EmptyStamp As New DRAVOLIORuntimeEnvironmentStamp(0, 0, 0, 0, 0, 0, 0, String.Empty, False)

    Friend Shared ReadOnly Property Empty As DRAVOLIORuntimeEnvironmentStamp
        Get
            Return EmptyStamp
        End Get
    End Property

    Friend Sub New(
        ByVal themeRevision As Integer,
        ByVal dpiRevision As Integer,
        ByVal densityRevision As Integer,
        ByVal fontRevision As Integer,
        ByVal localizationRevision As Integer,
        ByVal rtlRevision As Integer,
        ByVal textDirectionRevision As Integer,
        ByVal cultureName As String,
        ByVal isRightToLeft As Boolean)

        ' Negative revisions are stored as 0, so -3 and 0 are indistinguishable afterwards.
        _ThemeRevision = Math.Max(0, themeRevision)
        _DpiRevision = Math.Max(0, dpiRevision)
        _DensityRevision = Math.Max(0, densityRevision)
        _FontRevision = Math.Max(0, fontRevision)
        _LocalizationRevision = Math.Max(0, localizationRevision)
        _RtlRevision = Math.Max(0, rtlRevision)
        _TextDirectionRevision = Math.Max(0, textDirectionRevision)
        _CultureName = If(cultureName, String.Empty).Trim()
        _IsRightToLeft = isRightToLeft
    End Sub

    Friend ReadOnly Property ThemeRevision As Integer
    Friend ReadOnly Property DpiRevision As Integer
    Friend ReadOnly Property DensityRevision As Integer
    Friend ReadOnly Property FontRevision As Integer
    Friend ReadOnly Property LocalizationRevision As Integer
    Friend ReadOnly Property RtlRevision As Integer
    Friend ReadOnly Property TextDirectionRevision As Integer
    Friend ReadOnly Property CultureName As String
    Friend ReadOnly Property IsRightToLeft As Boolean

    Friend Function SameAs(ByVal other As DRAVOLIORuntimeEnvironmentStamp) As Boolean
        ' A stamp compared with Nothing is equal only if it is itself all zero, has an empty
        ' culture and is not right-to-left.
        Dim right As DRAVOLIORuntimeEnvironmentStamp = If(other, Empty)
        Return ThemeRevision = right.ThemeRevision AndAlso
            DpiRevision = right.DpiRevision AndAlso
            DensityRevision = right.DensityRevision AndAlso
            FontRevision = right.FontRevision AndAlso
            LocalizationRevision = right.LocalizationRevision AndAlso
            RtlRevision = right.RtlRevision AndAlso
            TextDirectionRevision = right.TextDirectionRevision AndAlso
            IsRightToLeft = right.IsRightToLeft AndAlso
            String.Equals(CultureName, right.CultureName, StringComparison.OrdinalIgnoreCase)
    End Function

    Friend Function ToVirtualizationStamp(
        ByVal itemCollectionRevision As Integer,
        ByVal controlSizeRevision As Integer,
        ByVal viewportExtentPx As Single) As DRAVOLIOVirtualizationEnvironmentStamp

        Return DRAVOLIOVirtualizationEnvironmentStampBuilder.Create() _
            .WithThemeRevision(ThemeRevision) _
            .WithDpiRevision(DpiRevision) _
            .WithDensityRevision(DensityRevision) _
            .WithFontRevision(FontRevision) _
            .WithLocalizationRevision(LocalizationRevision) _
            .WithRtlRevision(ResolveVirtualizationRtlRevision()) _
            .WithItemCollectionRevision(itemCollectionRevision) _
            .WithControlSizeRevision(controlSizeRevision) _
            .WithViewportExtentPx(viewportExtentPx) _
            .Build()
    End Function

    ''' <summary>
    ''' With RtlRevision 2, TextDirectionRevision 3 and IsRightToLeft True: CombineRevision(2,3) =
    ''' 64 Xor 2 Xor 3 = 65, then CombineRevision(65,1) = 2080 Xor 65 Xor 1 = 2144. With direction
    ''' revision 0 and the flag False, the result is just RtlRevision.
    ''' </summary>
    Private Function ResolveVirtualizationRtlRevision() As Integer
        Dim revision As Integer = RtlRevision
        If TextDirectionRevision <> 0 Then revision = CombineRevision(revision, TextDirectionRevision)
        If IsRightToLeft Then revision = CombineRevision(revision, 1)
        Return revision
    End Function

    Private Shared Function CombineRevision(ByVal left As Integer, ByVal right As Integer) As Integer
        ' Both operands are clamped to non-negative before the shift and xor.
        Dim a As Integer = Math.Max(0, left)
        Dim b As Integer = Math.Max(0, right)
        Return ((a << 5) Xor a Xor b)
    End Function
End Class
End Namespace
