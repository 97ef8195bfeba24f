' Holds an immutable page size and four margins in DIPs, and derives the printable content area
' from them. Out-of-range or non-finite inputs are replaced with A4 portrait defaults instead of
' being rejected. The three factories build A4 portrait, A4 landscape by swapping width and
' height, or a custom size with one margin on all four sides. All of them go through the one
' constructor, so the same normalization always applies. IsFinite is shared with the print element
' and table column classes for their own number checks.
Option Strict On
Option Explicit On
Option Infer Off

Imports System

Namespace ZenleNor.Reporting

''' <summary>
''' Page setup descriptor for DRAVOLIO report print preview foundation.
''' A4 portrait is the default policy; units are device-independent pixels (DIP).
''' </summary>
Friend NotInheritable Class DRAVOLIOReportPageSettings
    ''' <summary>
    ''' A4 is 210 x 297 mm at 96 DIP per inch: 210 / 25.4 x 96 gives about 793.70, and 297 / 25.4 x
    ''' 96 gives about 1122.52.
    ''' </summary>
    Friend Const A4PortraitWidthDip As Double = 793.7007874015749R
    Friend Const A4PortraitHeightDip As Double = 1122.5196850393702R
    ''' <summary>
    ''' 48 DIP at 96 DIP per inch is half an inch.
    ''' </summary>
    Friend Const DefaultMarginDip As Double = 48.0R

    Friend Sub New(widthDip As Double,
                   heightDip As Double,
                   marginLeftDip As Double,
                   marginTopDip As Double,
                   marginRightDip As Double,
                   marginBottomDip As Double,
                   orientation As DRAVOLIOReportPageOrientation)
        ' Width and height must be strictly positive. Zero, negative, NaN or infinite values fall
        ' back to the A4 portrait size, so widthDip 0 becomes about 793.7.
        Me.WidthDip = NormalizePositive(widthDip, A4PortraitWidthDip)
        Me.HeightDip = NormalizePositive(heightDip, A4PortraitHeightDip)
        ' Margins may be zero. Only negative or non-finite margins are replaced with 48.
        Me.MarginLeftDip = NormalizeNonNegative(marginLeftDip, DefaultMarginDip)
        Me.MarginTopDip = NormalizeNonNegative(marginTopDip, DefaultMarginDip)
        Me.MarginRightDip = NormalizeNonNegative(marginRightDip, DefaultMarginDip)
        Me.MarginBottomDip = NormalizeNonNegative(marginBottomDip, DefaultMarginDip)
        ' Orientation is stored as given and is not checked against width and height, so Create
        ' can mark a tall page as Landscape.
        Me.Orientation = orientation
    End Sub

    Friend ReadOnly Property WidthDip As Double
    Friend ReadOnly Property HeightDip As Double
    Friend ReadOnly Property MarginLeftDip As Double
    Friend ReadOnly Property MarginTopDip As Double
    Friend ReadOnly Property MarginRightDip As Double
    Friend ReadOnly Property MarginBottomDip As Double
    Friend ReadOnly Property Orientation As DRAVOLIOReportPageOrientation

    Friend ReadOnly Property ContentWidthDip As Double
        Get
            ' The result is clamped to 1 so oversized margins never produce zero or negative
            ' width. For example, width 100 with margins of 48 and 60 gives -8, which is returned
            ' as 1.
            Dim result As Double = WidthDip - MarginLeftDip - MarginRightDip
            Return If(result < 1.0, 1.0, result)
        End Get
    End Property

    Friend ReadOnly Property ContentHeightDip As Double
        Get
            Dim result As Double = HeightDip - MarginTopDip - MarginBottomDip
            Return If(result < 1.0, 1.0, result)
        End Get
    End Property

    Friend ReadOnly Property IsValid As Boolean
        Get
            ' After constructor normalization and the clamp to at least 1, every check here
            ' already holds, so any constructed instance reports True.
            Return IsFinite(WidthDip) AndAlso
                   IsFinite(HeightDip) AndAlso
                   WidthDip > 0 AndAlso
                   HeightDip > 0 AndAlso
                   ContentWidthDip > 0 AndAlso
                   ContentHeightDip > 0
        End Get
    End Property

    Friend Shared Function A4Portrait() As DRAVOLIOReportPageSettings
        Return New DRAVOLIOReportPageSettings(
            A4PortraitWidthDip, A4PortraitHeightDip,
            DefaultMarginDip, DefaultMarginDip, DefaultMarginDip, DefaultMarginDip,
            DRAVOLIOReportPageOrientation.Portrait)
    End Function

    Friend Shared Function A4Landscape() As DRAVOLIOReportPageSettings
        ' Landscape passes the portrait height as the width and the portrait width as the height.
        Return New DRAVOLIOReportPageSettings(
            A4PortraitHeightDip, A4PortraitWidthDip,
            DefaultMarginDip, DefaultMarginDip, DefaultMarginDip, DefaultMarginDip,
            DRAVOLIOReportPageOrientation.Landscape)
    End Function

    ''' <summary>
    ''' One margin value goes to all four sides. Width, height and margin are still normalized by
    ''' the constructor.
    ''' </summary>
    Friend Shared Function Create(widthDip As Double,
                                  heightDip As Double,
                                  Optional marginDip As Double = DefaultMarginDip,
                                  Optional orientation As DRAVOLIOReportPageOrientation = DRAVOLIOReportPageOrientation.Portrait) As DRAVOLIOReportPageSettings
        Return New DRAVOLIOReportPageSettings(
            widthDip, heightDip,
            marginDip, marginDip, marginDip, marginDip,
            orientation)
    End Function

    ''' <summary>
    ''' Rejects NaN and both positive and negative infinity.
    ''' </summary>
    Friend Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    Private Shared Function NormalizePositive(value As Double, fallback As Double) As Double
        If Not IsFinite(value) OrElse value <= 0 Then Return fallback
        Return value
    End Function

    Private Shared Function NormalizeNonNegative(value As Double, fallback As Double) As Double
        If Not IsFinite(value) OrElse value < 0 Then Return fallback
        Return value
    End Function
End Class

End Namespace
