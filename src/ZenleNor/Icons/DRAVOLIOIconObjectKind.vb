Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel

Namespace ZenleNor.Icons
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public Enum DRAVOLIOIconObjectKind
        ''' <summary>
        ''' Unknown is 0, so a default or uninitialized kind reads as Unknown.
        ''' </summary>
        Unknown = 0
        File = 1
        Folder = 2
        Drive = 3
        ''' <summary>
        ''' Values 5 through 9 are unassigned. Casting such an integer still succeeds but yields a
        ''' kind that no member names.
        ''' </summary>
        Special = 4
        Computer = 10
        RecycleBin = 11
        ControlPanel = 12
        Network = 13
        UserProfile = 14
        Desktop = 15
        Documents = 16
        Downloads = 17
        KnownFolder = 18
        PicturesFolder = 19
        VideosFolder = 20
        MusicFolder = 21
        MyPhoneLocation = 22
        Location = 23
        LocationWithPath = 24
    End Enum
End Namespace
