' Converts a MessageBox request and its close-button hover and press state into a panel shell
' spec. It maps the message kind to a header icon, applies the title, the close-button setting and
' fixed body padding, and passes the panel rect to the dialog host that builds the spec.
Imports SkiaSharp
Imports ZenleNor.Components
Imports ZenleNor.Icons

Namespace ZenleNor.Rendering

    '''<summary>
    ''' Maps <see cref="MessageBoxRequest"/> and interaction state into <see cref="DRAVOLIOPanelShellSpec"/>.
    ''' </summary>
    Friend NotInheritable Class MessageBoxShellAdapter

        ''' <summary>
        ''' A private constructor means no instances; only the shared functions are used.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function CreateSpec(panelRectPx As SKRect, request As MessageBoxRequest, state As MessageBoxInteractionState) As DRAVOLIOPanelShellSpec
            ' Missing inputs become defaults, so a spec is always returned.
            If request Is Nothing Then request = New MessageBoxRequest()
            If state Is Nothing Then state = New MessageBoxInteractionState()

            ' A kind of None hides the header icon, even though it still maps to Info below.
            Dim showHeaderIcon = (request.Kind <> MessageBoxKind.None)
            Dim options = DRAVOLIOPanelShellDialogOptions.MessageBox(If(request.Title, String.Empty))
            options.IconKind = ResolveHeaderIconKind(request.Kind)
            options.ShowIcon = showHeaderIcon
            options.ShowCloseButton = request.AllowCloseButton
            ' Padding is fixed in DIPs.
            options.PaddingLeftDip = ZenleNor.Values.MessageBoxTokens.BodyPaddingLeftDip
            options.PaddingTopDip = ZenleNor.Values.MessageBoxTokens.BodyPaddingTopDip
            options.PaddingRightDip = ZenleNor.Values.MessageBoxTokens.BodyPaddingRightDip
            options.PaddingBottomDip = ZenleNor.Values.MessageBoxTokens.BodyPaddingBottomDip
            ' Close hover and press come from the interaction state, so the close button reflects
            ' pointer feedback.
            Return DRAVOLIOPanelShellDialogHost.CreateSpec(panelRectPx, options, state.CloseHover, state.ClosePressed)
        End Function

        Friend Shared Function ResolveHeaderIconKind(kind As MessageBoxKind) As DRAVOLIOIconKind
            Select Case kind
                Case MessageBoxKind.Success
                    Return DRAVOLIOIconKind.Success
                Case MessageBoxKind.Warning
                    Return DRAVOLIOIconKind.Warning
                ' Error maps to the Failure icon; every other named kind maps to the icon of the
                ' same name.
                Case MessageBoxKind.[Error]
                    Return DRAVOLIOIconKind.Failure
                Case MessageBoxKind.Question
                    Return DRAVOLIOIconKind.Question
                Case MessageBoxKind.Security
                    Return DRAVOLIOIconKind.Security
                Case MessageBoxKind.Delete
                    Return DRAVOLIOIconKind.Delete
                Case MessageBoxKind.None
                    Return DRAVOLIOIconKind.Info
                ' Any kind not listed falls back to the Info icon.
                Case Else
                    Return DRAVOLIOIconKind.Info
            End Select
        End Function

    End Class

End Namespace
