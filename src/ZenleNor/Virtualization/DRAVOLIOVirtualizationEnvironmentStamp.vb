' Holds an immutable snapshot of the eight revision counters that affect item measurement, plus
' the viewport extent in pixels, and picks the single change between two snapshots that should
' drive an invalidation. The constructor clamps every revision to zero or above and passes the
' extent through the numeric guard, so the coordinator and the builder only ever read normalized
' values. ResolveInvalidationReason compares the fields in a fixed priority order and stops at the
' first difference.
Imports System

Namespace ZenleNor.Virtualization
    Friend NotInheritable Class DRAVOLIOVirtualizationEnvironmentStamp
        ''' <summary>
        ''' This shared all-zero instance is returned by Empty. Evaluate, FromStamp and the decision
        ''' constructor substitute it for Nothing, so it is reused instead of being allocated on
        ''' each call.
        ''' </summary>
        Private Shared ReadOnly EmptyStamp As New DRAVOLIOVirtualizationEnvironmentStamp(0, 0, 0, 0, 0, 0, 0, 0, 0F)
        Private ReadOnly _ThemeRevision As Integer
        Private ReadOnly _DpiRevision As Integer
        Private ReadOnly _DensityRevision As Integer
        Private ReadOnly _FontRevision As Integer
        Private ReadOnly _LocalizationRevision As Integer
        Private ReadOnly _RtlRevision As Integer
        Private ReadOnly _ItemCollectionRevision As Integer
        Private ReadOnly _ControlSizeRevision As Integer
        Private ReadOnly _ViewportExtentPx As Single

        Friend Shared ReadOnly Property Empty As DRAVOLIOVirtualizationEnvironmentStamp
            Get
                Return EmptyStamp
            End Get
        End Property

        Friend Sub New(themeRevision As Integer,
                       dpiRevision As Integer,
                       densityRevision As Integer,
                       fontRevision As Integer,
                       localizationRevision As Integer,
                       rtlRevision As Integer,
                       itemCollectionRevision As Integer,
                       controlSizeRevision As Integer,
                       viewportExtentPx As Single)
            ' Negative revisions collapse to zero, so a stamp built with -5 compares equal to one
            ' built with 0.
            _ThemeRevision = Math.Max(0, themeRevision)
            _DpiRevision = Math.Max(0, dpiRevision)
            _DensityRevision = Math.Max(0, densityRevision)
            _FontRevision = Math.Max(0, fontRevision)
            _LocalizationRevision = Math.Max(0, localizationRevision)
            _RtlRevision = Math.Max(0, rtlRevision)
            _ItemCollectionRevision = Math.Max(0, itemCollectionRevision)
            _ControlSizeRevision = Math.Max(0, controlSizeRevision)
            _ViewportExtentPx = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(viewportExtentPx)
        End Sub

        Friend ReadOnly Property ThemeRevision As Integer
            Get
                Return _ThemeRevision
            End Get
        End Property

        Friend ReadOnly Property DpiRevision As Integer
            Get
                Return _DpiRevision
            End Get
        End Property

        Friend ReadOnly Property DensityRevision As Integer
            Get
                Return _DensityRevision
            End Get
        End Property

        Friend ReadOnly Property FontRevision As Integer
            Get
                Return _FontRevision
            End Get
        End Property

        Friend ReadOnly Property LocalizationRevision As Integer
            Get
                Return _LocalizationRevision
            End Get
        End Property

        Friend ReadOnly Property RtlRevision As Integer
            Get
                Return _RtlRevision
            End Get
        End Property

        Friend ReadOnly Property ItemCollectionRevision As Integer
            Get
                Return _ItemCollectionRevision
            End Get
        End Property

        Friend ReadOnly Property ControlSizeRevision As Integer
            Get
                Return _ControlSizeRevision
            End Get
        End Property

        Friend ReadOnly Property ViewportExtentPx As Single
            Get
                Return _ViewportExtentPx
            End Get
        End Property

        ''' <summary>
        ''' Validity depends only on the extent passing the numeric guard's finiteness check,
        ''' because the constructor has already clamped the revisions.
        ''' </summary>
        Friend ReadOnly Property IsValid As Boolean
            Get
                Return DRAVOLIOVirtualizationNumericGuard.IsFinite(ViewportExtentPx)
            End Get
        End Property

        ''' <summary>
        ''' The priority order is item collection, DPI, density, font, theme, localization, Rtl,
        ''' then control size. When several counters differ, only the earliest in this order is
        ''' reported: if ItemCollectionRevision and DpiRevision both changed, the result is
        ''' ItemCollectionChanged. A Nothing previous stamp yields None.
        ''' </summary>
        Friend Function ResolveInvalidationReason(previous As DRAVOLIOVirtualizationEnvironmentStamp) As DRAVOLIOVirtualizationInvalidationReason
            If previous Is Nothing Then Return DRAVOLIOVirtualizationInvalidationReason.None
            If ItemCollectionRevision <> previous.ItemCollectionRevision Then
                Return DRAVOLIOVirtualizationInvalidationReason.ItemCollectionChanged
            End If

            If DpiRevision <> previous.DpiRevision Then
                Return DRAVOLIOVirtualizationInvalidationReason.DpiChanged
            End If

            If DensityRevision <> previous.DensityRevision Then
                Return DRAVOLIOVirtualizationInvalidationReason.DensityChanged
            End If

            If FontRevision <> previous.FontRevision Then
                Return DRAVOLIOVirtualizationInvalidationReason.FontChanged
            End If

            If ThemeRevision <> previous.ThemeRevision Then
                Return DRAVOLIOVirtualizationInvalidationReason.ThemeChanged
            End If

            If LocalizationRevision <> previous.LocalizationRevision Then
                Return DRAVOLIOVirtualizationInvalidationReason.LocalizationChanged
            End If

            If RtlRevision <> previous.RtlRevision Then
                Return DRAVOLIOVirtualizationInvalidationReason.RtlChanged
            End If

            ' Control size counts as changed when its revision differs or when the extents differ
            ' by more than 0.0001 px. For example, 300 against 301 differs by 1 and reports
            ' ControlSizeChanged, while equal extents with equal revisions fall through to None.
            If ControlSizeRevision <> previous.ControlSizeRevision OrElse Math.Abs(ViewportExtentPx - previous.ViewportExtentPx) > 0.0001F Then
                Return DRAVOLIOVirtualizationInvalidationReason.ControlSizeChanged
            End If

            Return DRAVOLIOVirtualizationInvalidationReason.None
        End Function
    End Class
End Namespace
