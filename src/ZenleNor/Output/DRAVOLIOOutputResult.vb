' Carries the outcome of one output operation: status, failure reason, artifact kind, format,
' target, an optional payload as text, bytes or a path, and a list of detail lines. The
' constructor is private, so results come only from four shared factories. Success carries text
' content and SuccessBinary carries byte content. Unsupported and Failed carry no payload and are
' fixed to the Memory target with an empty path. The constructor normalizes strings, drops blank
' detail lines and copies the byte array, and the ContentBytes getter copies again, so the stored
' bytes cannot be altered from outside.
Imports System.Collections.ObjectModel

Namespace ZenleNor.Output

    ''' <summary>
    ''' Output operation result for ZenleNor.
    ''' This result carries the operation state and optional evidence payload, but it is not a rendering component.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOOutputResult
        ''' <summary>
        ''' Trimmed, non-empty detail lines, fixed at construction.
        ''' </summary>
        Private ReadOnly _details As ReadOnlyCollection(Of String)
        ''' <summary>
        ''' Private byte payload that is never Nothing, because the constructor substitutes an empty
        ''' array.
        ''' </summary>
        Private ReadOnly _contentBytes As Byte()

        Private Sub New(status As DRAVOLIOOutputOperationStatus,
                        failureReason As DRAVOLIOOutputFailureReason,
                        artifactKind As DRAVOLIOOutputArtifactKind,
                        format As DRAVOLIOOutputFormat,
                        targetKind As DRAVOLIOOutputTargetKind,
                        artifactPath As String,
                        content As String,
                        contentBytes As Byte(),
                        summary As String,
                        details As IEnumerable(Of String))
            Dim detailItems As List(Of String)

            Me.Status = status
            Me.FailureReason = failureReason
            Me.ArtifactKind = artifactKind
            Me.Format = format
            Me.TargetKind = targetKind
            ' Path and summary are trimmed, but content is only guarded against Nothing, so
            ' leading and trailing whitespace in a text payload is kept.
            Me.ArtifactPath = NormalizeText(artifactPath)
            Me.Content = If(content Is Nothing, String.Empty, content)
            ' Cloning the incoming array means later writes to the caller's array do not change
            ' this result.
            If contentBytes Is Nothing Then
                _contentBytes = Array.Empty(Of Byte)()
            Else
                _contentBytes = DirectCast(contentBytes.Clone(), Byte())
            End If
            Me.Summary = NormalizeText(summary)

            ' Each detail is trimmed, and Nothing or blank items are skipped, so {" a ", "",
            ' Nothing} is stored as {"a"}.
            detailItems = New List(Of String)()
            If details IsNot Nothing Then
                For Each item As String In details
                    Dim normalized As String = NormalizeText(item)
                    If normalized.Length > 0 Then detailItems.Add(normalized)
                Next
            End If

            _details = New ReadOnlyCollection(Of String)(detailItems)
        End Sub

        Public ReadOnly Property Status As DRAVOLIOOutputOperationStatus
        Public ReadOnly Property FailureReason As DRAVOLIOOutputFailureReason
        Public ReadOnly Property ArtifactKind As DRAVOLIOOutputArtifactKind
        Public ReadOnly Property Format As DRAVOLIOOutputFormat
        Public ReadOnly Property TargetKind As DRAVOLIOOutputTargetKind
        Public ReadOnly Property ArtifactPath As String
        Public ReadOnly Property Content As String
        Public ReadOnly Property Summary As String

        Public ReadOnly Property ContentBytes As Byte()
            Get
                ' Each read allocates a fresh copy, so writing into the returned array leaves the
                ' result unchanged.
                Return DirectCast(_contentBytes.Clone(), Byte())
            End Get
        End Property

        Public ReadOnly Property ContentByteCount As Integer
            Get
                ' Reads the stored array's length directly, without making a copy.
                Return _contentBytes.Length
            End Get
        End Property

        Public ReadOnly Property HasArtifactPayload As Boolean
            Get
                ' True when any of text, bytes or path is non-empty. Unsupported and Failed
                ' results always give False because they are built with all three empty. A Success
                ' with empty content and no path also gives False.
                Return Content.Length > 0 OrElse _contentBytes.Length > 0 OrElse ArtifactPath.Length > 0
            End Get
        End Property

        Public ReadOnly Property Details As IReadOnlyList(Of String)
            Get
                Return _details
            End Get
        End Property

        Public ReadOnly Property Succeeded As Boolean
            Get
                ' SucceededWithWarnings counts as success too, so callers testing Succeeded treat
                ' both statuses alike.
                Return Status = DRAVOLIOOutputOperationStatus.Succeeded OrElse Status = DRAVOLIOOutputOperationStatus.SucceededWithWarnings
            End Get
        End Property

        ''' <summary>
        ''' Text payload with FailureReason None; the byte payload is left empty.
        ''' </summary>
        Public Shared Function Success(artifactKind As DRAVOLIOOutputArtifactKind,
                                       format As DRAVOLIOOutputFormat,
                                       targetKind As DRAVOLIOOutputTargetKind,
                                       artifactPath As String,
                                       content As String,
                                       summary As String,
                                       Optional details As IEnumerable(Of String) = Nothing) As DRAVOLIOOutputResult
            Return New DRAVOLIOOutputResult(DRAVOLIOOutputOperationStatus.Succeeded,
                                       DRAVOLIOOutputFailureReason.None,
                                       artifactKind,
                                       format,
                                       targetKind,
                                       artifactPath,
                                       content,
                                       Nothing,
                                       summary,
                                       details)
        End Function

        ''' <summary>
        ''' Byte payload with FailureReason None; Content stays empty and the bytes are copied by
        ''' the constructor.
        ''' </summary>
        Public Shared Function SuccessBinary(artifactKind As DRAVOLIOOutputArtifactKind,
                                              format As DRAVOLIOOutputFormat,
                                              targetKind As DRAVOLIOOutputTargetKind,
                                              artifactPath As String,
                                              contentBytes As Byte(),
                                              summary As String,
                                              Optional details As IEnumerable(Of String) = Nothing) As DRAVOLIOOutputResult
            Return New DRAVOLIOOutputResult(DRAVOLIOOutputOperationStatus.Succeeded,
                                       DRAVOLIOOutputFailureReason.None,
                                       artifactKind,
                                       format,
                                       targetKind,
                                       artifactPath,
                                       String.Empty,
                                       contentBytes,
                                       summary,
                                       details)
        End Function

        ''' <summary>
        ''' Stores the caller's reason as given, with the target fixed to Memory and no path or
        ''' content.
        ''' </summary>
        Public Shared Function Unsupported(artifactKind As DRAVOLIOOutputArtifactKind,
                                           format As DRAVOLIOOutputFormat,
                                           reason As DRAVOLIOOutputFailureReason,
                                           summary As String,
                                           Optional details As IEnumerable(Of String) = Nothing) As DRAVOLIOOutputResult
            Return New DRAVOLIOOutputResult(DRAVOLIOOutputOperationStatus.Unsupported,
                                       reason,
                                       artifactKind,
                                       format,
                                       DRAVOLIOOutputTargetKind.Memory,
                                       String.Empty,
                                       String.Empty,
                                       Nothing,
                                       summary,
                                       details)
        End Function

        ''' <summary>
        ''' Built the same way as Unsupported and differs only in status, so Succeeded is False for
        ''' both and Status is what tells them apart.
        ''' </summary>
        Public Shared Function Failed(artifactKind As DRAVOLIOOutputArtifactKind,
                                      format As DRAVOLIOOutputFormat,
                                      reason As DRAVOLIOOutputFailureReason,
                                      summary As String,
                                      Optional details As IEnumerable(Of String) = Nothing) As DRAVOLIOOutputResult
            Return New DRAVOLIOOutputResult(DRAVOLIOOutputOperationStatus.Failed,
                                       reason,
                                       artifactKind,
                                       format,
                                       DRAVOLIOOutputTargetKind.Memory,
                                       String.Empty,
                                       String.Empty,
                                       Nothing,
                                       summary,
                                       details)
        End Function

        Private Shared Function NormalizeText(value As String) As String
            Return If(value Is Nothing, String.Empty, value.Trim())
        End Function

    End Class

End Namespace
