Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel

Namespace ZenleNor.Icons
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Enum DRAVOLIOSvgProjectIconKind
        ''' <summary>
        ''' All is 0 and the later members count upward in declared order, so reordering them
        ''' changes their integer values.
        ''' </summary>
        All
        UI
        Files
        Media
        Communication
        Security
        Network
        Devices
        System
        Unsorted
    End Enum
End Namespace
