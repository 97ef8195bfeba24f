' Holds a panel shell command bar's layout metrics and its ordered list of actions. The
' constructor stores the metrics exactly as given. ConfigureActionMetrics later replaces five of
' them after passing each through the intrinsic-size sanitizer. The Add helpers build each action
' with DRAVOLIOApplicationPanelAction.Create and append it in call order, using the bar's default
' close-on-click unless the four-argument overload supplies one.
Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Application
Friend NotInheritable Class DRAVOLIOApplicationPanelShellCommandBar
    ''' <summary>
    ''' The list keeps actions in the order they were added. Actions exposes this same list, so
    ''' entries added through it skip the bar's close-on-click default.
    ''' </summary>
    Private ReadOnly _actions As New List(Of DRAVOLIOApplicationPanelAction)()
    ''' <summary>
    ''' Set only in the constructor; it supplies closeOnClick for every Add call except the explicit
    ''' overload.
    ''' </summary>
    Private ReadOnly _defaultCloseOnClick As Boolean

    ''' <summary>
    ''' These values are stored without sanitizing, unlike those passed to ConfigureActionMetrics.
    ''' </summary>
    Friend Sub New(
        visible As Boolean,
        defaultCloseOnClick As Boolean,
        alignment As DRAVOLIOApplicationPanelShellAlignment,
        heightPx As Single,
        buttonWidthPx As Single,
        buttonHeightPx As Single,
        buttonGapPx As Single,
        edgeInsetPx As Single,
        contentGapPx As Single)
        Me.Visible = visible
        _defaultCloseOnClick = defaultCloseOnClick
        Me.Alignment = alignment
        Me.HeightPx = heightPx
        Me.ButtonWidthPx = buttonWidthPx
        Me.ButtonHeightPx = buttonHeightPx
        Me.ButtonGapPx = buttonGapPx
        Me.EdgeInsetPx = edgeInsetPx
        Me.ContentGapPx = contentGapPx
    End Sub

    Friend Property Visible As Boolean
    Friend Property Alignment As DRAVOLIOApplicationPanelShellAlignment
    Friend Property HeightPx As Single
    Friend Property ButtonWidthPx As Single
    Friend Property ButtonHeightPx As Single
    Friend Property ButtonGapPx As Single
    Friend Property EdgeInsetPx As Single
    Friend Property ContentGapPx As Single

    Friend ReadOnly Property Actions As IList(Of DRAVOLIOApplicationPanelAction)
        Get
            Return _actions
        End Get
    End Property

    ''' <summary>
    ''' EdgeInsetPx, Alignment and Visible are left unchanged here.
    ''' </summary>
    Friend Sub ConfigureActionMetrics(
        sectionHeightPx As Single,
        buttonWidthPx As Single,
        buttonHeightPx As Single,
        buttonGapPx As Single,
        contentGapPx As Single)
        HeightPx = SafeNonNegative(sectionHeightPx)
        Me.ButtonWidthPx = SafeNonNegative(buttonWidthPx)
        Me.ButtonHeightPx = SafeNonNegative(buttonHeightPx)
        Me.ButtonGapPx = SafeNonNegative(buttonGapPx)
        Me.ContentGapPx = SafeNonNegative(contentGapPx)
    End Sub

    Friend Function AddButton(text As String, commandId As String, Optional intent As DRAVOLIOButtonIntent = DRAVOLIOButtonIntent.Default) As DRAVOLIOApplicationPanelAction
        Return AddButton(text, commandId, intent, _defaultCloseOnClick)
    End Function

    ''' <summary>
    ''' Does not check for duplicates, so adding the same command id twice yields two separate
    ''' actions.
    ''' </summary>
    Friend Function AddButton(text As String, commandId As String, intent As DRAVOLIOButtonIntent, closeOnClick As Boolean) As DRAVOLIOApplicationPanelAction
        Dim action = DRAVOLIOApplicationPanelAction.Create(text, commandId, intent, closeOnClick)
        _actions.Add(action)
        Return action
    End Function

    Friend Function AddPrimary(text As String, commandId As String) As DRAVOLIOApplicationPanelAction
        Return AddButton(text, commandId, DRAVOLIOButtonIntent.Primary, _defaultCloseOnClick)
    End Function

    ''' <summary>
    ''' The secondary style maps to the Subtle intent.
    ''' </summary>
    Friend Function AddSecondary(text As String, commandId As String) As DRAVOLIOApplicationPanelAction
        Return AddButton(text, commandId, DRAVOLIOButtonIntent.Subtle, _defaultCloseOnClick)
    End Function

    Friend Function AddDanger(text As String, commandId As String) As DRAVOLIOApplicationPanelAction
        Return AddButton(text, commandId, DRAVOLIOButtonIntent.Danger, _defaultCloseOnClick)
    End Function

    ''' <summary>
    ''' Removes only the actions; the metrics, visibility and alignment stay as they are.
    ''' </summary>
    Friend Sub Clear()
        _actions.Clear()
    End Sub

    ''' <summary>
    ''' Whatever adjustment happens to negative or unusual lengths is decided by SanitizeLength;
    ''' this wrapper adds no rule of its own.
    ''' </summary>
    Private Shared Function SafeNonNegative(value As Single) As Single
        Return DRAVOLIOIntrinsicControlSizeMetrics.SanitizeLength(value)
    End Function
End Class
End Namespace
