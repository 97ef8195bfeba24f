' Holds the mutable settings for one message box: the texts, kind, button specs with a parallel
' list of results, default and escape results, close and backdrop flags, an optional metrics
' override, a company icon spec and an optional checkbox. The constructor gives each property a
' starting value that already describes a working single-OK dialog. MessageBoxCompanyIconSpec
' keeps two questions apart: whether the icon area takes layout space (any mode but None) and
' whether anything can be drawn in it (an image in ShowImage, or non-blank text in ShowFallback).
Option Strict Off
Option Explicit On

Namespace JalriRex.Components
''' <summary>
''' Internal-only mutable intake model for the universal messagebox.
''' </summary>
Friend NotInheritable Class MessageBoxRequest

    Public Sub New()
        Title = "Message"
        Message = String.Empty
        Detail = String.Empty

        Kind = MessageBoxKind.Information

        Buttons = MessageBoxPresets.OK()
        ' ButtonResults lines up index by index with Buttons, and the resolver reads the entry at
        ' the pressed button's index, so both lists must keep the same length and order.
        ButtonResults = New List(Of MessageBoxResult) From {MessageBoxResult.OK}

        DefaultResult = MessageBoxResult.OK
        ' Escape starts as Close rather than OK, so dismissing without a button is distinguishable
        ' from pressing OK.
        EscapeResult = MessageBoxResult.Close

        AllowCloseButton = True
        AllowBackdropDismiss = False

        MetricsOverride = Nothing
        CompanyIcon = New MessageBoxCompanyIconSpec()
    End Sub

    Public Property Title As String

    Public Property Message As String

    Public Property Detail As String

    Public Property Kind As MessageBoxKind

    Public Property Buttons As IReadOnlyList(Of DRAVOLIOButtonSpec)

    Public Property ButtonResults As IReadOnlyList(Of MessageBoxResult)

    Public Property DefaultResult As MessageBoxResult

    Public Property EscapeResult As MessageBoxResult

    Public Property AllowCloseButton As Boolean

    Public Property AllowBackdropDismiss As Boolean

    Public Property MetricsOverride As MessageBoxMetrics

    Public Property CompanyIcon As MessageBoxCompanyIconSpec

    Public Property ShowCheckBox As Boolean
    Public Property CheckBoxText As String = ""
    Public Property CheckBoxChecked As Boolean

End Class

Friend NotInheritable Class MessageBoxCompanyIconSpec

    Public Sub New()
        Mode = MessageBoxCompanyIconMode.None
        Image = Nothing
        FallbackText = String.Empty
    End Sub

    Public Property Mode As MessageBoxCompanyIconMode

    Public Property Image As SkiaSharp.SKImage

    Public Property FallbackText As String

    ''' <summary>
    ''' A mode can ask for a visual that is absent, for example ShowImage with no image, which
    ''' returns False here.
    ''' </summary>
    Public Function HasVisual() As Boolean
        Select Case Mode
            Case MessageBoxCompanyIconMode.ShowImage
                Return Image IsNot Nothing
            Case MessageBoxCompanyIconMode.ShowFallback
                Return Not String.IsNullOrWhiteSpace(FallbackText)
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' This is True for ReserveSpace and for a ShowImage or ShowFallback spec with nothing to draw,
    ''' so the space is kept even when HasVisual is False.
    ''' </summary>
    Public Function RequiresLayoutReservation() As Boolean
        Return Mode <> MessageBoxCompanyIconMode.None
    End Function

End Class

End Namespace
