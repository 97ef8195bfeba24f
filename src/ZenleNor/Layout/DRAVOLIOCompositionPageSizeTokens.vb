' Collects the fixed sizes, spacings and paddings for composed pages: forms, settings and details
' pages, wizards, empty states and selection dialogs. Spacing and width values are Friend
' constants. Paddings and margins are Private and reach callers only as DRAVOLIOLayoutThickness or
' DRAVOLIOSizePolicy values built by shared factory methods. Most single-side margins go through
' BottomMargin and TopMargin, so changing one constant changes every thickness built from it. The
' class holds no state, and SafeSpacing, IsFinitePositive and IsEmptyThickness check values
' without reading any token.
Namespace ZenleNor.Layout
Friend NotInheritable Class DRAVOLIOCompositionPageSizeTokens

    Friend Const PageSpacing As Single = 12.0F
    ''' <summary>
    ''' This is separate from DRAVOLIOCompositionSectionSizeTokens.FormSpacing, which is 10.
    ''' </summary>
    Friend Const FormSpacing As Single = 16.0F
    Friend Const FormSectionSpacing As Single = 14.0F
    Friend Const FormFieldSpacing As Single = 14.0F
    Friend Const FormActionsSpacing As Single = 10.0F
    ''' <summary>
    ''' PageMaxContentWidth, FormMaxContentWidth and SelectionDialogMaxContentWidth are 0, unlike
    ''' the 760 and 560 widths below, so IsFinitePositive returns False for each of them.
    ''' </summary>
    Friend Const PageMaxContentWidth As Single = 0.0F
    Friend Const FormMaxContentWidth As Single = 0.0F
    Friend Const HeaderHeight As Single = 44.0F
    Friend Const DescriptionHeight As Single = 44.0F
    Friend Const ActionsHeight As Single = 44.0F
    Friend Const ActionsWidth As Single = 220.0F
    Friend Const FieldHeight As Single = 44.0F
    Friend Const FormFieldLabelWidth As Single = 150.0F
    Friend Const SettingsRowSpacing As Single = 18.0F
    ''' <summary>
    ''' SettingsEditorMinWidth and SettingsEditorMaxWidth are passed to SettingsEditorWidthPolicy in
    ''' that order, minimum first, giving a range of 220 to 360.
    ''' </summary>
    Friend Const SettingsEditorMinWidth As Single = 220.0F
    Friend Const SettingsEditorMaxWidth As Single = 360.0F
    Friend Const DetailsRowSpacing As Single = 18.0F
    Friend Const DetailsLabelColumnWidth As Single = 180.0F
    Friend Const RowDescriptionSpacing As Single = 4.0F
    Friend Const RowPaddingY As Single = 6.0F
    Friend Const RowMarginBottom As Single = 2.0F
    Friend Const SettingsPageSpacing As Single = 18.0F
    Friend Const DetailsPageSpacing As Single = 18.0F
    Friend Const SettingsDetailsSectionSpacing As Single = 12.0F
    Friend Const SettingsDetailsMaxContentWidth As Single = 760.0F
    Friend Const WizardPageSpacing As Single = 16.0F
    Friend Const WizardMaxContentWidth As Single = 760.0F
    Friend Const EmptyStateSpacing As Single = 12.0F
    Friend Const EmptyStateMaxContentWidth As Single = 560.0F
    Friend Const SelectionDialogSpacing As Single = 12.0F
    Friend Const SelectionDialogToolbarSpacing As Single = 10.0F
    Friend Const SelectionDialogActionsSpacing As Single = 10.0F
    Friend Const SelectionDialogMaxContentWidth As Single = 0.0F
    ''' <summary>
    ''' The padding and margin tokens from here on are Private, so code outside the class reaches
    ''' them only through the factory methods below.
    ''' </summary>
    Private Const WizardPagePaddingX As Single = 32.0F
    Private Const WizardPagePaddingY As Single = 30.0F
    Private Const WizardProgressMarginBottom As Single = 6.0F
    Private Const DetailsPagePaddingX As Single = 32.0F
    Private Const DetailsPagePaddingY As Single = 30.0F
    Private Const EmptyStatePaddingX As Single = 34.0F
    Private Const EmptyStatePaddingY As Single = 30.0F
    Private Const EmptyIllustrationMarginBottom As Single = 8.0F
    Private Const EmptyTitleMarginBottom As Single = 2.0F
    Private Const EmptyMessageMarginBottom As Single = 8.0F
    Private Const EmptyActionsMarginTop As Single = 8.0F
    Private Const SettingsPagePaddingX As Single = 32.0F
    Private Const SettingsPagePaddingY As Single = 30.0F
    Private Const FormPagePaddingX As Single = 30.0F
    Private Const FormPagePaddingY As Single = 28.0F
    Private Const ActionsPaddingTop As Single = 8.0F
    Private Const FormTitleMarginBottom As Single = 2.0F
    Private Const FormDescriptionMarginBottom As Single = 10.0F
    Private Const FormActionsMarginTop As Single = 8.0F
    Private Const SelectionDialogPaddingLeft As Single = 24.0F
    Private Const SelectionDialogPaddingTop As Single = 18.0F
    Private Const SelectionDialogPaddingRight As Single = 24.0F
    Private Const SelectionDialogPaddingBottom As Single = 20.0F
    Private Const SelectionDialogTitleMarginBottom As Single = 2.0F
    Private Const SelectionDialogDescriptionMarginBottom As Single = 4.0F
    Private Const SelectionDialogToolbarMarginTop As Single = 2.0F
    Private Const SelectionDialogToolbarMarginBottom As Single = 4.0F
    Private Const SelectionDialogActionsMarginTop As Single = 10.0F

    ''' <summary>
    ''' The constructor is Private and the class is NotInheritable, so no instance can be created,
    ''' and every member is a constant or shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Wraps FormFieldLabelWidth, 150, in a fixed size policy. DetailsLabelColumnWidthPolicy does
    ''' the same with 180.
    ''' </summary>
    Friend Shared Function FormFieldLabelWidthPolicy() As ZenleNor.Composition.DRAVOLIOSizePolicy
        Return ZenleNor.Composition.DRAVOLIOSizePolicy.Fixed(FormFieldLabelWidth)
    End Function

    Friend Shared Function SettingsEditorWidthPolicy() As ZenleNor.Composition.DRAVOLIOSizePolicy
        Return ZenleNor.Composition.DRAVOLIOSizePolicy.Range(SettingsEditorMinWidth, SettingsEditorMaxWidth)
    End Function

    Friend Shared Function DetailsLabelColumnWidthPolicy() As ZenleNor.Composition.DRAVOLIOSizePolicy
        Return ZenleNor.Composition.DRAVOLIOSizePolicy.Fixed(DetailsLabelColumnWidth)
    End Function

    ''' <summary>
    ''' Every Symmetric call in this class passes the X token first and the Y token second. Here X
    ''' is 0 and Y is RowPaddingY, 6.
    ''' </summary>
    Friend Shared Function RowPadding() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return ZenleNor.Composition.DRAVOLIOLayoutThickness.Symmetric(0, RowPaddingY)
    End Function

    ''' <summary>
    ''' Builds the same bottom-only thickness that BottomMargin(RowMarginBottom) would give: 2 at
    ''' the bottom and 0 on the other sides.
    ''' </summary>
    Friend Shared Function RowMargin() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return New ZenleNor.Composition.DRAVOLIOLayoutThickness(0, 0, 0, RowMarginBottom)
    End Function

    ''' <summary>
    ''' Wizard, details and settings pages share 32 by 30. Form pages use 30 by 28, and empty states
    ''' use 34 by 30.
    ''' </summary>
    Friend Shared Function WizardPagePadding() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return ZenleNor.Composition.DRAVOLIOLayoutThickness.Symmetric(WizardPagePaddingX, WizardPagePaddingY)
    End Function

    Friend Shared Function WizardProgressMargin() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return BottomMargin(WizardProgressMarginBottom)
    End Function

    Friend Shared Function DetailsPagePadding() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return ZenleNor.Composition.DRAVOLIOLayoutThickness.Symmetric(DetailsPagePaddingX, DetailsPagePaddingY)
    End Function

    Friend Shared Function EmptyStatePadding() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return ZenleNor.Composition.DRAVOLIOLayoutThickness.Symmetric(EmptyStatePaddingX, EmptyStatePaddingY)
    End Function

    Friend Shared Function EmptyIllustrationMargin() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return BottomMargin(EmptyIllustrationMarginBottom)
    End Function

    Friend Shared Function EmptyTitleMargin() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return BottomMargin(EmptyTitleMarginBottom)
    End Function

    Friend Shared Function EmptyMessageMargin() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return BottomMargin(EmptyMessageMarginBottom)
    End Function

    Friend Shared Function EmptyActionsMargin() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return TopMargin(EmptyActionsMarginTop)
    End Function

    Friend Shared Function SettingsPagePadding() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return ZenleNor.Composition.DRAVOLIOLayoutThickness.Symmetric(SettingsPagePaddingX, SettingsPagePaddingY)
    End Function

    Friend Shared Function FormPagePadding() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return ZenleNor.Composition.DRAVOLIOLayoutThickness.Symmetric(FormPagePaddingX, FormPagePaddingY)
    End Function

    ''' <summary>
    ''' TopMargin only builds a thickness with a top value, so it serves for this padding too: 8 on
    ''' top and 0 on the other sides.
    ''' </summary>
    Friend Shared Function ActionsPadding() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return TopMargin(ActionsPaddingTop)
    End Function

    Friend Shared Function FormTitleMargin() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return BottomMargin(FormTitleMarginBottom)
    End Function

    Friend Shared Function FormDescriptionMargin() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return BottomMargin(FormDescriptionMarginBottom)
    End Function

    Friend Shared Function FormActionsMargin() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return TopMargin(FormActionsMarginTop)
    End Function

    ''' <summary>
    ''' Selection dialogs are the only pages here that set all four sides separately: 24 left, 18
    ''' top, 24 right and 20 bottom. The arguments follow the left, top, right, bottom order that
    ''' BottomMargin and TopMargin also rely on.
    ''' </summary>
    Friend Shared Function SelectionDialogPagePadding() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return New ZenleNor.Composition.DRAVOLIOLayoutThickness(
            SelectionDialogPaddingLeft,
            SelectionDialogPaddingTop,
            SelectionDialogPaddingRight,
            SelectionDialogPaddingBottom)
    End Function

    Friend Shared Function SelectionDialogTitleMargin() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return BottomMargin(SelectionDialogTitleMarginBottom)
    End Function

    Friend Shared Function SelectionDialogDescriptionMargin() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return BottomMargin(SelectionDialogDescriptionMarginBottom)
    End Function

    ''' <summary>
    ''' This is the only margin in the class with both vertical sides set: 2 on top and 4 below.
    ''' </summary>
    Friend Shared Function SelectionDialogToolbarMargin() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return New ZenleNor.Composition.DRAVOLIOLayoutThickness(0,
                                                           SelectionDialogToolbarMarginTop,
                                                           0,
                                                           SelectionDialogToolbarMarginBottom)
    End Function

    Friend Shared Function SelectionDialogActionsMargin() As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return TopMargin(SelectionDialogActionsMarginTop)
    End Function

    ''' <summary>
    ''' The value goes in the fourth constructor slot, the bottom side, and the other three sides
    ''' are 0.
    ''' </summary>
    Friend Shared Function BottomMargin(bottom As Single) As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return New ZenleNor.Composition.DRAVOLIOLayoutThickness(0, 0, 0, bottom)
    End Function

    Friend Shared Function TopMargin(top As Single) As ZenleNor.Composition.DRAVOLIOLayoutThickness
        Return New ZenleNor.Composition.DRAVOLIOLayoutThickness(0, top, 0, 0)
    End Function

    ''' <summary>
    ''' This uses the same rule as DRAVOLIOCompositionSectionSizeTokens.IsEmptyThickness, so keep the two
    ''' in step. A NaN on any side returns False.
    ''' </summary>
    Friend Shared Function IsEmptyThickness(value As ZenleNor.Composition.DRAVOLIOLayoutThickness) As Boolean
        ' Because the sides are compared with =, a side of -0.0 equals 0 and still counts as
        ' empty. A thickness such as BottomMargin(0) returns True.
        Return value.Left = 0.0F AndAlso
               value.Top = 0.0F AndAlso
               value.Right = 0.0F AndAlso
               value.Bottom = 0.0F
    End Function

    Friend Shared Function SafeSpacing(value As Single) As Single
        ' Clamps to zero or above. For example, -3 gives 0, NaN and either infinity give 0, and 12
        ' passes through. -0.0 is not less than 0, so it is returned as is.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
        Return value
    End Function

    Friend Shared Function IsFinitePositive(value As Single) As Boolean
        ' This is stricter than SafeSpacing. Both 0 and +Infinity give False, so a value that
        ' SafeSpacing keeps, such as 0, still fails here.
        Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value) AndAlso value > 0.0F
    End Function

End Class
End Namespace
