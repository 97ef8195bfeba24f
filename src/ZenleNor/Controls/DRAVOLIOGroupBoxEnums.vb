' Defines group-box appearance settings. BorderStrength starts at Level1 = 1 and has no zero
' member, so a default-initialized value of 0 matches no named level.
Namespace ZenleNor.Controls

  Public Enum DRAVOLIOGroupBoxBorderRecipe
    ListSurface = 0
    AcrylicSurface = 1
  End Enum

  Public Enum DRAVOLIOGroupBoxBorderStrength
    Level1 = 1
    Level2 = 2
    Level3 = 3
    Level4 = 4
    Level5 = 5
    Level6 = 6
  End Enum

  Public Enum DRAVOLIOGroupBoxSurfaceSource
    Acrylic = 0
    Plain = 1
    TransparentFrame = 2
  End Enum

  Public Enum DRAVOLIOGroupBoxTitlePlateStrength
    Soft = 0
    Premium = 1
    Strong = 2
  End Enum

End Namespace
