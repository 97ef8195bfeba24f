' Turns a responsive layout profile into a fixed set of pixel sizes, section visibility flags and
' row and column caps for the pivot table. Create reads the profile's mode to choose which
' sections show and how many rows and columns fit. It then multiplies design tokens by three scale
' factors built from the profile and passes everything to the private constructor. The constructor
' clamps each value and stores it. A null profile is replaced in both places by one resolved from
' an empty size with the shared Thresholds. Once built, the values are only read through
' properties, so a plan never changes.
Option Strict On
Option Explicit On

#Region "Used Library"

Imports ZenleNor.Layout

#End Region

Namespace ZenleNor.Components

    ''' <summary>Immutable responsive layout plan for DRAVOLIOPivotTable.</summary>
    Friend NotInheritable Class DRAVOLIOPivotTableLayoutPlan

        ''' <summary>Canonical component-owned responsive thresholds.</summary>
        Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds = New DRAVOLIOResponsiveLayoutThresholds(
            Values.PivotTableTokens.PreferredWidthDip,
            Values.PivotTableTokens.PreferredHeightDip,
            740.0F,
            380.0F,
            480.0F,
            260.0F,
            280.0F,
            170.0F)

        ''' <summary>
        ''' All fields below are written only in the constructor and exposed only through read-only
        ''' properties, so a plan cannot change after it is built.
        ''' </summary>
        Private _ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Private _Mode As DRAVOLIOResponsiveLayoutMode
        Private _Dpi As Single
        Private _ContentInsetPx As Single
        Private _HeaderHeightPx As Single
        Private _HeaderGapPx As Single
        Private _FooterHeightPx As Single
        Private _FooterGapPx As Single
        Private _GridHeaderHeightPx As Single
        Private _GridInnerInsetPx As Single
        Private _RowHeightPx As Single
        Private _RowGapPx As Single
        Private _SummaryWidthPx As Single
        Private _MaxVisibleRows As Integer
        Private _MaxVisibleColumns As Integer
        Private _ShowHeader As Boolean
        Private _ShowHeaderSummary As Boolean
        Private _ShowFooter As Boolean
        Private _ShowTotalColumn As Boolean

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
            Get
                Return _ResponsiveProfile
            End Get
        End Property

        Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
            Get
                Return _Mode
            End Get
        End Property

        Friend ReadOnly Property Dpi As Single
            Get
                Return _Dpi
            End Get
        End Property

        Friend ReadOnly Property ContentInsetPx As Single
            Get
                Return _ContentInsetPx
            End Get
        End Property

        Friend ReadOnly Property HeaderHeightPx As Single
            Get
                Return _HeaderHeightPx
            End Get
        End Property

        Friend ReadOnly Property HeaderGapPx As Single
            Get
                Return _HeaderGapPx
            End Get
        End Property

        Friend ReadOnly Property FooterHeightPx As Single
            Get
                Return _FooterHeightPx
            End Get
        End Property

        Friend ReadOnly Property FooterGapPx As Single
            Get
                Return _FooterGapPx
            End Get
        End Property

        Friend ReadOnly Property GridHeaderHeightPx As Single
            Get
                Return _GridHeaderHeightPx
            End Get
        End Property

        Friend ReadOnly Property GridInnerInsetPx As Single
            Get
                Return _GridInnerInsetPx
            End Get
        End Property

        Friend ReadOnly Property RowHeightPx As Single
            Get
                Return _RowHeightPx
            End Get
        End Property

        Friend ReadOnly Property RowGapPx As Single
            Get
                Return _RowGapPx
            End Get
        End Property

        Friend ReadOnly Property SummaryWidthPx As Single
            Get
                Return _SummaryWidthPx
            End Get
        End Property

        Friend ReadOnly Property MaxVisibleRows As Integer
            Get
                Return _MaxVisibleRows
            End Get
        End Property

        Friend ReadOnly Property MaxVisibleColumns As Integer
            Get
                Return _MaxVisibleColumns
            End Get
        End Property

        Friend ReadOnly Property ShowHeader As Boolean
            Get
                Return _ShowHeader
            End Get
        End Property

        Friend ReadOnly Property ShowHeaderSummary As Boolean
            Get
                Return _ShowHeaderSummary
            End Get
        End Property

        Friend ReadOnly Property ShowFooter As Boolean
            Get
                Return _ShowFooter
            End Get
        End Property

        Friend ReadOnly Property ShowTotalColumn As Boolean
            Get
                Return _ShowTotalColumn
            End Get
        End Property

        #Region "Constructor"

        ''' <summary>
        ''' Create is the only shown way to build a plan. Each argument is sanitised, not rejected.
        ''' Sizes that are NaN, infinite or negative become 0. Dpi and row height also refuse 0 and
        ''' have their own floors.
        ''' </summary>
        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
                        dpi As Single,
                        contentInsetPx As Single,
                        headerHeightPx As Single,
                        headerGapPx As Single,
                        footerHeightPx As Single,
                        footerGapPx As Single,
                        gridHeaderHeightPx As Single,
                        gridInnerInsetPx As Single,
                        rowHeightPx As Single,
                        rowGapPx As Single,
                        summaryWidthPx As Single,
                        maxVisibleRows As Integer,
                        maxVisibleColumns As Integer,
                        showHeader As Boolean,
                        showHeaderSummary As Boolean,
                        showFooter As Boolean,
                        showTotalColumn As Boolean)
            ' This is the same null fallback Create uses, so a plan always holds a non-null
            ' profile and the properties below never need to check for null.
            Dim safeProfile As DRAVOLIOResponsiveLayoutProfile = If(
                profile,
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    DRAVOLIOSizeLayoutIntegrationContext.Empty,
                    SkiaSharp.SKSize.Empty,
                    DRAVOLIOSize.Default,
                    Thresholds))

            _ResponsiveProfile = safeProfile
            ' Mode is copied from the profile rather than passed in, so it cannot disagree with
            ' ResponsiveProfile.
            _Mode = safeProfile.Mode
            ' A bad dpi first falls back to the profile's DpiScale and is then floored. For
            ' example, NaN with DpiScale 1.5 gives 1.5, and 0.5 gives 0.64.
            _Dpi = Math.Max(0.64F, PositiveOrDefault(dpi, safeProfile.DpiScale))
            ' PositiveOrZero keeps 0 as a valid size, because hidden header and footer parts
            ' arrive from Create as exactly 0.
            _ContentInsetPx = PositiveOrZero(contentInsetPx)
            _HeaderHeightPx = PositiveOrZero(headerHeightPx)
            _HeaderGapPx = PositiveOrZero(headerGapPx)
            _FooterHeightPx = PositiveOrZero(footerHeightPx)
            _FooterGapPx = PositiveOrZero(footerGapPx)
            _GridHeaderHeightPx = PositiveOrZero(gridHeaderHeightPx)
            _GridInnerInsetPx = PositiveOrZero(gridInnerInsetPx)
            ' Row height never drops below 12 px. An input of -4 falls back to 12, 9.5 is raised
            ' to 12, and 20 stays 20.
            _RowHeightPx = Math.Max(12.0F, PositiveOrDefault(rowHeightPx, 12.0F))
            _RowGapPx = PositiveOrZero(rowGapPx)
            _SummaryWidthPx = PositiveOrZero(summaryWidthPx)
            ' Both caps are at least 1. This meets the precondition of
            ' DRAVOLIOPivotTablePolicy.EnsureVisibleIndex that maxVisible be positive.
            _MaxVisibleRows = Math.Max(1, maxVisibleRows)
            _MaxVisibleColumns = Math.Max(1, maxVisibleColumns)
            _ShowHeader = showHeader
            _ShowHeaderSummary = showHeaderSummary
            _ShowFooter = showFooter
            _ShowTotalColumn = showTotalColumn
        End Sub

        #End Region

        #Region "Factory"

        ''' <summary>
        ''' Builds the plan for a profile. A null profile is resolved from an empty size with the
        ''' shared Thresholds.
        ''' </summary>
        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOPivotTableLayoutPlan
            Dim sourceProfile As DRAVOLIOResponsiveLayoutProfile = If(
                profile,
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    DRAVOLIOSizeLayoutIntegrationContext.Empty,
                    SkiaSharp.SKSize.Empty,
                    DRAVOLIOSize.Default,
                    Thresholds))

            ' Three separate scales let chrome, gaps and content grow at different rates. For
            ' example, DpiScale 1.25 with ChromeScale 0.8 gives chromeDpi 1.0. Any product below
            ' 0.64, such as DpiScale 0.5 with scale 1, is raised to 0.64.
            Dim chromeDpi As Single = Math.Max(0.64F, sourceProfile.DpiScale * sourceProfile.ChromeScale)
            Dim gapDpi As Single = Math.Max(0.64F, sourceProfile.DpiScale * sourceProfile.GapScale)
            Dim contentDpi As Single = Math.Max(0.64F, sourceProfile.DpiScale * sourceProfile.ContentScale)
            ' Full and Dense show header, header summary, footer and total column. Compact keeps
            ' header, footer and total column but drops the header summary. Collapsed hides all
            ' four.
            Dim showHeader As Boolean = sourceProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim showFooter As Boolean = sourceProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse
                                        sourceProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense OrElse
                                        sourceProfile.Mode = DRAVOLIOResponsiveLayoutMode.Compact
            Dim showHeaderSummary As Boolean = sourceProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse
                                               sourceProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            Dim showTotalColumn As Boolean = sourceProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed

            ' Collapsed, and any mode not listed, falls to Case Else: 4 rows and 1 column. Full
            ' takes its caps from tokens.
            Dim maxVisibleRows As Integer
            Dim maxVisibleColumns As Integer
            Select Case sourceProfile.Mode
                Case DRAVOLIOResponsiveLayoutMode.Full
                    maxVisibleRows = Values.PivotTableTokens.MaxVisibleRows
                    maxVisibleColumns = Values.PivotTableTokens.MaxVisibleColumns
                Case DRAVOLIOResponsiveLayoutMode.Dense
                    maxVisibleRows = 8
                    maxVisibleColumns = 4
                Case DRAVOLIOResponsiveLayoutMode.Compact
                    maxVisibleRows = 6
                    maxVisibleColumns = 3
                Case Else
                    maxVisibleRows = 4
                    maxVisibleColumns = 1
            End Select

            ' Hidden sections get zero height and zero gap, so they take no space. The grid
            ' header, inner inset, row sizes and summary width are scaled in every mode. The
            ' plan's Dpi is chromeDpi, and a 10 DIP header gap at gapDpi 1.5 becomes 15 px.
            Return New DRAVOLIOPivotTableLayoutPlan(
                sourceProfile,
                chromeDpi,
                contentInsetPx:=Values.PivotTableTokens.PaddingDip * chromeDpi,
                headerHeightPx:=If(showHeader, Values.PivotTableTokens.HeaderHeightDip * chromeDpi, 0.0F),
                headerGapPx:=If(showHeader, 10.0F * gapDpi, 0.0F),
                footerHeightPx:=If(showFooter, Values.PivotTableTokens.FooterHeightDip * chromeDpi, 0.0F),
                footerGapPx:=If(showFooter, 8.0F * gapDpi, 0.0F),
                gridHeaderHeightPx:=Values.PivotTableTokens.GridHeaderHeightDip * chromeDpi,
                gridInnerInsetPx:=6.0F * gapDpi,
                rowHeightPx:=Values.PivotTableTokens.RowHeightDip * contentDpi,
                rowGapPx:=Values.PivotTableTokens.RowGapDip * gapDpi,
                summaryWidthPx:=300.0F * chromeDpi,
                maxVisibleRows:=maxVisibleRows,
                maxVisibleColumns:=maxVisibleColumns,
                showHeader:=showHeader,
                showHeaderSummary:=showHeaderSummary,
                showFooter:=showFooter,
                showTotalColumn:=showTotalColumn)
        End Function

        ''' <summary>
        ''' Returns fallback for NaN, positive or negative infinity, zero and negative values, so
        ''' only a finite positive value passes through.
        ''' </summary>
        Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return fallback
            Return value
        End Function

        ''' <summary>
        ''' Unlike PositiveOrDefault, this keeps 0 and maps only NaN, infinity and negatives to 0.
        ''' </summary>
        Private Shared Function PositiveOrZero(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

        #End Region

    End Class

End Namespace
