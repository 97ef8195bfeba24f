Option Strict On
Option Explicit On

Namespace ZenleNor.Values
    ''' <summary>
    ''' A NotInheritable Const holder for stepper and wizard sizes, default strings and state
    ''' alphas.
    ''' </summary>
    Friend NotInheritable Class StepperTokens
        Friend Const StepperMinWidthDip As Single = 220
        ''' <summary>
        ''' Circle 26, text gap 8, label 20 and description 17 add to 71 dip, which is 15 under this
        ''' height.
        ''' </summary>
        Friend Const StepperHorizontalHeightDip As Single = 86
        Friend Const StepperVerticalMinHeightDip As Single = 180
        ''' <summary>
        ''' Three 58-dip steps take 174, which fits within StepperVerticalMinHeightDip 180.
        ''' </summary>
        Friend Const StepperVerticalStepHeightDip As Single = 58
        ''' <summary>
        ''' The connector stroke of 2 is small next to the 26-dip circle.
        ''' </summary>
        Friend Const StepCircleDiameterDip As Single = 26
        Friend Const StepConnectorStrokeDip As Single = 2
        Friend Const StepGapDip As Single = 18
        Friend Const StepTextGapDip As Single = 8
        Friend Const StepLabelHeightDip As Single = 20
        Friend Const StepDescriptionHeightDip As Single = 17
        Friend Const StepTextMaxWidthDip As Single = 150

        ''' <summary>
        ''' The default of 560 by 420 exceeds this 320 by 260 minimum by 240 and 160.
        ''' </summary>
        Friend Const WizardMinWidthDip As Single = 320
        Friend Const WizardMinHeightDip As Single = 260
        Friend Const WizardDefaultWidthDip As Single = 560
        Friend Const WizardDefaultHeightDip As Single = 420
        ''' <summary>
        ''' Padding takes 36 dip across and 34 down, leaving 524 by 386 at the default size.
        ''' </summary>
        Friend Const WizardPaddingLeftDip As Single = 18
        Friend Const WizardPaddingTopDip As Single = 16
        Friend Const WizardPaddingRightDip As Single = 18
        Friend Const WizardPaddingBottomDip As Single = 18
        ''' <summary>
        ''' The 96-dip slot is 10 dip taller than StepperHorizontalHeightDip 86.
        ''' </summary>
        Friend Const WizardStepperSlotHeightDip As Single = 96
        ''' <summary>
        ''' Width 200 plus WizardContentGapDip 16 takes 216, leaving 308 of the 524-dip padded
        ''' default width.
        ''' </summary>
        Friend Const WizardVerticalStepperWidthDip As Single = 200
        Friend Const WizardContentGapDip As Single = 16

        Friend Const DefaultStepTitle As String = "Step"
        Friend Const DefaultStepDescription As String = ""
        ''' <summary>
        ''' Completed and error share 235. Current is highest at 245, with pending 120 and disabled
        ''' 70 below.
        ''' </summary>
        Friend Const CompletedAlpha As Byte = 235
        Friend Const CurrentAlpha As Byte = 245
        Friend Const PendingAlpha As Byte = 120
        Friend Const DisabledAlpha As Byte = 70
        Friend Const ErrorAlpha As Byte = 235
        ''' <summary>
        ''' The surface alpha of 34 is well below ConnectorAlpha 92.
        ''' </summary>
        Friend Const SurfaceAlpha As Byte = 34
        Friend Const ConnectorAlpha As Byte = 92

        ''' <summary>
        ''' The private constructor means that no instance can be created.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class
End Namespace
