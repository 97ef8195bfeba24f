' Fixed placeholder and separator strings plus device-independent width and gap sizes for the date
' range picker; the private constructor prevents instances.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Components
Friend NotInheritable Class DateRangePickerTokens
    Friend Const StartPlaceholder As String = "Start date"
    Friend Const EndPlaceholder As String = "End date"
    Friend Const RangeSeparatorText As String = "→"

    Friend Const EndpointTextDesiredWidthDip As Single = 136.0F
    Friend Const EndpointGapDip As Single = 8.0F
    Friend Const SeparatorSlotWidthDip As Single = 18.0F
    Friend Const ContractMinWidthCapDip As Single = 240.0F

    Private Sub New()
    End Sub

End Class
End Namespace
