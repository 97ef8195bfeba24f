Option Strict On
Option Explicit On
Imports System.Windows.Forms
#Region "DRAVOLIOTooltip"
#Region "Design enums"
#End Region
#Region "Component codes"
#End Region
#End Region
