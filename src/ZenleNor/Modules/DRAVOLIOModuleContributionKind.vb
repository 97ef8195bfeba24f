' What a module can contribute, from Page 0 through Tool 4.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Modules
Friend Enum DRAVOLIOModuleContributionKind
    Page = 0
    Command = 1
    SettingsSection = 2
    Theme = 3
    Tool = 4
End Enum
End Namespace
