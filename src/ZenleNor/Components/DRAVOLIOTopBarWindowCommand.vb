' Public window commands sent from the top bar. The members are numbered 0 to 3 implicitly, with
' None first.
Namespace ZenleNor.Components

  Public Enum DRAVOLIOTopBarWindowCommand
    None

    Minimize

    ToggleMaximizeRestore

    CloseWindow
  End Enum

End Namespace
