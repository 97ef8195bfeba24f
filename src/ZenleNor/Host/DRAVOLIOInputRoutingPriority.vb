' Routing order values. FloatRuntime has the lowest number, 100, and Controls the highest, 400.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Host
Friend Enum DRAVOLIOInputRoutingPriority
    FloatRuntime = 100
    TopBar = 200
    Composition = 300
    ApplicationScroll = 350
    Controls = 400
End Enum
End Namespace
