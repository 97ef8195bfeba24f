' Models interaction states as a set of flags, and checks which states each interaction role may
' take and how those states appear visually. MelneZaStateSet wraps a MelneZaState value with
' bitwise Has, Add and Remove. MelneZaContractRegistry decides whether a role and surface family
' are supported, whether a role allows a state, and which DRAVOLIOVisualInteractionState a state
' shows as. DRAVOLIOComponentStateSnapshot pairs a component type with its state set, and
' MelneZaStateReport lists the snapshots from MelneZaStateResolver.ResolveAll as numbered text.
Option Strict On
Option Explicit On

Imports ZenleNor.General
Imports ZenleNor.Values

Namespace ZenleNor.Architecture

    ''' <summary>
    ''' Immutable: Add and Remove return a new set and leave the original unchanged.
    ''' </summary>
    Friend Structure MelneZaStateSet

        Private ReadOnly _value As MelneZaState

        Friend Sub New(ByVal value As MelneZaState)
            _value = value
        End Sub

        Friend ReadOnly Property Value As MelneZaState
            Get
                Return _value
            End Get
        End Property

        ''' <summary>
        ''' True only when every bit of state is set, so a combined argument such as Hovered Or
        ''' Focused needs both bits.
        ''' </summary>
        Friend Function Has(ByVal state As MelneZaState) As Boolean
            Return (_value And state) = state
        End Function

        Friend Function Add(ByVal state As MelneZaState) As MelneZaStateSet
            Return New MelneZaStateSet(_value Or state)
        End Function

        ''' <summary>
        ''' Clears the bits of state and keeps the rest; removing a state that is not set returns an
        ''' equal set.
        ''' </summary>
        Friend Function Remove(ByVal state As MelneZaState) As MelneZaStateSet
            Return New MelneZaStateSet(_value And (Not state))
        End Function

        Public Overrides Function ToString() As String
            Return _value.ToString()
        End Function

    End Structure

    Friend NotInheritable Class MelneZaContractRegistry

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Probes all three profile resolvers, and the family counts as supported only if none of
        ''' them throws NotSupportedException. Any other exception type propagates to the caller.
        ''' </summary>
        Friend Shared Function IsSupported(ByVal fam As CommonEnums.SurfaceFamily) As Boolean
            Try
                InteractionPersonalityProfiles.ResolveProfile(fam)
                InteractionPersonalityProfiles.Resolve(fam)
                DRAVOLIOVisualInteractionGeometryProfiles.Resolve(fam)
                Return True

            Catch ex As NotSupportedException
                Return False

            End Try

        End Function

        ''' <summary>
        ''' None and Passive pass for any family without probing the resolvers. Every other role
        ''' needs a supported family and must be one of the eight listed roles.
        ''' </summary>
        Friend Shared Function IsSupported(ByVal role As MelneZaRole,
                                           ByVal fam As CommonEnums.SurfaceFamily) As Boolean

            If role = MelneZaRole.None OrElse
               role = MelneZaRole.Passive Then
                Return True
            End If

            If Not IsSupported(fam) Then Return False

            Select Case role
                Case MelneZaRole.Button,
                     MelneZaRole.Input,
                     MelneZaRole.Selectable,
                     MelneZaRole.Menu,
                     MelneZaRole.Scrollable,
                     MelneZaRole.Draggable,
                     MelneZaRole.Floating,
                     MelneZaRole.Composite
                    Return True

                Case Else
                    Return False
            End Select

        End Function

        ''' <summary>
        ''' Checks one state against one role. None and the general states pass for every role, the
        ''' interactive states are limited per role, and anything else returns False. Example:
        ''' Editing is allowed only for Input, and Hovered is refused for Floating and Passive.
        ''' </summary>
        Friend Shared Function AllowsState(ByVal role As MelneZaRole,
                                           ByVal state As MelneZaState) As Boolean

            If state = MelneZaState.None Then Return True

            Select Case state

                Case MelneZaState.Visible,
                     MelneZaState.Enabled,
                     MelneZaState.Busy,
                     MelneZaState.Loading,
                     MelneZaState.Invalid,
                     MelneZaState.ReadOnlyState,
                     MelneZaState.Active,
                     MelneZaState.Disabled
                    Return True

                Case MelneZaState.Hovered
                    Return role = MelneZaRole.Button OrElse
                           role = MelneZaRole.Input OrElse
                           role = MelneZaRole.Selectable OrElse
                           role = MelneZaRole.Menu OrElse
                           role = MelneZaRole.Scrollable OrElse
                           role = MelneZaRole.Draggable OrElse
                           role = MelneZaRole.Composite

                Case MelneZaState.Pressed
                    Return role = MelneZaRole.Button OrElse
                           role = MelneZaRole.Selectable OrElse
                           role = MelneZaRole.Menu OrElse
                           role = MelneZaRole.Scrollable OrElse
                           role = MelneZaRole.Draggable OrElse
                           role = MelneZaRole.Composite

                ' Scrollable and Draggable may be hovered or pressed but not focused, while Input
                ' may be hovered and focused but not pressed.
                Case MelneZaState.Focused
                    Return role = MelneZaRole.Button OrElse
                           role = MelneZaRole.Input OrElse
                           role = MelneZaRole.Selectable OrElse
                           role = MelneZaRole.Menu OrElse
                           role = MelneZaRole.Composite

                Case MelneZaState.Selected,
                     MelneZaState.Checked,
                     MelneZaState.Expanded
                    Return role = MelneZaRole.Selectable OrElse
                           role = MelneZaRole.Menu OrElse
                           role = MelneZaRole.Composite

                Case MelneZaState.Dragging
                    Return role = MelneZaRole.Draggable OrElse
                           role = MelneZaRole.Scrollable OrElse
                           role = MelneZaRole.Composite

                Case MelneZaState.Editing
                    Return role = MelneZaRole.Input

                Case MelneZaState.Opened,
                     MelneZaState.Closed,
                     MelneZaState.Modal
                    Return role = MelneZaRole.Floating OrElse
                           role = MelneZaRole.Menu OrElse
                           role = MelneZaRole.Composite

                Case Else
                    Return False
            End Select

        End Function

        ''' <summary>
        ''' Several states share one visual: Selected, Checked, Active and Opened all show as
        ''' Selected, and Focused and Editing both show as Focused. Any state not matched here shows
        ''' as Normal.
        ''' </summary>
        Friend Shared Function ToVisualState(ByVal state As MelneZaState) As DRAVOLIOVisualInteractionState

            Select Case state

                Case MelneZaState.Hovered
                    Return DRAVOLIOVisualInteractionState.Hover

                Case MelneZaState.Pressed
                    Return DRAVOLIOVisualInteractionState.Pressed

                Case MelneZaState.Selected,
                     MelneZaState.Checked,
                     MelneZaState.Active,
                     MelneZaState.Opened
                    Return DRAVOLIOVisualInteractionState.Selected

                Case MelneZaState.Focused,
                     MelneZaState.Editing
                    Return DRAVOLIOVisualInteractionState.Focused

                Case MelneZaState.Disabled
                    Return DRAVOLIOVisualInteractionState.Disabled

                Case Else
                    Return DRAVOLIOVisualInteractionState.Normal
            End Select

        End Function

        ''' <summary>
        ''' Lists exactly the states that ToVisualState maps to something other than Normal, so the
        ''' two lists must stay in step.
        ''' </summary>
        Friend Shared Function HasVisualRepresentation(ByVal state As MelneZaState) As Boolean

            Select Case state

                Case MelneZaState.Hovered,
                     MelneZaState.Pressed,
                     MelneZaState.Focused,
                     MelneZaState.Selected,
                     MelneZaState.Checked,
                     MelneZaState.Editing,
                     MelneZaState.Active,
                     MelneZaState.Disabled,
                     MelneZaState.Opened
                    Return True

                Case Else
                    Return False
            End Select

        End Function

    End Class

    ''' <summary>
    ''' Read-only pairing of a component type with its state set; ComponentType may be Nothing,
    ''' which ToString prints as &lt;null&gt;.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentStateSnapshot

        Private ReadOnly _ComponentType As Type
        Private ReadOnly _States As MelneZaStateSet

        Friend Sub New(ByVal componentType As Type,
                       ByVal states As MelneZaStateSet)
            _ComponentType = componentType
            _States = states
        End Sub

        Friend ReadOnly Property ComponentType As Type
            Get
                Return _ComponentType
            End Get
        End Property

        Friend ReadOnly Property States As MelneZaStateSet
            Get
                Return _States
            End Get
        End Property

        Friend Function Has(ByVal state As MelneZaState) As Boolean
            Return States.Has(state)
        End Function

        Public Overrides Function ToString() As String
            Return If(ComponentType Is Nothing, "<null>", ComponentType.Name) &
                   " => " & States.ToString()
        End Function

    End Class

    Friend NotInheritable Class MelneZaStateReport

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Numbers the entries from 1 in the order ResolveAll returns them, so the final total
        ''' equals the number of entries listed.
        ''' </summary>
        Friend Shared Function BuildReport() As String

            Dim sb As New System.Text.StringBuilder()
            sb.AppendLine("DRAVOLIO Interaction State Report")
            sb.AppendLine("============================")
            sb.AppendLine()

            Dim items As IReadOnlyList(Of DRAVOLIOComponentStateSnapshot) = MelneZaStateResolver.ResolveAll()
            Dim count As Integer = 0

            For Each item As DRAVOLIOComponentStateSnapshot In items
                count += 1
                ' Uses ComponentType.FullName here, while the snapshot's own ToString uses the
                ' short Name.
                sb.AppendLine(count.ToString() & ". " & item.ComponentType.FullName)
                sb.AppendLine("   States: " & item.States.ToString())
                sb.AppendLine()
            Next

            sb.AppendLine("Total components: " & count.ToString())

            Return sb.ToString()

        End Function

    End Class

End Namespace
