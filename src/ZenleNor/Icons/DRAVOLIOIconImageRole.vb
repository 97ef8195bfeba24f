Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel

Namespace ZenleNor.Icons
    ''' <summary>
    ''' EditorBrowsable Advanced lets editors hide this enum from default member listings, though
    ''' code can still use it.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public Enum DRAVOLIOIconImageRole
        ''' <summary>
        ''' Without explicit values, Icon is 0 and Thumbnail is 1, so an unset role field reads as
        ''' Icon.
        ''' </summary>
        Icon
        Thumbnail
    End Enum
End Namespace
