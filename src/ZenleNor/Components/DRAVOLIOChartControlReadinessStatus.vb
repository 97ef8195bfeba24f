Option Strict On

Namespace ZenleNor.Components

''' <summary>
''' Ready is 4 and MissingControl is 0, so an unassigned status reads MissingControl.
''' </summary>
Friend Enum DRAVOLIOChartControlReadinessStatus
    MissingControl = 0
    MissingFoundation
    MissingRenderer
    MissingArchitectureRegistration
    Ready
    Audited
End Enum

End Namespace
