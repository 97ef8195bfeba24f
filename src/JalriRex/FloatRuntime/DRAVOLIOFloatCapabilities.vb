' Combinable bit flags for float capabilities, each a distinct power of two from 1 to 256; None is
' 0.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.FloatRuntime
<Flags>
Friend Enum DRAVOLIOFloatCapabilities
    None = 0
    PointerInput = 1
    KeyboardInput = 2
    TextInput = 4
    ModalBlocking = 8
    OutsideDismiss = 16
    EscapeDismiss = 32
    Queueable = 64
    Replaceable = 128
    OwnsFocus = 256
End Enum
End Namespace
