' Header layouts for a panel shell, from None up to icon, title and subtitle.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Rendering
Friend Enum DRAVOLIOPanelShellHeaderLayout
    None
    TitleOnly
    IconTitle
    TitleSubtitle
    IconTitleSubtitle
End Enum
End Namespace
