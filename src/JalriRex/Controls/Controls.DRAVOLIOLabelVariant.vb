' Text style variants for labels, from Title down to Micro, plus Button and TopBarTitle.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Controls
Public Enum DRAVOLIOLabelVariant
    Title
    Heading
    Subtitle
    Body
    Caption
    Micro
    Button
    TopBarTitle
End Enum
End Namespace
