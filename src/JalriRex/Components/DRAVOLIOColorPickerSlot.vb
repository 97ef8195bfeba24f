' Two color slots, Primary (0) and Secondary (1), for a color picker.
Option Strict On
Option Explicit On

Imports JalriRex.Graphics

Namespace JalriRex.Components
#Region "DRAVOLIOColorPicker"
    Public Enum DRAVOLIOColorPickerSlot
        Primary
        Secondary
    End Enum


#End Region
End Namespace
