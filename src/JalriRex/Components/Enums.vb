' Small public enums for button personality, progress-bar state and background palette. Values are
' implicit from zero, so DRAVOLIO, Normal and Default are the defaults.
Option Strict On
Option Explicit On

#Region "Imports"
Imports System.Drawing.Design
#End Region

Namespace JalriRex.Components
#Region "Enums"

    Public Enum ButtonPersonality
        DRAVOLIO
        Tal
    End Enum

    Public Enum DRAVOLIOProgressBarState
        Normal
        Success
        Warning
        Danger
    End Enum

    Public Enum DRAVOLIOBackgroundPalette
        [Default]
        Secondary
    End Enum

#End Region

#Region "Small shared structs"

#End Region
End Namespace
