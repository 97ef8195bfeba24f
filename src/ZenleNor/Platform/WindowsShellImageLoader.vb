' Turns Windows shell icons and thumbnails into SkiaSharp images for icon requests, and builds the
' cache keys that name those images. Each load call runs its work on a new STA thread and blocks
' until that thread ends. Icon lookup resolves a source in a fixed order: a known file-system
' folder, then a known shell namespace folder, then the request's own path or a default path built
' from its kind. Each source is tried through IShellItemImageFactory or SHGetFileInfo, depending
' on size and on whether the path exists. Native HICON and HBITMAP results are converted to
' SKImage and then freed here, and interop exceptions are passed to the silencer and end as
' Nothing.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports ZenleNor.Icons
Imports SkiaSharp


Namespace ZenleNor.Platform
    ''' <summary>
    ''' Holds no instance state, so calls share nothing but the shell itself, and each call owns the
    ''' native handles it creates.
    ''' </summary>
    Friend NotInheritable Class WindowsShellImageLoader

#Region "P/Invoke"

        ''' <summary>
        ''' Flags for IShellItemImageFactory.GetImage. Both callers add BIGGERSIZEOK, so the shell
        ''' may return a bitmap larger than the requested square instead of failing.
        ''' </summary>
        Private Const SIIGBF_RESIZETOFIT As UInteger = &H0UI
        Private Const SIIGBF_BIGGERSIZEOK As UInteger = &H1UI
        Private Const SIIGBF_ICONONLY As UInteger = &H4UI
        Private Const SIIGBF_THUMBNAILONLY As UInteger = &H8UI

        ''' <summary>
        ''' SHGetFileInfo flags. ICON returns an HICON the caller must destroy, PIDL makes the first
        ''' argument an item ID list instead of a path, and USEFILEATTRIBUTES makes the shell answer
        ''' from the name and attributes without touching the disk.
        ''' </summary>
        Private Const SHGFI_ICON As UInteger = &H100UI
        Private Const SHGFI_SMALLICON As UInteger = &H1UI
        Private Const SHGFI_LARGEICON As UInteger = &H0UI
        Private Const SHGFI_PIDL As UInteger = &H8UI
        Private Const SHGFI_USEFILEATTRIBUTES As UInteger = &H10UI
        Private Const FILE_ATTRIBUTE_NORMAL As UInteger = &H80UI

        ''' <summary>
        ''' Shell parsing names for namespace folders that have no file-system path.
        ''' ResolveKnownShellPath maps request kinds to them, and they are fed to both
        ''' SHCreateItemFromParsingName and SHParseDisplayName.
        ''' </summary>
        Private Const ThisPcShellPath As String = "shell:::{20D04FE0-3AEA-1069-A2D8-08002B30309D}"
        Private Const RecycleBinShellPath As String = "shell:::{645FF040-5081-101B-9F08-00AA002F954E}"
        Private Const ControlPanelShellPath As String = "shell:::{26EE0668-A00A-44D7-9371-BEB064C98683}"
        Private Const NetworkShellPath As String = "shell:::{F02C1A0D-BE21-4350-88B0-7367FC96EF3C}"
        Private Const UserProfileShellPath As String = "shell:::{59031A47-3F72-44A7-89C5-5595FE6B30EE}"

        ''' <summary>
        ''' PreserveSig False turns a failing HRESULT into an exception, which the caller's Try
        ''' catches. The object is requested directly as IShellItemImageFactory through riid.
        ''' </summary>
        <DllImport("shell32.dll", EntryPoint:="SHCreateItemFromParsingName", CharSet:=CharSet.Unicode, PreserveSig:=False)>
        Private Shared Sub SHCreateItemFromParsingName(
            pszPath As String,
            pbc As IntPtr,
            <MarshalAs(UnmanagedType.LPStruct)> riid As Guid,
            <MarshalAs(UnmanagedType.Interface)> ByRef ppv As Object)
        End Sub

        ''' <summary>
        ''' Returns an HRESULT instead of throwing. On success the caller owns ppidl and must free
        ''' it with ILFree.
        ''' </summary>
        <DllImport("shell32.dll", EntryPoint:="SHParseDisplayName", CharSet:=CharSet.Unicode)>
        Private Shared Function SHParseDisplayName(
            pszName As String,
            pbc As IntPtr,
            ByRef ppidl As IntPtr,
            sfgaoIn As UInteger,
            ByRef psfgaoOut As UInteger) As Integer
        End Function

        <DllImport("shell32.dll", EntryPoint:="ILFree")>
        Private Shared Sub ILFree(pidl As IntPtr)
        End Sub

        ''' <summary>
        ''' This overload takes an IntPtr so that a PIDL can be passed together with SHGFI_PIDL;
        ''' SHGetFileInfoFromPath is the string-path form. A zero return means failure for the flags
        ''' used here.
        ''' </summary>
        <DllImport("shell32.dll", EntryPoint:="SHGetFileInfo", CharSet:=CharSet.Unicode)>
        Private Shared Function SHGetFileInfo(
            pszPath As IntPtr,
            dwFileAttributes As UInteger,
            ByRef psfi As SHFILEINFO,
            cbFileInfo As UInteger,
            uFlags As UInteger) As IntPtr
        End Function

        <DllImport("shell32.dll", EntryPoint:="SHGetFileInfoW", CharSet:=CharSet.Unicode)>
        Private Shared Function SHGetFileInfoFromPath(
            pszPath As String,
            dwFileAttributes As UInteger,
            ByRef psfi As SHFILEINFO,
            cbFileInfo As UInteger,
            uFlags As UInteger) As IntPtr
        End Function

        ''' <summary>
        ''' Frees the HBITMAP that GetImage hands back.
        ''' </summary>
        <DllImport("gdi32.dll", EntryPoint:="DeleteObject", SetLastError:=True)>
        Private Shared Function DeleteObject(hObject As IntPtr) As Boolean
        End Function

        ''' <summary>
        ''' Fills NativeBitmapInfo and returns 0 on failure. bmBits is non-zero only for DIB
        ''' sections, and that is the case ConvertHBitmapToSkImage can copy directly.
        ''' </summary>
        <DllImport("gdi32.dll", EntryPoint:="GetObjectW", SetLastError:=True)>
        Private Shared Function GetObjectBitmap(
            hObject As IntPtr,
            cbBuffer As Integer,
            ByRef lpvObject As NativeBitmapInfo) As Integer
        End Function

        ''' <summary>
        ''' Raw byte copy with no bounds checks, so every caller must keep length within both the
        ''' source and destination rows.
        ''' </summary>
        <DllImport("kernel32.dll", EntryPoint:="RtlMoveMemory")>
        Private Shared Sub CopyMemory(
            destination As IntPtr,
            source As IntPtr,
            length As UIntPtr)
        End Sub

        ''' <summary>
        ''' Releases an HICON obtained from SHGetFileInfo; only ConvertHIconToSkImage calls it.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="DestroyIcon", SetLastError:=True)>
        Private Shared Function DestroyIcon(hIcon As IntPtr) As Boolean
        End Function

        ''' <summary>
        ''' Must match the native wide-character layout. The fixed 260- and 80-character buffers
        ''' determine Marshal.SizeOf, which is passed as cbFileInfo.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
        Private Structure SHFILEINFO
            Friend hIcon As IntPtr
            Friend iIcon As Integer
            Friend dwAttributes As UInteger
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
            Friend szDisplayName As String
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)>
            Friend szTypeName As String
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Private Structure SIZE
            Friend cx As Integer
            Friend cy As Integer
        End Structure

        ''' <summary>
        ''' GetImage is the interface's only method after IUnknown, so this single declaration lines
        ''' up with the native vtable. A failing HRESULT surfaces as an exception under default COM
        ''' interop rules.
        ''' </summary>
        <ComImportAttribute()>
        <GuidAttribute("bcc18b79-ba16-442f-80c4-8a59c30c463b")>
        <InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)>
        Private Interface IShellItemImageFactory
            Sub GetImage(
            size As SIZE,
            flags As UInteger,
            ByRef phbm As IntPtr)
        End Interface

#End Region

#Region "Public Entry"

        ''' <summary>
        ''' Private constructor, since every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns Nothing for a null request. Otherwise the whole lookup, including COM creation
        ''' and handle conversion, runs on a dedicated STA thread.
        ''' </summary>
        Friend Shared Function LoadIconImage(request As DRAVOLIOIconRequest) As SKImage
            If request Is Nothing Then Return Nothing
            Return RunOnSta(Function() TryLoadIconImageCore(request))
        End Function

        ''' <summary>
        ''' CanThumbnail runs on the calling thread first, so unsupported extensions or missing
        ''' files never cost a thread start.
        ''' </summary>
        Friend Shared Function LoadThumbnailImage(request As DRAVOLIOIconRequest) As SKImage
            If request Is Nothing Then Return Nothing
            If Not CanThumbnail(request) Then Return Nothing
            Return RunOnSta(Function() TryLoadThumbnailImageCore(request))
        End Function

        ''' <summary>
        ''' Follows the same precedence as TryLoadIconImageCore, so a key names the first source the
        ''' loader would try. Example: Downloads at 32 DIP and scale 1.5 is 48 px, bucketed to 64,
        ''' giving windows-shell-icon|known-fs|downloads|64|&lt;lower-cased folder path&gt;. An
        ''' empty string means no key could be formed.
        ''' </summary>
        Friend Shared Function BuildIconCacheKey(request As DRAVOLIOIconRequest) As String
            If request Is Nothing Then Return String.Empty

            Dim pixelSize = ResolveIconPixelSize(request)

            Dim fileSystemPath = ResolveKnownFileSystemPath(request.Kind)
            If Not String.IsNullOrWhiteSpace(fileSystemPath) Then
                Return "windows-shell-icon|known-fs|" & request.Kind.ToString().ToLowerInvariant() &
               "|" & pixelSize.ToString() & "|" &
               fileSystemPath.Trim().ToLowerInvariant()
            End If

            ' Known shell folders have no path to add, so the kind and size bucket alone identify
            ' them.
            Dim shellStorePath = ResolveKnownShellPath(request.Kind)
            If Not String.IsNullOrWhiteSpace(shellStorePath) Then
                Return "windows-shell-icon|known-shell|" & request.Kind.ToString().ToLowerInvariant() &
               "|" & pixelSize.ToString()
            End If

            Dim shellPath = ResolveShellPath(request)
            If String.IsNullOrWhiteSpace(shellPath) Then Return String.Empty

            Return BuildIconCacheKeyCore(request, shellPath)
        End Function

        ''' <summary>
        ''' The key is built from size, lower-cased path and a version stamp of length and
        ''' last-write ticks, so editing a file yields a new key. Example: a 64 px request for a
        ''' 2048-byte file gives windows-shell-thumbnail|64|&lt;path&gt;|2048|&lt;ticks&gt;.
        ''' </summary>
        Friend Shared Function BuildThumbnailCacheKey(request As DRAVOLIOIconRequest) As String
            If request Is Nothing Then Return String.Empty

            Dim requestPath = If(request.Path, String.Empty).Trim()
            If String.IsNullOrWhiteSpace(requestPath) Then Return String.Empty

            Dim pixelSize = ResolveThumbnailPixelSize(request)
            Dim normalizedPath = requestPath.ToLowerInvariant()
            Dim versionKey = ResolveFileVersionKey(requestPath)

            Return "windows-shell-thumbnail|" & pixelSize.ToString() & "|" & normalizedPath & "|" & versionKey
        End Function

        ''' <summary>
        ''' Applies the same check LoadThumbnailImage uses, which includes a disk existence test on
        ''' every call.
        ''' </summary>
        Friend Shared Function SupportsThumbnail(request As DRAVOLIOIconRequest) As Boolean
            Return CanThumbnail(request)
        End Function

#End Region

#Region "Icon Loading"

        ''' <summary>
        ''' A known file-system folder that fails to load falls through to the later steps. A known
        ''' shell folder returns whatever TryLoadShellPidlIconImage gives, even Nothing. For all
        ''' other kinds the path-based loader runs before the item factory.
        ''' </summary>
        Private Shared Function TryLoadIconImageCore(request As DRAVOLIOIconRequest) As SKImage
            If request Is Nothing Then Return Nothing

            Dim fileSystemPath = ResolveKnownFileSystemPath(request.Kind)
            If Not String.IsNullOrWhiteSpace(fileSystemPath) Then
                Dim known = TryLoadFileSystemPathIconImage(request, fileSystemPath)
                If known IsNot Nothing Then Return known
            End If

            Dim knownShellPath = ResolveKnownShellPath(request.Kind)
            If Not String.IsNullOrWhiteSpace(knownShellPath) Then
                Return TryLoadShellPidlIconImage(request, knownShellPath)
            End If

            Dim shellPath = ResolveShellPath(request)
            If String.IsNullOrWhiteSpace(shellPath) Then Return Nothing

            ' Handles both real paths and default names such as dummy.txt. The factory call below
            ' is the last resort when neither route produced an icon.
            Dim fromPath = TryLoadFileSystemPathIconImage(request, shellPath)
            If fromPath IsNot Nothing Then Return fromPath

            Return TryLoadShellItemFactoryIconImage(request, shellPath)
        End Function

        ''' <summary>
        ''' Paths that do not exist, including dummy names, go to the extension-based lookup.
        ''' Existing items use the item factory for large sizes and SHGetFileInfo otherwise.
        ''' </summary>
        Private Shared Function TryLoadFileSystemPathIconImage(request As DRAVOLIOIconRequest, path As String) As SKImage
            If request Is Nothing Then Return Nothing
            If String.IsNullOrWhiteSpace(path) Then Return Nothing

            If Not File.Exists(path) AndAlso Not Directory.Exists(path) Then
                Return TryLoadFileTypeIconImage(request, path)
            End If

            '!--大尺寸优先ItemFactory
            If ResolveIconPixelSize(request) > 48 Then
                ' Bucketed sizes are 32 for up to 20 raw pixels and 64 or more beyond that, so
                ' this branch runs for any request above 20 raw pixels. If the factory fails,
                ' SHGetFileInfo below is still tried.
                Dim factoryImage = TryLoadShellItemFactoryIconImage(request, path)
                If factoryImage IsNot Nothing Then Return factoryImage
            End If

            Dim shellFileInfo As New SHFILEINFO()
            ' SHGetFileInfo offers only the small or large system icon, so on this route the
            ' output size follows system icon metrics rather than the requested pixel size.
            Dim flags As UInteger = SHGFI_ICON Or ResolveShgfiSizeFlag(request)

            Dim rc = SHGetFileInfoFromPath(
            path,
            0UI,
            shellFileInfo,
            CType(Marshal.SizeOf(GetType(SHFILEINFO)), UInteger),
            flags)

            ' Ownership of the HICON passes to ConvertHIconToSkImage, which destroys it.
            If rc = IntPtr.Zero OrElse shellFileInfo.hIcon = IntPtr.Zero Then Return Nothing
            Return ConvertHIconToSkImage(shellFileInfo.hIcon)
        End Function

        ''' <summary>
        ''' Only File requests get a type icon; other kinds return Nothing. The extension comes from
        ''' the request, then from the path text, then defaults to .txt, and it is normalised to
        ''' start with a dot. For example, Extension "PDF" becomes ".pdf" and the lookup name
        ''' becomes dummy.pdf.
        ''' </summary>
        Private Shared Function TryLoadFileTypeIconImage(request As DRAVOLIOIconRequest, pathOrDummy As String) As SKImage
            If request Is Nothing Then Return Nothing
            If request.Kind <> DRAVOLIOIconObjectKind.File Then Return Nothing

            Dim extension = If(request.Extension, String.Empty).Trim().ToLowerInvariant()
            If String.IsNullOrWhiteSpace(extension) Then extension = ResolveExtensionFromText(pathOrDummy)
            If String.IsNullOrWhiteSpace(extension) Then extension = ".txt"
            If Not extension.StartsWith(".", StringComparison.Ordinal) Then extension = "." & extension

            '!--dummy占位，不读真实文件
            Dim dummyPath = "dummy" & extension

            Dim shellFileInfo As New SHFILEINFO()

            ' 关键：USEFILEATTRIBUTES 让 dummy 不存在也能按扩展名返回类型图标
            Dim flags As UInteger = SHGFI_ICON Or SHGFI_USEFILEATTRIBUTES Or ResolveShgfiSizeFlag(request)

            ' With USEFILEATTRIBUTES and FILE_ATTRIBUTE_NORMAL, the shell answers from the name
            ' alone, so the dummy file need not exist.
            Dim rc = SHGetFileInfoFromPath(
                dummyPath,
                FILE_ATTRIBUTE_NORMAL,
                shellFileInfo,
                CType(Marshal.SizeOf(GetType(SHFILEINFO)), UInteger),
                flags
            )

            If rc = IntPtr.Zero OrElse shellFileInfo.hIcon = IntPtr.Zero Then
                Return Nothing
            End If

            Return ConvertHIconToSkImage(shellFileInfo.hIcon)
        End Function

        ''' <summary>
        ''' Tries the item factory first. If that yields nothing, it parses the name into a PIDL and
        ''' asks SHGetFileInfo for that PIDL's icon. Finally frees the PIDL on every path, including
        ''' the early returns.
        ''' </summary>
        Private Shared Function TryLoadShellPidlIconImage(request As DRAVOLIOIconRequest, shellNamespacePath As String) As SKImage
            If request Is Nothing Then Return Nothing
            If String.IsNullOrWhiteSpace(shellNamespacePath) Then Return Nothing

            Dim factoryImage = TryLoadShellItemFactoryIconImage(request, shellNamespacePath)
            If factoryImage IsNot Nothing Then Return factoryImage

            Dim pidl = IntPtr.Zero
            Dim attrs As UInteger = 0UI

            Try
                ' A non-zero HRESULT or a null PIDL ends the attempt. The sfgaoIn value of zero
                ' requests no attributes.
                Dim hr = SHParseDisplayName(shellNamespacePath, IntPtr.Zero, pidl, 0UI, attrs)
                If hr <> 0 OrElse pidl = IntPtr.Zero Then Return Nothing

                Dim hIcon = GetIconFromShellIdList(pidl, ResolveIconPixelSize(request))
                If hIcon = IntPtr.Zero Then Return Nothing

                Return ConvertHIconToSkImage(hIcon)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
                Return Nothing
            Finally
                If pidl <> IntPtr.Zero Then
                    Try
                        ILFree(pidl)
                    Catch ex As Exception
                        ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
                    End Try
                End If
            End Try
        End Function

        ''' <summary>
        ''' Icon form of the factory route. It uses the bucketed icon size and ICONONLY, so the
        ''' shell returns the item's icon rather than a content thumbnail.
        ''' </summary>
        Private Shared Function TryLoadShellItemFactoryIconImage(request As DRAVOLIOIconRequest, shellNamespacePath As String) As SKImage
            If request Is Nothing Then Return Nothing
            If String.IsNullOrWhiteSpace(shellNamespacePath) Then Return Nothing

            Dim pixelSize = ResolveIconPixelSize(request)
            Return TryLoadShellItemFactoryBitmap(shellNamespacePath, pixelSize, SIIGBF_ICONONLY Or SIIGBF_BIGGERSIZEOK)
        End Function

        ''' <summary>
        ''' Returns an HICON that the caller must pass on for destruction, or zero. Up to 20 px
        ''' selects the small system icon and anything larger the large one.
        ''' </summary>
        Private Shared Function GetIconFromShellIdList(pidl As IntPtr, sizePx As Integer) As IntPtr
            If pidl = IntPtr.Zero Then Return IntPtr.Zero

            Dim flags As UInteger = SHGFI_PIDL Or SHGFI_ICON
            If sizePx <= 20 Then
                flags = flags Or SHGFI_SMALLICON
            Else
                flags = flags Or SHGFI_LARGEICON
            End If

            Dim shellFileInfo As New SHFILEINFO()
            Dim result = SHGetFileInfo(
            pidl,
            0UI,
            shellFileInfo,
            CType(Marshal.SizeOf(GetType(SHFILEINFO)), UInteger),
            flags)

            If result = IntPtr.Zero Then Return IntPtr.Zero
            Return shellFileInfo.hIcon
        End Function

#End Region

#Region "Thumbnail Loading"

        ''' <summary>
        ''' Requires a real file on disk. ResolveThumbnailPixelSize keeps the size between 64 and
        ''' 256, and THUMBNAILONLY stops the shell from substituting an icon when no thumbnail
        ''' exists.
        ''' </summary>
        Private Shared Function TryLoadThumbnailImageCore(request As DRAVOLIOIconRequest) As SKImage
            If request Is Nothing Then Return Nothing
            If String.IsNullOrWhiteSpace(request.Path) Then Return Nothing
            If Not File.Exists(request.Path) Then Return Nothing

            Dim pixelSize = ResolveThumbnailPixelSize(request)
            Return TryLoadShellItemFactoryBitmap(request.Path, pixelSize, SIIGBF_THUMBNAILONLY Or SIIGBF_BIGGERSIZEOK)
        End Function

        ''' <summary>
        ''' Shared by icon and thumbnail loading. It creates the shell item directly as
        ''' IShellItemImageFactory, asks for a square bitmap of the clamped size, and converts it.
        ''' Finally deletes the HBITMAP and fully releases the COM object whether or not conversion
        ''' succeeded.
        ''' </summary>
        Private Shared Function TryLoadShellItemFactoryBitmap(shellNamespacePath As String, pixelSize As Integer, flags As UInteger) As SKImage
            If String.IsNullOrWhiteSpace(shellNamespacePath) Then Return Nothing

            Dim shellItemObject As Object = Nothing
            Dim hBitmap As IntPtr = IntPtr.Zero

            Try
                Dim iid = GetType(IShellItemImageFactory).GUID
                SHCreateItemFromParsingName(shellNamespacePath, IntPtr.Zero, iid, shellItemObject)

                Dim imageFactory = TryCast(shellItemObject, IShellItemImageFactory)
                If imageFactory Is Nothing Then Return Nothing

                ' Clamped to 16–256: a 300 px request asks for 256, and a 10 px request asks for
                ' 16.
                Dim clampedSize = Math.Max(16, Math.Min(256, pixelSize))
                Dim imageSize As New SIZE() With {
                    .cx = clampedSize,
                    .cy = clampedSize
                }

                ' Because of BIGGERSIZEOK the bitmap may be larger than requested, and conversion
                ' keeps the bitmap's own dimensions.
                imageFactory.GetImage(imageSize, flags, hBitmap)
                If hBitmap = IntPtr.Zero Then Return Nothing

                ' Conversion reads the pixels out of the handle before Finally deletes it.
                Return ConvertHBitmapToSkImage(hBitmap)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
                Return Nothing
            Finally
                If hBitmap <> IntPtr.Zero Then
                    Try
                        DeleteObject(hBitmap)
                    Catch ex As Exception
                        ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
                    End Try
                End If

                ' FinalReleaseComObject drops all runtime references at once instead of leaving
                ' release to finalization after this short-lived STA thread has ended.
                If shellItemObject IsNot Nothing AndAlso Marshal.IsComObject(shellItemObject) Then
                    Try
                        Marshal.FinalReleaseComObject(shellItemObject)
                    Catch ex As Exception
                        ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
                    End Try
                End If
            End Try
        End Function

        ''' <summary>
        ''' The extension comes only from request.Extension and must include the leading dot: "JPG"
        ''' is lower-cased to "jpg" and rejected, while ".JPG" passes. The file must also exist at
        ''' the time of the call.
        ''' </summary>
        Private Shared Function CanThumbnail(request As DRAVOLIOIconRequest) As Boolean
            If request Is Nothing Then Return False
            If request.Kind <> DRAVOLIOIconObjectKind.File Then Return False
            If String.IsNullOrWhiteSpace(request.Path) Then Return False
            If Not File.Exists(request.Path) Then Return False

            Dim ext = If(request.Extension, String.Empty).Trim().ToLowerInvariant()

            Select Case ext
                Case ".jpg", ".jpeg", ".png", ".bmp", ".gif", ".webp", ".tif", ".tiff"
                    Return True

                Case ".mp4", ".mov", ".avi", ".mkv", ".wmv"
                    Return True

                Case ".pdf"
                    Return True

                Case Else
                    Return False
            End Select
        End Function

#End Region

#Region "Shell Path Rules"

        ''' <summary>
        ''' Resolves kinds that have real directories. Downloads is built as the profile folder plus
        ''' Downloads, and an empty profile yields an empty string.
        ''' </summary>
        Private Shared Function ResolveKnownFileSystemPath(kind As DRAVOLIOIconObjectKind) As String
            Select Case kind
                Case DRAVOLIOIconObjectKind.Desktop
                    Return Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)

                Case DRAVOLIOIconObjectKind.Documents
                    Return Environment.GetFolderPath(Environment.SpecialFolder.Personal)

                Case DRAVOLIOIconObjectKind.Downloads
                    Dim profile = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
                    If String.IsNullOrWhiteSpace(profile) Then Return String.Empty
                    Return Path.Combine(profile, "Downloads")

                Case Else
                    Return String.Empty
            End Select
        End Function

        ''' <summary>
        ''' Returns empty for any kind that is not one of the namespace-only folders above.
        ''' </summary>
        Private Shared Function ResolveKnownShellPath(kind As DRAVOLIOIconObjectKind) As String
            Select Case kind
                Case DRAVOLIOIconObjectKind.Computer
                    Return ThisPcShellPath

                Case DRAVOLIOIconObjectKind.RecycleBin
                    Return RecycleBinShellPath

                Case DRAVOLIOIconObjectKind.ControlPanel
                    Return ControlPanelShellPath

                Case DRAVOLIOIconObjectKind.Network
                    Return NetworkShellPath

                Case DRAVOLIOIconObjectKind.UserProfile
                    Return UserProfileShellPath

                Case Else
                    Return String.Empty
            End Select
        End Function

        ''' <summary>
        ''' UserProfile yields empty here. A non-blank request.Path always wins; otherwise drives
        ''' default to C:\, folders and special items to the Windows directory, and files to a dummy
        ''' name, so Extension "png" gives dummy.png.
        ''' </summary>
        Private Shared Function ResolveShellPath(request As DRAVOLIOIconRequest) As String
            If request Is Nothing Then Return String.Empty
            If request.Kind = DRAVOLIOIconObjectKind.UserProfile Then Return String.Empty

            If Not String.IsNullOrWhiteSpace(request.Path) Then
                Return request.Path
            End If

            Select Case request.Kind
                Case DRAVOLIOIconObjectKind.Drive
                    Return "C:\"

                Case DRAVOLIOIconObjectKind.Folder, DRAVOLIOIconObjectKind.Special
                    Return Environment.GetFolderPath(Environment.SpecialFolder.Windows)

                Case DRAVOLIOIconObjectKind.File
                    Dim ext = If(request.Extension, String.Empty).Trim().ToLowerInvariant()
                    If Not String.IsNullOrWhiteSpace(ext) Then
                        If Not ext.StartsWith(".", StringComparison.Ordinal) Then ext = "." & ext
                        Return "dummy" & ext
                    End If
                    Return "dummy.txt"

                Case Else
                    Return String.Empty
            End Select
        End Function

#End Region

#Region "Key & Metadata"

        ''' <summary>
        ''' A File request with no path but with an extension is keyed by extension alone, so all
        ''' type icons of one extension and size share an entry, for example
        ''' windows-shell-icon|file|64|extension|.png. Everything else is keyed by the lower-cased
        ''' resolved path.
        ''' </summary>
        Private Shared Function BuildIconCacheKeyCore(request As DRAVOLIOIconRequest, shellPath As String) As String
            If request Is Nothing Then Return String.Empty

            Dim pixelSize = ResolveIconPixelSize(request)
            Dim kind = request.Kind.ToString().ToLowerInvariant()
            Dim keyPath = If(shellPath, String.Empty).Trim().ToLowerInvariant()

            If request.Kind = DRAVOLIOIconObjectKind.File Then
                Dim extension = If(request.Extension, String.Empty).Trim().ToLowerInvariant()
                If String.IsNullOrWhiteSpace(request.Path) AndAlso Not String.IsNullOrWhiteSpace(extension) Then
                    If Not extension.StartsWith(".", StringComparison.Ordinal) Then extension = "." & extension
                    keyPath = "extension|" & extension
                End If
            End If

            Return "windows-shell-icon|" & kind & "|" & pixelSize.ToString() & "|" & keyPath
        End Function

        ''' <summary>
        ''' Returns a stamp that changes with file size or last-write time. The literal values none,
        ''' missing and unknown stand for a blank path, an absent file and an I/O error, so key
        ''' building never throws.
        ''' </summary>
        Private Shared Function ResolveFileVersionKey(path As String) As String
            If String.IsNullOrWhiteSpace(path) Then Return "none"

            Try
                Dim fileInfo As New FileInfo(path)
                If Not fileInfo.Exists Then Return "missing"
                Return fileInfo.Length.ToString() & "|" & fileInfo.LastWriteTimeUtc.Ticks.ToString()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
                Return "unknown"
            End Try
        End Function

        ''' <summary>
        ''' Path.GetExtension keeps the dot, so dummy.PNG yields .png. Any exception returns empty,
        ''' which makes the caller fall back to .txt.
        ''' </summary>
        Private Shared Function ResolveExtensionFromText(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then Return String.Empty
            Try
                Dim ext = Path.GetExtension(value)
                If ext Is Nothing Then Return String.Empty
                Return ext.Trim().ToLowerInvariant()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Maps the bucketed icon size onto SHGetFileInfo's two system sizes.
        ''' </summary>
        Private Shared Function ResolveShgfiSizeFlag(request As DRAVOLIOIconRequest) As UInteger
            Dim pixelSize As Integer = ResolveIconPixelSize(request)
            If pixelSize <= 20 Then Return SHGFI_SMALLICON
            Return SHGFI_LARGEICON
        End Function

        ''' <summary>
        ''' Converts SizeDip times Dpi to device pixels, rounding up, then snaps the result to 32,
        ''' 64, 96, 128 or 256. Zero, negative or non-finite inputs fall back to 32 DIP at scale 1.
        ''' Examples: 16 DIP at 1.0 is 16 px and returns 32; 32 DIP at 1.25 is 40 px and returns 64;
        ''' 48 DIP at 2.0 is 96 px and returns 128.
        ''' </summary>
        Private Shared Function ResolveIconPixelSize(request As DRAVOLIOIconRequest) As Integer
            If request Is Nothing Then Return 32

            Dim dpi = request.Dpi
            If dpi <= 0 OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F

            Dim sizeDip = request.SizeDip
            If sizeDip <= 0 OrElse Single.IsNaN(sizeDip) OrElse Single.IsInfinity(sizeDip) Then sizeDip = 32.0F

            Dim pixels As Integer = CInt(Math.Ceiling(CDbl(sizeDip * dpi)))

            If pixels <= 20 Then Return 32
            If pixels <= 48 Then Return 64
            If pixels <= 72 Then Return 96
            If pixels <= 96 Then Return 128
            Return 256
        End Function

        ''' <summary>
        ''' Uses the same pixel computation as icons but clamps instead of bucketing. After both
        ''' lower bounds the effective range is 64 to 256, so 40 px becomes 64, 150 stays 150, and
        ''' 400 becomes 256.
        ''' </summary>
        Private Shared Function ResolveThumbnailPixelSize(request As DRAVOLIOIconRequest) As Integer
            If request Is Nothing Then Return 64

            Dim dpi = request.Dpi
            If dpi <= 0 OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F

            Dim sizeDip = request.SizeDip
            If sizeDip <= 0 OrElse Single.IsNaN(sizeDip) OrElse Single.IsInfinity(sizeDip) Then sizeDip = 32.0F

            Dim pixels As Integer = CInt(Math.Ceiling(CDbl(sizeDip * dpi)))
            If pixels < 32 Then pixels = 32
            If pixels < 64 Then pixels = 64
            If pixels > 256 Then pixels = 256
            Return pixels
        End Function

#End Region

#Region "Image Conversion"

        ''' <summary>
        ''' Fast path: when GetObject reports a 32-bit DIB section with a pixel pointer, rows are
        ''' copied straight into a BGRA premultiplied SKBitmap. Any other layout, and any exception,
        ''' goes to the GDI+ PNG fallback. A zero width or height returns Nothing without trying the
        ''' fallback.
        ''' </summary>
        Private Shared Function ConvertHBitmapToSkImage(hBitmap As IntPtr) As SKImage
            If hBitmap = IntPtr.Zero Then Return Nothing

            Try
                Dim bitmapInfo As New NativeBitmapInfo()
                Dim bitmapInfoSize As Integer = Marshal.SizeOf(GetType(NativeBitmapInfo))

                Dim result = GetObjectBitmap(hBitmap, bitmapInfoSize, bitmapInfo)
                If result = 0 Then
                    Return ConvertHBitmapToSkImageFallback(hBitmap)
                End If

                If bitmapInfo.bmWidth <= 0 OrElse bitmapInfo.bmHeight = 0 Then Return Nothing
                If bitmapInfo.bmBits = IntPtr.Zero Then Return ConvertHBitmapToSkImageFallback(hBitmap)
                If bitmapInfo.bmBitsPixel <> 32 Then Return ConvertHBitmapToSkImageFallback(hBitmap)

                Dim width = bitmapInfo.bmWidth
                Dim height = Math.Abs(bitmapInfo.bmHeight)
                Dim sourceRowBytes = Math.Abs(bitmapInfo.bmWidthBytes)

                If sourceRowBytes <= 0 Then Return Nothing

                ' A positive GDI height means rows are stored bottom-up, so output row y reads
                ' source row height-1-y; with a height of 4, output row 0 reads source row 3.
                Dim isBottomUp = bitmapInfo.bmHeight > 0
                Dim imageInfo As New SKImageInfo(width, height, SKColorType.Bgra8888, SKAlphaType.Premul)

                Using bitmap As New SKBitmap(imageInfo)
                    Dim bitmapPixels = bitmap.GetPixels()
                    If bitmapPixels = IntPtr.Zero Then Return Nothing

                    Dim destinationRowBytes = imageInfo.RowBytes
                    ' Copies only the shorter of the two strides, so neither buffer is overrun
                    ' when GDI row padding differs from Skia's row size.
                    Dim copyRowBytes = Math.Min(sourceRowBytes, destinationRowBytes)

                    For y = 0 To height - 1
                        Dim sourceY = If(isBottomUp, height - 1 - y, y)
                        Dim sourceRow = IntPtr.Add(bitmapInfo.bmBits, sourceY * sourceRowBytes)
                        Dim destinationRow = IntPtr.Add(bitmapPixels, y * destinationRowBytes)
                        CopyMemory(destinationRow, sourceRow, CType(copyRowBytes, UIntPtr))
                    Next

                    Return SKImage.FromBitmap(bitmap)
                End Using

            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
                Return ConvertHBitmapToSkImageFallback(hBitmap)
            End Try
        End Function

        ''' <summary>
        ''' Slower route: GDI+ builds a managed Bitmap from the HBITMAP, encodes it to PNG in
        ''' memory, and Skia decodes the PNG. This method does not delete hBitmap; the caller keeps
        ''' ownership of it.
        ''' </summary>
        Private Shared Function ConvertHBitmapToSkImageFallback(hBitmap As IntPtr) As SKImage
            If hBitmap = IntPtr.Zero Then Return Nothing

            Try
                Using bitmap As System.Drawing.Bitmap = System.Drawing.Image.FromHbitmap(hBitmap)
                    Using stream As New MemoryStream()
                        bitmap.Save(stream, System.Drawing.Imaging.ImageFormat.Png)
                        ' Rewinds after Save; without this, SKData.Create would start reading at
                        ' the end of the stream and get no bytes.
                        stream.Position = 0

                        Using skData As SKData = SKData.Create(stream)
                            If skData Is Nothing Then Return Nothing
                            Return SKImage.FromEncodedData(skData)
                        End Using
                    End Using
                End Using

            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Takes ownership of hIcon. Finally destroys it whether or not conversion succeeds, so
        ''' callers must neither reuse nor destroy it afterwards. The icon reaches Skia through GDI+
        ''' ToBitmap and a PNG round trip.
        ''' </summary>
        Private Shared Function ConvertHIconToSkImage(hIcon As IntPtr) As SKImage
            If hIcon = IntPtr.Zero Then Return Nothing

            Try
                Using shellIcon = Icon.FromHandle(hIcon)
                    Using bitmap = shellIcon.ToBitmap()
                        Using stream As New MemoryStream()
                            bitmap.Save(stream, ImageFormat.Png)
                            stream.Position = 0

                            Using skData As SKData = SKData.Create(stream)
                                If skData Is Nothing Then Return Nothing
                                Return SKImage.FromEncodedData(skData)
                            End Using
                        End Using
                    End Using
                End Using

            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
                Return Nothing
            Finally
                Try
                    DestroyIcon(hIcon)
                Catch ex As Exception
                    ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
                End Try
            End Try
        End Function

        ''' <summary>
        ''' Matches the GDI BITMAP layout filled by GetObjectW. Declaring bmBits as IntPtr keeps the
        ''' size right in both 32- and 64-bit processes, and that size is passed as cbBuffer.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Private Structure NativeBitmapInfo
            Friend bmType As Integer
            Friend bmWidth As Integer
            Friend bmHeight As Integer
            Friend bmWidthBytes As Integer
            Friend bmPlanes As UInt16
            Friend bmBitsPixel As UInt16
            Friend bmBits As IntPtr
        End Structure

#End Region

#Region "STA Threading"

        ''' <summary>
        ''' Starts a new background STA thread for each call and blocks the caller until it ends,
        ''' because the shell COM objects used here run in a single-threaded apartment. The result
        ''' comes back through the captured variable, which Join makes visible to the caller.
        ''' Exceptions inside load become Nothing, and as a background thread it does not keep the
        ''' process alive at exit.
        ''' </summary>
        Private Shared Function RunOnSta(load As Func(Of SKImage)) As SKImage
            If load Is Nothing Then Return Nothing

            Dim result As SKImage = Nothing

            Dim staThread As New Thread(Sub()
                                            Try
                                                result = load()
                                            Catch ex As Exception
                                                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
                                                result = Nothing
                                            End Try
                                        End Sub)

            staThread.IsBackground = True
            ' The apartment state must be set before Start; setting it after the thread has
            ' started throws.
            staThread.SetApartmentState(ApartmentState.STA)
            staThread.Start()
            staThread.Join()

            Return result
        End Function

#End Region

    End Class
End Namespace
