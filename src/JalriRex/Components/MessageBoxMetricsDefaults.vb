' Defines the layout numbers for a message box and helpers that build common message box requests.
' MessageBoxMetrics is a mutable bag of sizes, gaps, line limits and scroll settings, each with a
' built-in default. MessageBoxMetricsDefaults.Create returns a new instance on every call, so one
' caller's changes do not reach another's metrics. MessageBoxRequestFactory runs
' MessageBoxRequestBuilder in one fixed order for each request: Create with a kind, then title,
' message and detail, then a button set, then the close button, and finally Build.
Namespace JalriRex.Components
    ''' <summary>
    ''' Each property is a settable auto-property, so the initializers are only starting values.
    ''' Most sizes are Single, while the line limits are Integer counts.
    ''' </summary>
    Friend NotInheritable Class MessageBoxMetrics
        Public Property FixedPanelWidth As Single = 450.0F
        Public Property FixedPanelHeight As Single = 170.0F

        ''' <summary>
        ''' Width is given as a min, preferred and max triple, and height as a min and max pair,
        ''' next to the separate fixed width and height above.
        ''' </summary>
        Public Property MinPanelWidth As Single = 320.0F
        Public Property PreferredPanelWidth As Single = 420.0F
        Public Property MaxPanelWidth As Single = 560.0F

        Public Property MinPanelHeight As Single = 132.0F
        Public Property MaxPanelHeight As Single = 420.0F

        Public Property OuterPaddingLeft As Single = 14.0F
        Public Property OuterPaddingTop As Single = 10.0F
        Public Property OuterPaddingRight As Single = 14.0F
        Public Property OuterPaddingBottom As Single = 12.0F

        Public Property HeaderSidePadding As Single = 18.0F
        Public Property TitleIconGap As Single = 10.0F
        Public Property TitleCloseGap As Single = 6.0F

        Public Property ContentTopGap As Single = 4.0F
        Public Property ContentBottomGap As Single = 8.0F

        Public Property MessageTopInset As Single = 7.0F
        Public Property DetailTopGap As Single = 6.0F

        Public Property ButtonsTopGap As Single = 10.0F
        Public Property ButtonsBottomGap As Single = 0.0F
        Public Property ButtonsRowGap As Single = 6.0F
        Public Property ButtonsColumnGap As Single = 8.0F
        Public Property SingleLineButtonsTopGap As Single = 5.0F
        Public Property MultiLineButtonsTopGap As Single = 10.0F

        Public Property ButtonHeight As Single = 32.0F
        Public Property ButtonMinWidth As Single = 84.0F
        Public Property ButtonMaxWidth As Single = 150.0F
        Public Property ButtonTextHorizontalPadding As Single = 16.0F

        ''' <summary>
        ''' This minimum is zero, while the close button's minimum below is 18.
        ''' </summary>
        Public Property CompanyIconMinSize As Single = 0.0F
        Public Property CompanyIconPreferredSize As Single = 24.0F
        Public Property CompanyIconMaxSize As Single = 34.0F
        Public Property CompanyIconBottomGap As Single = 8.0F

        Public Property CloseButtonMinSize As Single = 18.0F
        Public Property CloseButtonPreferredSize As Single = 20.0F
        Public Property CloseButtonMaxSize As Single = 24.0F

        Public Property ContentMaxReadableWidth As Single = 372.0F
        ''' <summary>
        ''' These are line counts rather than sizes.
        ''' </summary>
        Public Property MessageMaxLinesBeforeWidthGrow As Integer = 6
        Public Property DetailMaxLinesBeforeWidthGrow As Integer = 5
        Public Property TitleMaxLines As Integer = 2
        Public Property PreferWiderBeforeTaller As Boolean = True
        Public Property ContentMinViewportHeight As Single = 52.0F
        ''' <summary>
        ''' The properties ending in Dip hold the scroll step, page overlap and fade height as
        ''' device-independent lengths.
        ''' </summary>
        Public Property ContentScrollWheelStepDip As Single = 40.0F
        Public Property ContentScrollPageOverlapDip As Single = 18.0F
        Public Property ContentScrollFadeHeightDip As Single = 12.0F
        Public Property CheckBoxTopGap As Single = 6.0F
        Public Property CheckBoxHeight As Single = 24.0F
        Public Property CheckBoxBoxSize As Single = 16.0F
        Public Property CheckBoxTextGap As Single = 8.0F
    End Class

    Friend NotInheritable Class MessageBoxMetricsDefaults
        ''' <summary>
        ''' The private constructor stops this type from being created, which leaves the shared
        ''' Create as its only entry point.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function Create() As MessageBoxMetrics
            ' A new object is returned on each call and no cached instance is shared, so a caller
            ' may change the result freely.
            Return New MessageBoxMetrics()
        End Function
    End Class

    Friend NotInheritable Class MessageBoxRequestFactory
        ''' <summary>
        ''' Only the shared methods are usable because the constructor is private.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function Info(message As String,
                                    Optional title As String = "Information",
                                    Optional detail As String = "") As MessageBoxRequest
            ' The message comes first and the title is optional. Every request gets a single OK
            ' button and an enabled close button, with detail empty unless one is given.
            Return MessageBoxRequestBuilder.Create(MessageBoxKind.Information).WithTitle(title).WithMessage(message).WithDetail(detail).WithButtonsOK().WithCloseButton(True).Build()
        End Function

        Public Shared Function Success(message As String,
                                       Optional title As String = "Success",
                                       Optional detail As String = "") As MessageBoxRequest
            Return MessageBoxRequestBuilder.Create(MessageBoxKind.Success).WithTitle(title).WithMessage(message).WithDetail(detail).WithButtonsOK().WithCloseButton(True).Build()
        End Function

        Public Shared Function Warning(message As String,
                                       Optional title As String = "Warning",
                                       Optional detail As String = "") As MessageBoxRequest
            Return MessageBoxRequestBuilder.Create(MessageBoxKind.Warning).WithTitle(title).WithMessage(message).WithDetail(detail).WithButtonsOK().WithCloseButton(True).Build()
        End Function

        Public Shared Function [Error](message As String,
                                       Optional title As String = "Error",
                                       Optional detail As String = "") As MessageBoxRequest
            ' The method name is bracketed because Error is a Visual Basic keyword, and
            ' MessageBoxKind.[Error] is bracketed for the same reason.
            Return MessageBoxRequestBuilder.Create(MessageBoxKind.[Error]).WithTitle(title).WithMessage(message).WithDetail(detail).WithButtonsOK().WithCloseButton(True).Build()
        End Function

        ''' <summary>
        ''' Unlike Info through Error, the title is required and comes before the message, and the
        ''' button set is Yes and No.
        ''' </summary>
        Public Shared Function Question(title As String,
                                        message As String,
                                        Optional detail As String = "") As MessageBoxRequest
            Return MessageBoxRequestBuilder.Create(MessageBoxKind.Question).WithTitle(title).WithMessage(message).WithDetail(detail).WithButtonsYesNo().WithCloseButton(True).Build()
        End Function

        ''' <summary>
        ''' This matches Question but adds a third Cancel button through WithButtonsYesNoCancel.
        ''' </summary>
        Public Shared Function QuestionYesNoCancel(title As String,
                                                   message As String,
                                                   Optional detail As String = "") As MessageBoxRequest
            Return MessageBoxRequestBuilder.Create(MessageBoxKind.Question).WithTitle(title).WithMessage(message).WithDetail(detail).WithButtonsYesNoCancel().WithCloseButton(True).Build()
        End Function

        Public Shared Function ConfirmDelete(itemName As String) As MessageBoxRequest
            ' Nothing is turned into an empty string before Trim, so a null name does not throw.
            Dim safeItemName As String = If(itemName, String.Empty).Trim()

            If safeItemName.Length = 0 Then
                ' A name of Nothing, "" or "   " yields "Are you sure you want to delete this
                ' item?", while "  report  " yields "Are you sure you want to delete report?".
                safeItemName = "this item"
            End If

            ' This request uses the Delete kind and the WithDeleteCancel button set instead of the
            ' Yes/No sets used above.
            Return MessageBoxRequestBuilder.Create(MessageBoxKind.Delete).WithTitle("Delete item").WithMessage("Are you sure you want to delete " & safeItemName & "?").WithDetail("This action cannot be undone.").WithDeleteCancel().WithCloseButton(True).Build()
        End Function

        Public Shared Function ConfirmDiscardChanges() As MessageBoxRequest
            ' Every text here is fixed, and it reuses the Warning kind with Yes, No and Cancel.
            Return MessageBoxRequestBuilder.Create(MessageBoxKind.Warning).WithTitle("Discard changes").WithMessage("You have unsaved changes.").WithDetail("If you continue, your changes will be lost.").WithButtonsYesNoCancel().WithCloseButton(True).Build()
        End Function

        Public Shared Function ConfirmCreateMissingIconsLibrary() As MessageBoxRequest
            ' WithButtonsAndResults pairs the button specs with results by list position, so
            ' Accept maps to OK and Cancel maps to Cancel. The default result is OK and the Escape
            ' result is Cancel, which keeps the keyboard outcomes in line with those two buttons.
            Return MessageBoxRequestBuilder.Create(MessageBoxKind.Warning).WithTitle("Icons library not found").WithMessage("The icons library file was not found.").WithDetail("The application can create it now, but this may take some time. Choose Accept to continue or Cancel to close the application.").WithButtonsAndResults(New List(Of Components.DRAVOLIOButtonSpec)() From {New Components.DRAVOLIOButtonSpec("Accept", ButtonPersonality.Tal, Theming.ButtonIntent.Primary, True, False, True), New Components.DRAVOLIOButtonSpec("Cancel", ButtonPersonality.Tal, Theming.ButtonIntent.Subtle, False, False, True)}, New List(Of MessageBoxResult) From {MessageBoxResult.OK, MessageBoxResult.Cancel}).WithDefaultResult(MessageBoxResult.OK).WithEscapeResult(MessageBoxResult.Cancel).WithCloseButton(True).Build()
        End Function
    End Class
End Namespace
