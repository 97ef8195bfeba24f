' Models one node of an explorer tree, a file or a folder, with its paths, metadata and
' parent/child links. Setting Kind or LocationKind also rewrites related flags, so the order of
' assignments decides the final state; an object initializer runs after the constructor, in the
' order written. AddChild, RemoveChild and ClearChildren are the only members that change parent
' links, which keeps each child's Parent in step with the list holding it. EffectivePath and
' BuildCanonicalPath both prefer the full path and fall back to the parsing path.
Option Strict On
Option Explicit On
Option Infer On

Imports System
Imports System.Collections.Generic

Namespace ZenleNor.Components

    Public NotInheritable Class DRAVOLIOFileExplorerItem
        ''' <summary>
        ''' Every item in this list has _parent pointing back to this item; AddChild, RemoveChild
        ''' and ClearChildren keep the two sides matched.
        ''' </summary>
        Private ReadOnly _children As New List(Of DRAVOLIOFileExplorerItem)()

        Private _parent As DRAVOLIOFileExplorerItem = Nothing
        Private _displayName As String = String.Empty
        Private _fullPath As String = String.Empty
        Private _parsingPath As String = String.Empty
        Private _kind As DRAVOLIOFileExplorerItemKind = DRAVOLIOFileExplorerItemKind.FileItem
        Private _locationKind As DRAVOLIOFileExplorerLocationKind = DRAVOLIOFileExplorerLocationKind.Unknown
        Private _tag As Object = Nothing
        Private _isVirtual As Boolean = False
        Private _canHaveChildren As Boolean = False
        ''' <summary>
        ''' The constructor and both kind setters mark files as loaded, while folders start
        ''' unloaded.
        ''' </summary>
        Private _childrenLoaded As Boolean = False

        Public Property IconKind As Icons.DRAVOLIOIconObjectKind = Icons.DRAVOLIOIconObjectKind.Unknown

        Private _sizeBytes As Long? = Nothing
        Private _lastWriteTime As DateTime? = Nothing
        Private _extension As String = String.Empty

        ''' <summary>
        ''' This form leaves a FileItem kind with an Unknown location, empty strings, and both
        ''' CanHaveChildren and ChildrenLoaded False.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal name As String, ByVal kind As DRAVOLIOFileExplorerItemKind)
            _displayName = If(name, String.Empty)
            _kind = kind

            ' Folders start unloaded so their children can be filled in later; files count as
            ' loaded, with nothing to load.
            If kind = DRAVOLIOFileExplorerItemKind.Folder Then
                _locationKind = DRAVOLIOFileExplorerLocationKind.Folder
                _canHaveChildren = True
                _childrenLoaded = False
            Else
                _locationKind = DRAVOLIOFileExplorerLocationKind.FileItem
                _canHaveChildren = False
                _childrenLoaded = True
            End If
        End Sub

        ''' <summary>
        ''' Name and DisplayName read and write the same field, so setting either changes both;
        ''' Nothing becomes an empty string.
        ''' </summary>
        Public Property Name As String
            Get
                Return _displayName
            End Get
            Set(ByVal value As String)
                _displayName = If(value, String.Empty)
            End Set
        End Property

        Public Property DisplayName As String
            Get
                Return _displayName
            End Get
            Set(ByVal value As String)
                _displayName = If(value, String.Empty)
            End Set
        End Property

        Public Property FullPath As String
            Get
                Return _fullPath
            End Get
            Set(ByVal value As String)
                ' Trimmed and slash-normalized, so " C:/Users/a " is stored as "C:\Users\a".
                _fullPath = NormalizePath(value)
            End Set
        End Property

        Public Property ParsingPath As String
            Get
                Return _parsingPath
            End Get
            Set(ByVal value As String)
                ' Only trimmed; unlike FullPath, forward slashes stay as given.
                _parsingPath = If(value IsNot Nothing, value.Trim(), String.Empty)
            End Set
        End Property

        Public Property Kind As DRAVOLIOFileExplorerItemKind
            Get
                Return _kind
            End Get
            Set(ByVal value As DRAVOLIOFileExplorerItemKind)
                _kind = value

                ' A folder keeps a more specific location such as DriveRoot or SpecialFolder and
                ' only upgrades Unknown or FileItem, leaving ChildrenLoaded as it was. Any other
                ' kind forces a plain file location that is marked loaded.
                If _kind = DRAVOLIOFileExplorerItemKind.Folder Then
                    If _locationKind = DRAVOLIOFileExplorerLocationKind.Unknown OrElse
                   _locationKind = DRAVOLIOFileExplorerLocationKind.FileItem Then
                        _locationKind = DRAVOLIOFileExplorerLocationKind.Folder
                    End If

                    _canHaveChildren = True
                Else
                    _locationKind = DRAVOLIOFileExplorerLocationKind.FileItem
                    _canHaveChildren = False
                    _childrenLoaded = True
                End If
            End Set
        End Property

        Public Property LocationKind As DRAVOLIOFileExplorerLocationKind
            Get
                Return _locationKind
            End Get
            Set(ByVal value As DRAVOLIOFileExplorerLocationKind)
                _locationKind = value

                ' Each known location also fixes Kind and CanHaveChildren. For example, setting
                ' DriveRoot on a file turns it into a folder that can have children and clears
                ' IsVirtual. Unknown changes nothing else, and only FileItem touches
                ' ChildrenLoaded.
                Select Case _locationKind
                    Case DRAVOLIOFileExplorerLocationKind.VirtualRoot
                        _isVirtual = True
                        _kind = DRAVOLIOFileExplorerItemKind.Folder
                        _canHaveChildren = True

                    Case DRAVOLIOFileExplorerLocationKind.DriveRoot,
                     DRAVOLIOFileExplorerLocationKind.SpecialFolder,
                     DRAVOLIOFileExplorerLocationKind.Folder
                        _isVirtual = False
                        _kind = DRAVOLIOFileExplorerItemKind.Folder
                        _canHaveChildren = True

                    Case DRAVOLIOFileExplorerLocationKind.FileItem
                        _isVirtual = False
                        _kind = DRAVOLIOFileExplorerItemKind.FileItem
                        _canHaveChildren = False
                        _childrenLoaded = True
                End Select
            End Set
        End Property

        Public Property Tag As Object
            Get
                Return _tag
            End Get
            Set(ByVal value As Object)
                _tag = value
            End Set
        End Property

        ''' <summary>
        ''' There is a plain setter here, but the LocationKind setter overwrites this flag for every
        ''' location except Unknown.
        ''' </summary>
        Public Property IsVirtual As Boolean
            Get
                Return _isVirtual
            End Get
            Set(ByVal value As Boolean)
                _isVirtual = value
            End Set
        End Property

        ''' <summary>
        ''' No checks are made here; a later Kind or LocationKind assignment may overwrite the flag,
        ''' and AddChild ignores it, looking only at IsFile.
        ''' </summary>
        Public Property CanHaveChildren As Boolean
            Get
                Return _canHaveChildren
            End Get
            Set(ByVal value As Boolean)
                _canHaveChildren = value
            End Set
        End Property

        Public Property ChildrenLoaded As Boolean
            Get
                Return _childrenLoaded
            End Get
            Set(ByVal value As Boolean)
                _childrenLoaded = value
            End Set
        End Property

        Public Property SizeBytes As Long?
            Get
                Return _sizeBytes
            End Get
            Set(ByVal value As Long?)
                _sizeBytes = value
            End Set
        End Property

        Public Property LastWriteTime As DateTime?
            Get
                Return _lastWriteTime
            End Get
            Set(ByVal value As DateTime?)
                _lastWriteTime = value
            End Set
        End Property

        Public Property FileExtension As String
            Get
                Return _extension
            End Get
            Set(ByVal value As String)
                _extension = If(value, String.Empty).Trim()
            End Set
        End Property

        ''' <summary>
        ''' Changes only through AddChild, RemoveChild or ClearChildren on another item.
        ''' </summary>
        Public ReadOnly Property Parent As DRAVOLIOFileExplorerItem
            Get
                Return _parent
            End Get
        End Property

        ''' <summary>
        ''' Returns the live internal list behind a read-only interface, so it reflects later adds
        ''' and removes.
        ''' </summary>
        Public ReadOnly Property Children As IReadOnlyList(Of DRAVOLIOFileExplorerItem)
            Get
                Return _children
            End Get
        End Property

        Public ReadOnly Property IsFolder As Boolean
            Get
                Return _kind = DRAVOLIOFileExplorerItemKind.Folder
            End Get
        End Property

        Public ReadOnly Property IsFile As Boolean
            Get
                Return _kind = DRAVOLIOFileExplorerItemKind.FileItem
            End Get
        End Property

        ''' <summary>
        ''' True for any detached item, not only the top of a tree.
        ''' </summary>
        Public ReadOnly Property IsRoot As Boolean
            Get
                Return _parent Is Nothing
            End Get
        End Property

        ''' <summary>
        ''' Counts only children actually attached. It ignores CanHaveChildren and ChildrenLoaded,
        ''' so an unloaded folder reports False.
        ''' </summary>
        Public ReadOnly Property HasChildren As Boolean
            Get
                Return _children IsNot Nothing AndAlso _children.Count > 0
            End Get
        End Property

        Public ReadOnly Property HasPhysicalPath As Boolean
            Get
                ' The FullPath setter already trims, so in practice this is an emptiness check.
                Return Not String.IsNullOrWhiteSpace(_fullPath)
            End Get
        End Property

        ''' <summary>
        ''' Uses the same order as BuildCanonicalPath: the full path, then the parsing path, else an
        ''' empty string.
        ''' </summary>
        Public ReadOnly Property EffectivePath As String
            Get
                If Not String.IsNullOrWhiteSpace(_fullPath) Then
                    Return _fullPath
                End If

                If Not String.IsNullOrWhiteSpace(_parsingPath) Then
                    Return _parsingPath
                End If

                Return String.Empty
            End Get
        End Property

        Public Function AddFolder(ByVal name As String) As DRAVOLIOFileExplorerItem
            ' The initializer runs after the constructor, so the final values are LocationKind
            ' Folder, CanHaveChildren True and ChildrenLoaded False, the same values the
            ' constructor already gave.
            Dim child As New DRAVOLIOFileExplorerItem(name, DRAVOLIOFileExplorerItemKind.Folder) With {
            .LocationKind = DRAVOLIOFileExplorerLocationKind.Folder,
            .CanHaveChildren = True,
            .ChildrenLoaded = False
        }

            AddChild(child)
            Return child
        End Function

        Public Function AddFile(ByVal name As String) As DRAVOLIOFileExplorerItem
            Dim child As New DRAVOLIOFileExplorerItem(name, DRAVOLIOFileExplorerItemKind.FileItem) With {
            .LocationKind = DRAVOLIOFileExplorerLocationKind.FileItem,
            .CanHaveChildren = False,
            .ChildrenLoaded = True
        }

            AddChild(child)
            Return child
        End Function

        Public Sub AddChild(ByVal item As DRAVOLIOFileExplorerItem)
            ' Returns without adding anything when the item is Nothing, is this item itself, or
            ' this item is a file.
            If item Is Nothing Then Exit Sub
            If ReferenceEquals(item, Me) Then Exit Sub
            If IsFile Then Exit Sub

            ' Detaches the item from its old parent first, so it sits in only one list. Re-adding
            ' an existing child removes it and then appends it at the end.
            If item._parent IsNot Nothing Then
                item._parent.RemoveChild(item)
            End If

            item._parent = Me
            _children.Add(item)
        End Sub

        Public Function RemoveChild(ByVal item As DRAVOLIOFileExplorerItem) As Boolean
            If item Is Nothing Then Return False

            ' List.Remove compares with Equals, which this class does not override, so it matches
            ' by reference and removes the first occurrence; the parent link is cleared only on
            ' success.
            Dim removed As Boolean = _children.Remove(item)

            If removed Then
                item._parent = Nothing
            End If

            Return removed
        End Function

        Public Sub ClearChildren()
            ' Parent links are cleared before the list empties, so every detached child then
            ' reports IsRoot.
            For Each child In _children
                child._parent = Nothing
            Next

            _children.Clear()
        End Sub

        ''' <summary>
        ''' Returns exactly what EffectivePath returns.
        ''' </summary>
        Public Function BuildCanonicalPath() As String
            If Not String.IsNullOrWhiteSpace(_fullPath) Then
                Return _fullPath
            End If

            If Not String.IsNullOrWhiteSpace(_parsingPath) Then
                Return _parsingPath
            End If

            Return String.Empty
        End Function

        Public Overrides Function ToString() As String
            ' Falls back through the display name, the full path and the parsing path, and finally
            ' to the type name from Object.ToString.
            If Not String.IsNullOrWhiteSpace(_displayName) Then
                Return _displayName
            End If

            If Not String.IsNullOrWhiteSpace(_fullPath) Then
                Return _fullPath
            End If

            If Not String.IsNullOrWhiteSpace(_parsingPath) Then
                Return _parsingPath
            End If

            Return MyBase.ToString()
        End Function

        Private Shared Function NormalizePath(ByVal value As String) As String
            ' Nothing, or text that is blank after trimming, gives an empty string; otherwise
            ' forward slashes become backslashes.
            Dim safe = If(value, String.Empty).Trim()

            If safe.Length <= 0 Then
                Return String.Empty
            End If

            Return safe.Replace("/"c, "\"c)
        End Function
    End Class

    ''' <summary>
    ''' Carries the activated item. The constructor is Friend, so only this assembly creates
    ''' instances, while any code can read Item.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOFileExplorerItemActivatedEventArgs
        Inherits EventArgs

        Friend Sub New(ByVal item As DRAVOLIOFileExplorerItem)
            Me.Item = item
        End Sub

        Public ReadOnly Property Item As DRAVOLIOFileExplorerItem
    End Class
End Namespace
