' Public icon identifiers in numbered blocks: None is 0 and Computer is 1, and the blocks start at
' 10, 30, 50, 70, 90 and 110. Within a block, each later member counts up by one, so inserting a
' member inside a block renumbers every member after it in that block.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel

Namespace ZenleNor.Icons
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public Enum DRAVOLIOIconKind
        None = 0

        'Navigation
        Computer = 1
        Back = 10
        Forward
        Up
        Home
        Refresh
        Stopaction

        'View
        Search = 30
        Filter
        Sort
        More
        Settings
        GridView
        ListView
        DetailsView

        'File / Folder
        Folder = 50
        File
        Drive
        NewFolder
        OpenFolder
        Save
        SaveAs
        Upload
        Export

        'Edit
        Plus = 70
        Minus
        Edit
        Rename
        Delete
        Copy
        Cut
        Paste
        Check
        Clear
        Undo

        'Media / Transform
        RotateLeft = 90
        RotateRight
        ZoomIn
        ZoomOut
        ResetView
        Expand

        'Status
        Info = 110
        Success
        Warning
        Failure
        Question
        Security

        'Same glyphs under the names the file drop zone uses
        FileUpload = Upload
        DismissCircle = Failure
    End Enum
End Namespace
