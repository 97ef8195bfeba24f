' Internal validation states for control architecture. Unknown is 0, so an unset value reads as
' Unknown.
Namespace ZenleNor.Controls

  Friend Enum DRAVOLIOControlArchitectureValidationState
    Unknown = 0
    ContractResolved = 1
    MissingRegistration = 2
    InvalidContract = 3
  End Enum

End Namespace
