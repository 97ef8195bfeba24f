' Performance consumer categories, from Generic 0 through ThemeSystem 23 without gaps. Because
' None and Unknown equal Generic, a Select Case arm for Generic also catches them, and ToString of
' 0 cannot say which of the three names was meant.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Performance
Friend Enum DRAVOLIOPerformanceConsumerKind
    Generic = 0
    Control = 1
    ScrollAdapter = 2
    ScrollRepeatClock = 3
    ComboBox = 4
    DropDownMenu = 5
    DropDownList = 6
    ContextMenu = 7
    ListBox = 8
    ListView = 9
    TreeView = 10
    TileBox = 11
    DataGrid = 12
    DataView = 13
    TextInput = 14
    TopBar = 15
    FloatRuntime = 16
    OverlayContent = 17
    FilePicker = 18
    FileExplorer = 19
    IconResolver = 20
    MotionConsumer = 21
    VirtualizationConsumer = 22
    ThemeSystem = 23
    ''' <summary>
    ''' None and Unknown name the unset kind, the same value as Generic.
    ''' </summary>
    None = Generic
    Unknown = Generic
End Enum
End Namespace
