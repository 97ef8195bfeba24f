' Lists, in one fixed table, the controls and engines that take part in motion. Each row pairs a
' type with the kind of motion it performs, the token it chiefly reads, and whether it is driven
' by the shared frame clock or by a timeline runner. DRAVOLIOMotionConsumerBinding is an immutable
' record filled once through its constructor. DRAVOLIOMotionConsumerCatalog cannot be instantiated
' and only builds a list of these records on demand. Nothing here registers with the frame clock;
' the two flags only describe each listed type.
Namespace ZenleNor.Motion
    ''' <summary>
    ''' Registry thay Äáŧi cho cÃĄc consumer hiáŧn tÃĄi tháŧąc sáŧą kášŋt náŧi vÃ o MotionSystem.
    ''' Consumers are not found by scanning the UI for property names; each one is registered in this catalog.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMotionConsumerBinding
        ''' <summary>
        ''' Builds one catalog row. Only the type is mandatory, and both flags default to False, so
        ''' plain contract rows such as button press feedback leave them out.
        ''' </summary>
        Friend Sub New(consumerType As Type,
                       consumerKind As DRAVOLIOMotionConsumerKind,
                       primaryToken As DRAVOLIOMotionTokenId,
                       description As String,
                       Optional consumesFrameClock As Boolean = False,
                       Optional usesTimelineRunner As Boolean = False)
            ' A row without a type would be useless to any lookup by type, so construction fails
            ' at once with ArgumentNullException instead of storing Nothing.
            If consumerType Is Nothing Then Throw New ArgumentNullException(NameOf(consumerType))

            Me.ConsumerType = consumerType
            Me.ConsumerKind = consumerKind
            Me.PrimaryToken = primaryToken
            ' Description is never Nothing after construction: passing Nothing stores an empty
            ' string, so readers need no null check.
            Me.Description = If(description, String.Empty)
            ' The flags are stored as given and are not checked against each other. In the
            ' catalog, every row that sets usesTimelineRunner also sets consumesFrameClock, which
            ' matches the runner registering itself with the frame clock when it starts.
            Me.ConsumesFrameClock = consumesFrameClock
            Me.UsesTimelineRunner = usesTimelineRunner
        End Sub

        ''' <summary>
        ''' All properties are read-only and set only in the constructor, so a binding never changes
        ''' after it is created.
        ''' </summary>
        Friend ReadOnly Property ConsumerType As Type
        Friend ReadOnly Property ConsumerKind As DRAVOLIOMotionConsumerKind
        Friend ReadOnly Property PrimaryToken As DRAVOLIOMotionTokenId
        Friend ReadOnly Property Description As String
        Friend ReadOnly Property ConsumesFrameClock As Boolean
        Friend ReadOnly Property UsesTimelineRunner As Boolean
    End Class

    ''' <summary>
    ''' Static-only holder for the consumer table; the private constructor keeps it from being
    ''' instantiated.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMotionConsumerCatalog
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each call builds a new list of new binding objects, so a caller can keep the result
        ''' without sharing instances with other callers. Reference comparisons between bindings
        ''' from separate calls never match; matching across calls has to use ConsumerType and the
        ''' other values.
        ''' </summary>
        Friend Shared Function GetCurrentConsumers() As IReadOnlyList(Of DRAVOLIOMotionConsumerBinding)
            ' Row order carries no priority. A type can appear more than once: DRAVOLIOComboBox
            ' has a PressFeedback row and a FloatTransition row, so a lookup by type alone can
            ' return two bindings. Kind and token are chosen per row and are not tied to each
            ' other, for example the TopBarEngine row pairs SelectionMovement with
            ' MenuButtonMorph. Of the 19 rows, six use a timeline runner and two more, tooltip and
            ' toast, use only the frame clock.
            Return New List(Of DRAVOLIOMotionConsumerBinding) From {
                New DRAVOLIOMotionConsumerBinding(
                    GetType(ZenleNor.Controls.DRAVOLIOButton),
                    DRAVOLIOMotionConsumerKind.PressFeedback,
                    DRAVOLIOMotionTokenId.PressDown,
                    "Button press feedback contract"),
                New DRAVOLIOMotionConsumerBinding(
                    GetType(ZenleNor.Components.DRAVOLIOCheckBox),
                    DRAVOLIOMotionConsumerKind.PressFeedback,
                    DRAVOLIOMotionTokenId.PressRelease,
                    "Choice control press feedback contract"),
                New DRAVOLIOMotionConsumerBinding(
                    GetType(ZenleNor.Components.DRAVOLIORadioButton),
                    DRAVOLIOMotionConsumerKind.PressFeedback,
                    DRAVOLIOMotionTokenId.PressRelease,
                    "Choice control press feedback contract"),
                New DRAVOLIOMotionConsumerBinding(
                    GetType(ZenleNor.Components.DRAVOLIOToggleSwitch),
                    DRAVOLIOMotionConsumerKind.SelectionMovement,
                    DRAVOLIOMotionTokenId.SelectionMove,
                    "Toggle thumb and selection movement contract"),
                New DRAVOLIOMotionConsumerBinding(
                    GetType(ZenleNor.Components.DRAVOLIOListBox),
                    DRAVOLIOMotionConsumerKind.SelectionMovement,
                    DRAVOLIOMotionTokenId.SelectionMove,
                    "List selection movement contract"),
                New DRAVOLIOMotionConsumerBinding(
                    GetType(ZenleNor.Components.DRAVOLIOListView),
                    DRAVOLIOMotionConsumerKind.SelectionMovement,
                    DRAVOLIOMotionTokenId.SelectionMove,
                    "ListView selection movement contract"),
                New DRAVOLIOMotionConsumerBinding(
                    GetType(ZenleNor.Components.DRAVOLIOTreeView),
                    DRAVOLIOMotionConsumerKind.SelectionMovement,
                    DRAVOLIOMotionTokenId.SelectionMove,
                    "Tree selection movement contract"),
                New DRAVOLIOMotionConsumerBinding(
                    GetType(ZenleNor.Components.DRAVOLIOTileBox),
                    DRAVOLIOMotionConsumerKind.SelectionMovement,
                    DRAVOLIOMotionTokenId.SelectionMove,
                    "Tile selection movement contract"),
                New DRAVOLIOMotionConsumerBinding(
                    GetType(ZenleNor.Components.DRAVOLIODataGrid),
                    DRAVOLIOMotionConsumerKind.SelectionMovement,
                    DRAVOLIOMotionTokenId.SelectionMove,
                    "DataGrid cell and row selection movement contract"),
                New DRAVOLIOMotionConsumerBinding(
                    GetType(ZenleNor.Components.DRAVOLIOComboBox),
                    DRAVOLIOMotionConsumerKind.PressFeedback,
                    DRAVOLIOMotionTokenId.PressDown,
                    "ComboBox press pulse timeline-runner consumer",
                    consumesFrameClock:=True,
                    usesTimelineRunner:=True),
                New DRAVOLIOMotionConsumerBinding(
                    GetType(ZenleNor.Components.SegmentedControlBox),
                    DRAVOLIOMotionConsumerKind.SelectionMovement,
                    DRAVOLIOMotionTokenId.SelectionMove,
                    "Segmented control indicator timeline-runner consumer",
                    consumesFrameClock:=True,
                    usesTimelineRunner:=True),
                New DRAVOLIOMotionConsumerBinding(
                    GetType(ZenleNor.Controls.DRAVOLIOTooltip),
                    DRAVOLIOMotionConsumerKind.HoverFeedback,
                    DRAVOLIOMotionTokenId.HoverEnter,
                    "Tooltip reveal/hide frame-clock state-machine consumer",
                    consumesFrameClock:=True),
                New DRAVOLIOMotionConsumerBinding(
                    GetType(ZenleNor.Controls.DRAVOLIOToastFloatContent),
                    DRAVOLIOMotionConsumerKind.FloatTransition,
                    DRAVOLIOMotionTokenId.FloatOpen,
                    "Toast stack open/close/lifetime frame-clock state-machine consumer",
                    consumesFrameClock:=True),
                New DRAVOLIOMotionConsumerBinding(
                    GetType(ZenleNor.Controls.DRAVOLIOTabControl),
                    DRAVOLIOMotionConsumerKind.SelectionMovement,
                    DRAVOLIOMotionTokenId.SelectionMove,
                    "Tab strip scroll timeline-runner consumer",
                    consumesFrameClock:=True,
                    usesTimelineRunner:=True),
                New DRAVOLIOMotionConsumerBinding(
                    GetType(ZenleNor.Components.DRAVOLIOContentCarousel),
                    DRAVOLIOMotionConsumerKind.SelectionMovement,
                    DRAVOLIOMotionTokenId.SelectionMove,
                    "ContentCarousel selection transition timeline-runner consumer",
                    consumesFrameClock:=True,
                    usesTimelineRunner:=True),
                New DRAVOLIOMotionConsumerBinding(
                    GetType(ZenleNor.Components.TopBarEngine),
                    DRAVOLIOMotionConsumerKind.SelectionMovement,
                    DRAVOLIOMotionTokenId.MenuButtonMorph,
                    "TopBar menu button Lottie morph timeline-runner consumer",
                    consumesFrameClock:=True,
                    usesTimelineRunner:=True),
                New DRAVOLIOMotionConsumerBinding(
                    GetType(ZenleNor.Components.DRAVOLIOComboBox),
                    DRAVOLIOMotionConsumerKind.FloatTransition,
                    DRAVOLIOMotionTokenId.FloatOpen,
                    "Combo dropdown float transition contract"),
                New DRAVOLIOMotionConsumerBinding(
                    GetType(ZenleNor.Components.ListPopup.DRAVOLIODropDownListFloatContent),
                    DRAVOLIOMotionConsumerKind.FloatTransition,
                    DRAVOLIOMotionTokenId.FloatOpen,
                    "DropDownList float content transition contract"),
                New DRAVOLIOMotionConsumerBinding(
                    GetType(ZenleNor.FloatRuntime.DRAVOLIOFloatTransitionEngine),
                    DRAVOLIOMotionConsumerKind.FloatTransition,
                    DRAVOLIOMotionTokenId.FloatOpen,
                    "FloatRuntime open and close transition timeline-runner ownership",
                    consumesFrameClock:=True,
                    usesTimelineRunner:=True)
            }
        End Function

    End Class
End Namespace
