Option Strict On
Option Explicit On
Namespace JalriRex.Components
#Region "DRAVOLIOButtonInteraction"
#End Region
End Namespace
