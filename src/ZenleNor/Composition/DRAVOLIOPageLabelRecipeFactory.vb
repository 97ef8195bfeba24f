' Maps named page roles to fixed label styles. Each public recipe forwards its text to the shared
' CreateLabel with a set variant, text role, alignment pair and wrap choice. CreateLabel then
' builds a DRAVOLIOLabel and assigns those properties in an object initializer. The class holds no
' state, so recipes can be called in any order and each call yields a new label. Several recipes
' pass identical settings, so changing one role's look means editing that method alone, not its
' twins.
Imports ZenleNor.Controls

Namespace ZenleNor.Composition

    Friend NotInheritable Class DRAVOLIOPageLabelRecipeFactory
        ''' <summary>
        ''' The private constructor keeps the class a static holder, so callers reach labels only
        ''' through the Shared recipes.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Heading, primary, left-aligned and vertically centered. CreateSettingsTitle and
        ''' CreateDetailsTitle pass the same values, so a style change here does not reach them.
        ''' </summary>
        Friend Shared Function CreateSectionTitle(text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Heading,
                DRAVOLIOLabelTextRole.Primary,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center)
        End Function

        ''' <summary>
        ''' Body text in the secondary role, on a single line without wrapping. It matches the
        ''' settings and details descriptions value for value.
        ''' </summary>
        Friend Shared Function CreateSectionDescription(text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Body,
                DRAVOLIOLabelTextRole.Secondary,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center)
        End Function

        ''' <summary>
        ''' Same settings as CreateSettingsRowLabel: body text in the primary role, on one unwrapped
        ''' line.
        ''' </summary>
        Friend Shared Function CreateFormFieldLabel(text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Body,
                DRAVOLIOLabelTextRole.Primary,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center)
        End Function

        Friend Shared Function CreateSettingsTitle(text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Heading,
                DRAVOLIOLabelTextRole.Primary,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center)
        End Function

        Friend Shared Function CreateSettingsDescription(text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Body,
                DRAVOLIOLabelTextRole.Secondary,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center)
        End Function

        Friend Shared Function CreateSettingsRowLabel(text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Body,
                DRAVOLIOLabelTextRole.Primary,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center)
        End Function

        Friend Shared Function CreateSettingsRowDescription(text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Body,
                DRAVOLIOLabelTextRole.Secondary,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center)
        End Function

        Friend Shared Function CreateDetailsTitle(text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Heading,
                DRAVOLIOLabelTextRole.Primary,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center)
        End Function

        Friend Shared Function CreateDetailsDescription(text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Body,
                DRAVOLIOLabelTextRole.Secondary,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center)
        End Function

        ''' <summary>
        ''' Uses the Secondary role where CreateSettingsRowLabel uses Primary, while
        ''' CreateDetailsValue keeps Primary for the value itself.
        ''' </summary>
        Friend Shared Function CreateDetailsRowLabel(text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Body,
                DRAVOLIOLabelTextRole.Secondary,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center)
        End Function

        ''' <summary>
        ''' This recipe and all those after it set MultiLine and WordWrap to True, so long text can
        ''' span lines instead of staying on one.
        ''' </summary>
        Friend Shared Function CreateDetailsValue(text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Body,
                DRAVOLIOLabelTextRole.Primary,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center,
                multiLine:=True,
                wordWrap:=True)
        End Function

        ''' <summary>
        ''' The only recipe that uses the Caption variant or the Muted role.
        ''' </summary>
        Friend Shared Function CreateDetailsRowDescription(text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Caption,
                DRAVOLIOLabelTextRole.Muted,
                DRAVOLIOHorizontalAlignment.Left,
                DRAVOLIOVerticalAlignment.Center,
                multiLine:=True,
                wordWrap:=True)
        End Function

        ''' <summary>
        ''' The two empty-state recipes are the only ones that center text horizontally as well as
        ''' vertically.
        ''' </summary>
        Friend Shared Function CreateEmptyStateTitle(text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Heading,
                DRAVOLIOLabelTextRole.Primary,
                DRAVOLIOHorizontalAlignment.Center,
                DRAVOLIOVerticalAlignment.Center,
                multiLine:=True,
                wordWrap:=True)
        End Function

        Friend Shared Function CreateEmptyStateMessage(text As String) As DRAVOLIOLabel
            Return CreateLabel(
                text,
                DRAVOLIOLabelVariant.Body,
                DRAVOLIOLabelTextRole.Secondary,
                DRAVOLIOHorizontalAlignment.Center,
                DRAVOLIOVerticalAlignment.Center,
                multiLine:=True,
                wordWrap:=True)
        End Function

        ''' <summary>
        ''' Shared builder behind every recipe. multiLine and wordWrap default to False, so recipes
        ''' that omit them produce single-line, unwrapped labels.
        ''' </summary>
        Private Shared Function CreateLabel(
            text As String,
            labelVariant As DRAVOLIOLabelVariant,
            role As DRAVOLIOLabelTextRole,
            horizontalAlignment As DRAVOLIOHorizontalAlignment,
            verticalAlignment As DRAVOLIOVerticalAlignment,
            Optional multiLine As Boolean = False,
            Optional wordWrap As Boolean = False) As DRAVOLIOLabel

            ' Text that is Nothing becomes String.Empty before the constructor sees it, so
            ' CreateSectionTitle(Nothing) yields an empty heading label. The style properties are
            ' set by the initializer after construction.
            Return New DRAVOLIOLabel(If(text, String.Empty)) With {
                .LabelVariant = labelVariant,
                .TextRole = role,
                .HorizontalAlignment = horizontalAlignment,
                .VerticalAlignment = verticalAlignment,
                .MultiLine = multiLine,
                .WordWrap = wordWrap
            }
        End Function
    End Class

End Namespace
