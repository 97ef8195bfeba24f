' Declares shared enums for glyph buttons, buttons, callouts, drawers, alignment, labels, progress
' bars, steppers and toasts. Every enum has explicit values starting at 0, so its first member is
' its default. The one exception is the progress-bar size, whose Default member is 1 rather than
' 0.
Imports System.ComponentModel

Namespace ZenleNor.Controls

  Friend Enum GlyphButtonIntent
    Neutral = 0
    Danger = 1
    Toolbar = 2
  End Enum

  Friend Enum GlyphButtonVisualState
    Normal = 0
    Hover = 1
    Pressed = 2
    Disabled = 3
    Focused = 4
  End Enum

  ''' <summary>
  ''' IconAndText has the same value as Left (0). A Select Case on the value cannot tell them apart,
  ''' and parsing either name gives the same member.
  ''' </summary>
  Public Enum DRAVOLIOButtonIconPlacement
    Left = 0
    Right = 1
    Top = 2
    Bottom = 3
    ''' <summary>The button renderer's name for Left: the icon sits before the text.</summary>
    IconAndText = Left
  End Enum

  Public Enum DRAVOLIOCalloutPlacement
    Auto = 0
    Top = 1
    Bottom = 2
    Left = 3
    Right = 4
  End Enum

  Public Enum DRAVOLIODrawerSide
    Left = 0
    Right = 1
  End Enum

  Public Enum DRAVOLIOFormValidationSummaryInteractionMode
    Passive = 0
    Navigable = 1
  End Enum

  Public Enum DRAVOLIOHorizontalAlignment
    Left = 0
    Center = 1
    Right = 2
  End Enum

  Public Enum DRAVOLIOVerticalAlignment
    Top = 0
    Center = 1
    Bottom = 2
  End Enum

  Public Enum DRAVOLIOLabelTextRole
    Primary = 0
    Secondary = 1
    Muted = 2
    Disabled = 3
    Inverse = 4
    OnBrandPrimary = 5
    OnBrandPrimaryStrong = 6
  End Enum

  Public Enum DRAVOLIOLabelVariant
    Title = 0
    Heading = 1
    Subtitle = 2
    Body = 3
    Caption = 4
    Micro = 5
    Button = 6
    TopBarTitle = 7
    CardTitle = 8
    SectionTitle = 9
  End Enum

  Public Enum DRAVOLIOProgressBarFrameMode
    None = 0
    ContainedField = 1
  End Enum

  Public Enum DRAVOLIOProgressBarLabelPlacement
    None = 0
    Top = 1
    Bottom = 2
    Left = 3
    Right = 4
    InsideCenter = 5
  End Enum

  <EditorBrowsable(EditorBrowsableState.Advanced)>
  Friend Enum DRAVOLIOProgressBarSize
    Compact = 0
    [Default] = 1
    Large = 2
    Jumbo = 3
  End Enum

  Public Enum DRAVOLIOStepperOrientation
    Horizontal = 0
    Vertical = 1
  End Enum

  ''' <summary>
  ''' Current is 1 and Completed is 2 here, while the timeline item enum has Completed at 1 and
  ''' Current at 2.
  ''' </summary>
  Public Enum DRAVOLIOStepperStepState
    Pending = 0
    Current = 1
    Completed = 2
    Disabled = 3
    [Error] = 4
  End Enum

  Friend Enum DRAVOLIOToastHitPart
    None = 0
    Body = 1
    ActionButton = 2
    UndoButton = 3
    CloseButton = 4
  End Enum

  Public Enum DRAVOLIOToastPlacement
    BottomRight = 0
    BottomLeft = 1
    TopRight = 2
    TopLeft = 3
  End Enum

  Public Enum DRAVOLIOToastTone
    Neutral = 0
    Success = 1
    Info = 2
    Warning = 3
    Danger = 4
  End Enum

End Namespace
