' Immutable record of one snapshot: scenario, file path, size, hash and creation time. FromBitmap
' computes the hash from the bitmap's PNG encoding, while FromEncodedData and FromPersistedFile
' store a caller-supplied hash and are otherwise identical. A Nothing path or hash is stored as an
' empty string.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Namespace ZenleNor.Verification
    Friend NotInheritable Class DRAVOLIORenderSnapshotResult
        Private _Scenario As DRAVOLIORenderVerificationScenario
        Private _Path As String
        Private _Width As Integer
        Private _Height As Integer
        Private _Hash As String
        ''' <summary>
        ''' Set from Date.UtcNow in the constructor, so it records when this object was built, not
        ''' when the image was rendered or written.
        ''' </summary>
        Private _CapturedAtUtc As Date

        Private Sub New(scenario As DRAVOLIORenderVerificationScenario,
                        path As String,
                        width As Integer,
                        height As Integer,
                        hash As String)
            Me._Scenario = scenario
            Me._Path = If(path, String.Empty)
            Me._Width = width
            Me._Height = height
            Me._Hash = If(hash, String.Empty)
            Me._CapturedAtUtc = Date.UtcNow
        End Sub

        Friend ReadOnly Property Scenario() As DRAVOLIORenderVerificationScenario
            Get
                Return Me._Scenario
            End Get
        End Property

        Friend ReadOnly Property Path() As String
            Get
                Return Me._Path
            End Get
        End Property

        Friend ReadOnly Property Width() As Integer
            Get
                Return Me._Width
            End Get
        End Property

        Friend ReadOnly Property Height() As Integer
            Get
                Return Me._Height
            End Get
        End Property

        Friend ReadOnly Property Hash() As String
            Get
                Return Me._Hash
            End Get
        End Property

        Friend ReadOnly Property CapturedAtUtc() As Date
            Get
                Return Me._CapturedAtUtc
            End Get
        End Property

        ''' <summary>
        ''' Writes nothing and stores the path as given; the hash is empty if the bitmap cannot be
        ''' encoded.
        ''' </summary>
        Friend Shared Function FromBitmap(scenario As DRAVOLIORenderVerificationScenario,
                                          path As String,
                                          bitmap As SKBitmap) As DRAVOLIORenderSnapshotResult
            If bitmap Is Nothing Then Throw New ArgumentNullException(NameOf(bitmap))

            Return New DRAVOLIORenderSnapshotResult(scenario,
                                              path,
                                              bitmap.Width,
                                              bitmap.Height,
                                              DRAVOLIORenderBaselineStore.ComputeStableHash(bitmap))
        End Function

        Friend Shared Function FromEncodedData(scenario As DRAVOLIORenderVerificationScenario,
                                               path As String,
                                               width As Integer,
                                               height As Integer,
                                               hash As String) As DRAVOLIORenderSnapshotResult
            Return New DRAVOLIORenderSnapshotResult(scenario, path, width, height, hash)
        End Function

        ''' <summary>
        ''' Width, height and hash are taken as given and not checked against the file at path.
        ''' </summary>
        Friend Shared Function FromPersistedFile(scenario As DRAVOLIORenderVerificationScenario,
                                                 path As String,
                                                 width As Integer,
                                                 height As Integer,
                                                 hash As String) As DRAVOLIORenderSnapshotResult
            Return New DRAVOLIORenderSnapshotResult(scenario, path, width, height, hash)
        End Function
    End Class
End Namespace
