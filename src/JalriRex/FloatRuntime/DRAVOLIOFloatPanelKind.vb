Imports JalriRex.Components
Imports JalriRex.Host
Imports JalriRex.Controls
Imports SkiaSharp

Namespace JalriRex.FloatRuntime

    ''' <summary>Semantic result returned by user-facing float panels.</summary>
    Friend NotInheritable Class DRAVOLIOFloatPanelResult

        ''' <summary>Gets or sets the semantic command identifier selected by the user.</summary>
        Public Property CommandId As String = String.Empty

        ''' <summary>Gets or sets whether the user cancelled instead of accepting.</summary>
        Public Property Cancelled As Boolean = False

        ''' <summary>Gets or sets optional caller state.</summary>
        Public Property UserState As Object

        ''' <summary>Creates an empty panel result.</summary>
        Public Sub New()
        End Sub

        ''' <summary>Creates a panel result with an explicit command identifier.</summary>
        Public Sub New(commandId As String, Optional cancelled As Boolean = False, Optional userState As Object = Nothing)
            ' A null command identifier is stored as an empty string, so CommandId is never
            ' Nothing.
            Me.CommandId = If(commandId, String.Empty)
            Me.Cancelled = cancelled
            Me.UserState = userState
        End Sub

        ''' <summary>Creates an accepted result from a command identifier.</summary>
        Public Shared Function FromCommand(commandId As String, Optional userState As Object = Nothing) As DRAVOLIOFloatPanelResult
            ' Accepted results always have Cancelled False, whatever the command identifier says.
            Return New DRAVOLIOFloatPanelResult(commandId, False, userState)
        End Function

        ''' <summary>Creates a cancelled result.</summary>
        Public Shared Function Cancel(Optional userState As Object = Nothing) As DRAVOLIOFloatPanelResult
            ' Cancelled results carry an empty CommandId, so callers must test Cancelled rather
            ' than compare the identifier.
            Return New DRAVOLIOFloatPanelResult(String.Empty, True, userState)
        End Function

    End Class

    ''' <summary>Token values used by the float panel request builder.</summary>
    Friend NotInheritable Class DRAVOLIOFloatPanelTokens

        ''' <summary>Default logical panel width in pixels-at-100%.</summary>
        Public Const DefaultWidthPx As Single = 480.0F

        ''' <summary>Default logical panel height in pixels-at-100%.</summary>
        Public Const DefaultHeightPx As Single = 320.0F

        ''' <summary>Maximum logical panel width in pixels-at-100%.</summary>
        Public Const MaxWidthPx As Single = 760.0F

        ''' <summary>Maximum logical panel height in pixels-at-100%.</summary>
        Public Const MaxHeightPx As Single = 520.0F

        ''' <summary>Preferred width ratio within available bounds.</summary>
        Public Const WidthRatio As Single = 0.72F

        ''' <summary>Preferred height ratio within available bounds.</summary>
        Public Const HeightRatio As Single = 0.72F

        ''' <summary>Gap around the panel for shadow and visual separation.</summary>
        Public Const VisualPadPx As Single = 18.0F

        ''' <summary>Top visual gap above the panel.</summary>
        Public Const TopVisualPadPx As Single = 18.0F

        ''' <summary>Left padding between group border and floated content.</summary>
        Public Const ContentPadLeftPx As Single = 18.0F

        ''' <summary>Top padding between group border and floated content.</summary>
        Public Const ContentPadTopPx As Single = 18.0F

        ''' <summary>Right padding between group border and floated content.</summary>
        Public Const ContentPadRightPx As Single = 18.0F

        ''' <summary>Bottom padding between group border and floated content.</summary>
        Public Const ContentPadBottomPx As Single = 18.0F

        ''' <summary>Gap between the content area and footer buttons.</summary>
        Public Const ContentFooterGapPx As Single = 12.0F

        ''' <summary>Default footer/button area height.</summary>
        Public Const FooterHeightPx As Single = 38.0F

        ''' <summary>Default footer button width.</summary>
        Public Const FooterButtonWidthPx As Single = 118.0F

        ''' <summary>Default footer button minimum width.</summary>
        Public Const FooterButtonMinWidthPx As Single = 118.0F

        ''' <summary>Gap between footer buttons.</summary>
        Public Const FooterButtonGapPx As Single = 10.0F

        ''' <summary>Default content action button height.</summary>
        Public Const ActionButtonHeightPx As Single = 38.0F

        ''' <summary>
        ''' Holds constants only; the private constructor prevents instances.
        ''' </summary>
        Private Sub New()
        End Sub

    End Class

End Namespace
