' Wraps one resolved SkiaSharp bitmap as a read-only value that renderers can hold without
' resolving it again, together with its ownership kind, icon id, resolve-time revision and whether
' a provider resolved it. Snapshots are built through Create or CreateBorrowed. Both fold a null
' bitmap into the shared Empty instance and replace a None ownership with BorrowedDirect, so any
' snapshot holding a bitmap carries a real ownership kind. TryGetDrawableBitmap is the read path
' for drawing: it returns the bitmap only when its size is positive, and passes any exception from
' reading it to the render fallback handler.
Imports ZenleNor.Diagnostics
Imports SkiaSharp

Namespace ZenleNor.Components

    ''' <summary>
    ''' Immutable render source for tile icons.
    ''' Holds one resolved bitmap together with its ownership kind, icon id and
    ''' the revision observed at resolve time.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTileBitmapRenderSnapshot

        ''' <summary>
        ''' Shared sentinel returned for every null bitmap. Its ownership stays None, its revision
        ''' is 0 and HasBitmap is False.
        ''' </summary>
        Friend Shared ReadOnly Empty As New DRAVOLIOTileBitmapRenderSnapshot(
                bitmap:=Nothing,
                ownershipKind:=DRAVOLIOTileBitmapOwnershipKind.None,
                iconId:=Guid.Empty,
                revision:=0,
                providerResolved:=False)

        Private ReadOnly _bitmap As SKBitmap
        Private ReadOnly _ownershipKind As DRAVOLIOTileBitmapOwnershipKind
        Private ReadOnly _iconId As Guid
        Private ReadOnly _revision As Integer
        Private ReadOnly _providerResolved As Boolean

        Private Sub New(
                bitmap As SKBitmap,
                ownershipKind As DRAVOLIOTileBitmapOwnershipKind,
                iconId As Guid,
                revision As Integer,
                providerResolved As Boolean)

            _bitmap = bitmap
            _ownershipKind = ownershipKind
            _iconId = iconId
            ' Negative revisions are stored as 0, so a revision of -3 becomes 0 and Revision never
            ' reports below zero.
            _revision = Math.Max(0, revision)
            _providerResolved = providerResolved
        End Sub

        Friend Shared Function Create(
                bitmap As SKBitmap,
                ownershipKind As DRAVOLIOTileBitmapOwnershipKind,
                iconId As Guid,
                revision As Integer,
                providerResolved As Boolean) As DRAVOLIOTileBitmapRenderSnapshot

            ' A null bitmap discards every other argument, so the icon id, revision and provider
            ' flag passed in are lost and the shared Empty instance is returned.
            If bitmap Is Nothing Then Return Empty

            Dim normalizedOwnership As DRAVOLIOTileBitmapOwnershipKind = ownershipKind
            ' None is kept for the empty snapshot only, so a real bitmap passed with None is
            ' recorded as BorrowedDirect.
            If normalizedOwnership = DRAVOLIOTileBitmapOwnershipKind.None Then
                normalizedOwnership = DRAVOLIOTileBitmapOwnershipKind.BorrowedDirect
            End If

            Return New DRAVOLIOTileBitmapRenderSnapshot(
                    bitmap,
                    normalizedOwnership,
                    iconId,
                    revision,
                    providerResolved)
        End Function

        Friend Shared Function CreateBorrowed(
                bitmap As SKBitmap,
                ownershipKind As DRAVOLIOTileBitmapOwnershipKind,
                iconId As Guid,
                revision As Integer,
                providerResolved As Boolean) As DRAVOLIOTileBitmapRenderSnapshot

            ' No borrowing rule is added here: the ownershipKind argument is passed through
            ' unchanged, so the result matches Create exactly.
            Return Create(bitmap, ownershipKind, iconId, revision, providerResolved)
        End Function

        Friend ReadOnly Property OwnershipKind As DRAVOLIOTileBitmapOwnershipKind
            Get
                Return _ownershipKind
            End Get
        End Property

        Friend ReadOnly Property IconId As Guid
            Get
                Return _iconId
            End Get
        End Property

        Friend ReadOnly Property Revision As Integer
            Get
                Return _revision
            End Get
        End Property

        Friend ReadOnly Property ProviderResolved As Boolean
            Get
                Return _providerResolved
            End Get
        End Property

        Friend ReadOnly Property HasBitmap As Boolean
            Get
                Return _bitmap IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing instead of throwing, so callers should draw only when the result is not
        ''' Nothing. A bitmap with zero width or zero height counts as not drawable.
        ''' </summary>
        Friend Function TryGetDrawableBitmap() As SKBitmap
            If _bitmap Is Nothing Then Return Nothing

            ' Any exception raised while reading Info goes to the render fallback handler, and the
            ' caller sees Nothing, the same as for an empty bitmap.
            Try
                Dim info As SKImageInfo = _bitmap.Info
                If info.Width <= 0 OrElse info.Height <= 0 Then Return Nothing
                Return _bitmap
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(
                        ex,
                        "DRAVOLIOTileBitmapRenderSnapshot.TryGetDrawableBitmap",
                        "TryGetDrawableBitmap",
                        "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Surfaces\Tiles\DRAVOLIOTileBitmapRenderSnapshot.vb",
                        115)
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
