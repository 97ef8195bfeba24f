' Immutable result of one baseline-versus-current comparison: scenario, outcome, pixel totals,
' largest channel delta, the settings used and a message. The derived properties read only those
' stored values; Passed, RequiresApproval and Invalid each test one outcome value, so at most one
' of them is true.
Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Verification
    Friend NotInheritable Class DRAVOLIORenderDiffResult
        Private _Scenario As DRAVOLIORenderVerificationScenario
        Private _Outcome As DRAVOLIORenderVerificationOutcome
        Private _PixelCount As Integer
        Private _DifferentPixelCount As Integer
        Private _MaxChannelDelta As Integer
        Private _Settings As DRAVOLIORenderDiffSettings
        Private _Message As String

        ''' <summary>
        ''' Values are stored as given without range checks; only a Nothing message is replaced by
        ''' an empty string.
        ''' </summary>
        Friend Sub New(scenario As DRAVOLIORenderVerificationScenario, outcome As DRAVOLIORenderVerificationOutcome, pixelCount As Integer, differentPixelCount As Integer, maxChannelDelta As Integer, settings As DRAVOLIORenderDiffSettings, message As String)
            Me._Scenario = scenario
            Me._Outcome = outcome
            Me._PixelCount = pixelCount
            Me._DifferentPixelCount = differentPixelCount
            Me._MaxChannelDelta = maxChannelDelta
            Me._Settings = settings
            Me._Message = If(message, String.Empty)
        End Sub

        Friend ReadOnly Property Scenario() As DRAVOLIORenderVerificationScenario
            Get
                Return Me._Scenario
            End Get
        End Property

        Friend ReadOnly Property Outcome() As DRAVOLIORenderVerificationOutcome
            Get
                Return Me._Outcome
            End Get
        End Property

        Friend ReadOnly Property PixelCount() As Integer
            Get
                Return Me._PixelCount
            End Get
        End Property

        Friend ReadOnly Property DifferentPixelCount() As Integer
            Get
                Return Me._DifferentPixelCount
            End Get
        End Property

        Friend ReadOnly Property MaxChannelDelta() As Integer
            Get
                Return Me._MaxChannelDelta
            End Get
        End Property

        Friend ReadOnly Property Settings() As DRAVOLIORenderDiffSettings
            Get
                Return Me._Settings
            End Get
        End Property

        Friend ReadOnly Property Message() As String
            Get
                Return Me._Message
            End Get
        End Property

        ''' <summary>
        ''' Fraction of pixels counted as different, e.g. 12 of 1,000 gives 0.012. A PixelCount of
        ''' zero or less gives 1, so missing-bitmap and size-mismatch results, which the comparer
        ''' builds with PixelCount 0, read as fully different.
        ''' </summary>
        Friend ReadOnly Property DifferenceRatio() As Double
            Get
                If Me.PixelCount <= 0 Then
                    Return 1R
                End If

                Return CDbl(Me.DifferentPixelCount) / CDbl(Me.PixelCount)
            End Get
        End Property

        Friend ReadOnly Property Passed() As Boolean
            Get
                Return Me.Outcome = DRAVOLIORenderVerificationOutcome.Passed
            End Get
        End Property

        ''' <summary>
        ''' True only for the BaselineSeeded outcome.
        ''' </summary>
        Friend ReadOnly Property RequiresApproval() As Boolean
            Get
                Return Me.Outcome = DRAVOLIORenderVerificationOutcome.BaselineSeeded
            End Get
        End Property

        Friend ReadOnly Property Invalid() As Boolean
            Get
                Return Me.Outcome = DRAVOLIORenderVerificationOutcome.Invalid
            End Get
        End Property
    End Class
End Namespace
