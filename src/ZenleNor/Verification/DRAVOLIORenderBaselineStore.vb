' Maps each verification scenario to PNG files in three subfolders of one root ("baselines",
' "current", "diff"), and writes, copies, loads and hashes those files. The scenario Id, made
' file-safe, gives the same file name in every folder, so a baseline, its current render and its
' difference image line up by name. Bitmaps are encoded to PNG once, written, and hashed from
' those same encoded bytes, so a recorded hash describes exactly the bytes put on disk.
' EnsureDirectories is not needed before saving, because every write path creates its own folder.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.Security.Cryptography
Imports SkiaSharp

Namespace ZenleNor.Verification
    Friend NotInheritable Class DRAVOLIORenderBaselineStore
        ''' <summary>
        ''' Absolute root fixed at construction; every folder and file path below is derived from it
        ''' on each call.
        ''' </summary>
        Private _RootDirectory As String

        Friend Sub New(rootDirectory As String)
            If String.IsNullOrWhiteSpace(rootDirectory) Then
                Throw New ArgumentException(
                    "A render verification root directory is required.",
                    NameOf(rootDirectory))
            End If

            ' Resolving a relative root here ties it to the working directory at construction
            ' time, so a later change of the process working directory does not move the store.
            Me._RootDirectory = Path.GetFullPath(rootDirectory)
        End Sub

        Friend ReadOnly Property RootDirectory() As String
            Get
                Return Me._RootDirectory
            End Get
        End Property

        Friend ReadOnly Property BaselineDirectory() As String
            Get
                Return Path.Combine(Me.RootDirectory, "baselines")
            End Get
        End Property

        Friend ReadOnly Property CurrentDirectory() As String
            Get
                Return Path.Combine(Me.RootDirectory, "current")
            End Get
        End Property

        Friend ReadOnly Property DifferenceDirectory() As String
            Get
                Return Path.Combine(Me.RootDirectory, "diff")
            End Get
        End Property

        ''' <summary>
        ''' Directory.CreateDirectory does nothing for a folder that already exists, so repeated
        ''' calls are harmless.
        ''' </summary>
        Friend Sub EnsureDirectories()
            Directory.CreateDirectory(Me.BaselineDirectory)
            Directory.CreateDirectory(Me.CurrentDirectory)
            Directory.CreateDirectory(Me.DifferenceDirectory)
        End Sub

        ''' <summary>
        ''' The three path getters differ only in folder; BuildFileName throws ArgumentNullException
        ''' when scenario is Nothing, so every getter does too.
        ''' </summary>
        Friend Function GetBaselinePath(scenario As DRAVOLIORenderVerificationScenario) As String
            Return Path.Combine(Me.BaselineDirectory, Me.BuildFileName(scenario))
        End Function

        Friend Function GetCurrentPath(scenario As DRAVOLIORenderVerificationScenario) As String
            Return Path.Combine(Me.CurrentDirectory, Me.BuildFileName(scenario))
        End Function

        Friend Function GetDifferencePath(scenario As DRAVOLIORenderVerificationScenario) As String
            Return Path.Combine(Me.DifferenceDirectory, Me.BuildFileName(scenario))
        End Function

        Friend Function BaselineExists(scenario As DRAVOLIORenderVerificationScenario) As Boolean
            Return File.Exists(Me.GetBaselinePath(scenario))
        End Function

        ''' <summary>
        ''' Returns Nothing both when the file is absent and when SKBitmap.Decode cannot read it; a
        ''' returned bitmap is new and the caller must dispose it.
        ''' </summary>
        Friend Function LoadBaseline(scenario As DRAVOLIORenderVerificationScenario) As SKBitmap
            Dim baselinePath As String = Me.GetBaselinePath(scenario)

            If Not File.Exists(baselinePath) Then
                Return Nothing
            End If

            Return SKBitmap.Decode(baselinePath)
        End Function

        Friend Function SaveBaseline(scenario As DRAVOLIORenderVerificationScenario,
                                     bitmap As SKBitmap) As DRAVOLIORenderSnapshotResult
            Return DRAVOLIORenderBaselineStore.SaveBitmap(Me.GetBaselinePath(scenario),
                                                     scenario,
                                                     bitmap)
        End Function

        ''' <summary>
        ''' Promotes a current snapshot to baseline by copying the file bytes rather than
        ''' re-encoding, so the baseline is byte-identical to the current file and the result can
        ''' reuse the current width, height and hash; any earlier baseline is overwritten.
        ''' </summary>
        Friend Function SaveBaselineFromCurrent(scenario As DRAVOLIORenderVerificationScenario,
                                                currentSnapshot As DRAVOLIORenderSnapshotResult) As DRAVOLIORenderSnapshotResult
            If scenario Is Nothing Then Throw New ArgumentNullException(NameOf(scenario))
            If currentSnapshot Is Nothing Then Throw New ArgumentNullException(NameOf(currentSnapshot))

            ' The copy needs a real file, so a snapshot with an empty or stale path is rejected
            ' before anything is touched.
            If String.IsNullOrWhiteSpace(currentSnapshot.Path) OrElse
               Not File.Exists(currentSnapshot.Path) Then
                Throw New InvalidOperationException(
                    "The current render verification snapshot file is required before seeding a baseline.")
            End If

            Dim baselinePath As String = Me.GetBaselinePath(scenario)
            Dim baselineFolder As String = Path.GetDirectoryName(baselinePath)

            ' Path.GetDirectoryName can return an empty value or Nothing for a root-level path;
            ' the folder is created only when there is one.
            If Not String.IsNullOrWhiteSpace(baselineFolder) Then
                Directory.CreateDirectory(baselineFolder)
            End If

            File.Copy(currentSnapshot.Path, baselinePath, True)

            Return DRAVOLIORenderSnapshotResult.FromPersistedFile(scenario,
                                                             baselinePath,
                                                             currentSnapshot.Width,
                                                             currentSnapshot.Height,
                                                             currentSnapshot.Hash)
        End Function

        Friend Function SaveCurrent(scenario As DRAVOLIORenderVerificationScenario,
                                    bitmap As SKBitmap) As DRAVOLIORenderSnapshotResult
            Return DRAVOLIORenderBaselineStore.SaveBitmap(Me.GetCurrentPath(scenario),
                                                     scenario,
                                                     bitmap)
        End Function

        Friend Function ComputeBaselineFileHash(scenario As DRAVOLIORenderVerificationScenario) As String
            Return DRAVOLIORenderBaselineStore.ComputeFileHash(Me.GetBaselinePath(scenario))
        End Function

        ''' <summary>
        ''' Shared writer behind SaveBaseline and SaveCurrent: validates, creates the folder,
        ''' encodes once, writes, then hashes the same encoded data.
        ''' </summary>
        Private Shared Function SaveBitmap(filePath As String,
                                           scenario As DRAVOLIORenderVerificationScenario,
                                           bitmap As SKBitmap) As DRAVOLIORenderSnapshotResult
            If bitmap Is Nothing Then Throw New ArgumentNullException(NameOf(bitmap))

            If String.IsNullOrWhiteSpace(filePath) Then
                Throw New ArgumentException(
                    "A render verification bitmap path is required.",
                    NameOf(filePath))
            End If

            Dim fileFolder As String = Path.GetDirectoryName(filePath)

            If Not String.IsNullOrWhiteSpace(fileFolder) Then
                Directory.CreateDirectory(fileFolder)
            End If

            ' PNG is lossless, so the pixels the comparer later decodes are exactly the rendered
            ' ones.
            Using encodedData As SKData = bitmap.Encode(SKEncodedImageFormat.Png, 100)
                ' Encode returns Nothing when Skia cannot encode the bitmap; that is turned into
                ' an exception so no empty file or empty hash is recorded.
                If encodedData Is Nothing Then
                    Throw New InvalidOperationException(
                        "Unable to encode render verification bitmap as PNG.")
                End If

                ' FileMode.Create truncates an existing file, so a shorter PNG never keeps
                ' trailing bytes from an older one; FileShare.None keeps others out during the
                ' write.
                Using stream As FileStream = File.Open(filePath,
                                                       FileMode.Create,
                                                       FileAccess.Write,
                                                       FileShare.None)
                    encodedData.SaveTo(stream)
                End Using

                ' The hash is taken from encodedData while it is still open, not from a re-read of
                ' the file.
                Return DRAVOLIORenderSnapshotResult.FromEncodedData(
                    scenario,
                    filePath,
                    bitmap.Width,
                    bitmap.Height,
                    DRAVOLIORenderBaselineStore.ComputeStableHash(encodedData))
            End Using
        End Function

        ''' <summary>
        ''' Example: Id " menu/open " is trimmed to "menu/open", the invalid '/' becomes '_', giving
        ''' "menu_open.png".
        ''' </summary>
        Private Shared Function BuildFileName(scenario As DRAVOLIORenderVerificationScenario) As String
            If scenario Is Nothing Then Throw New ArgumentNullException(NameOf(scenario))

            Return DRAVOLIORenderBaselineStore.Sanitize(scenario.Id) & ".png"
        End Function

        ''' <summary>
        ''' Each character from Path.GetInvalidFileNameChars is replaced by '_', so Ids that differ
        ''' only in such characters map to the same file name.
        ''' </summary>
        Private Shared Function Sanitize(value As String) As String
            Dim fileName As String = If(value, String.Empty).Trim()
            Dim invalidCharacters() As Char = Path.GetInvalidFileNameChars()

            For Each invalidCharacter As Char In invalidCharacters
                fileName = fileName.Replace(invalidCharacter, "_"c)
            Next

            ' A Nothing, empty or all-whitespace Id becomes "unnamed", so all such scenarios share
            ' "unnamed.png".
            If fileName.Length = 0 Then
                fileName = "unnamed"
            End If

            Return fileName
        End Function

        ''' <summary>
        ''' Hashes the bitmap's PNG encoding with the same format and quality as SaveBitmap; a
        ''' Nothing bitmap or failed encode yields an empty string instead of an exception.
        ''' </summary>
        Friend Shared Function ComputeStableHash(bitmap As SKBitmap) As String
            If bitmap Is Nothing Then Return String.Empty

            Using encodedData As SKData = bitmap.Encode(SKEncodedImageFormat.Png, 100)
                If encodedData Is Nothing Then
                    Return String.Empty
                End If

                Return DRAVOLIORenderBaselineStore.ComputeStableHash(encodedData)
            End Using
        End Function

        Friend Shared Function ComputeStableHash(data As SKData) As String
            If data Is Nothing Then Return String.Empty

            Using stream As Stream = data.AsStream()
                Using sha As SHA256 = SHA256.Create()
                    ' SHA-256 gives 32 bytes; BitConverter writes them as "AB-CD-…", and removing
                    ' dashes and lower-casing leaves 64 lowercase hex characters.
                    Return BitConverter.ToString(sha.ComputeHash(stream)).Replace("-", String.Empty).ToLowerInvariant()
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Hashes the raw bytes of the file on disk, returning an empty string for a missing file;
        ''' for a file written by SaveBitmap this equals the hash recorded at save time, since those
        ''' were the bytes written.
        ''' </summary>
        Private Shared Function ComputeFileHash(filePath As String) As String
            If String.IsNullOrWhiteSpace(filePath) OrElse
               Not File.Exists(filePath) Then
                Return String.Empty
            End If

            ' FileShare.Read lets other readers open the file while it is being hashed.
            Using stream As FileStream = File.Open(filePath,
                                                   FileMode.Open,
                                                   FileAccess.Read,
                                                   FileShare.Read)
                Using sha As SHA256 = SHA256.Create()
                    Return BitConverter.ToString(sha.ComputeHash(stream)) _
                            .Replace("-", String.Empty) _
                            .ToLowerInvariant()
                End Using
            End Using
        End Function
    End Class
End Namespace
