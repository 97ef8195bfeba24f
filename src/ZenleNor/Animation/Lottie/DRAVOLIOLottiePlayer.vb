#Region "Header"
' ============================================================
' ZenleNor — MI (Framework)
' ------------------------------------------------------------
' Contract:
'   - Internal runtime implementation detail for DRAVOLIO.
'       * Loads a Lottie animation from an embedded assets resource.
'       * Parses it into an SkiaSharp Skottie.Animation instance.
'       * Advances internal playback time based on delta seconds.
'       * Renders the current frame into a destination rectangle.
'       * Supports manual seek via normalized progress for scrubbing.
'   - Runtime notes:
'       * This is binary-safe because the JSON asset is consumed as an embedded resource.
'       * Rendering is destination-based so the caller controls stretch (Fill/Fit/etc).
'       * This type is intended to be driven by the DRAVOLIO high-frequency render loop.
' ============================================================
#End Region


Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports SkiaSharp
Imports SkiaSharp.Skottie
Imports SkiaSharp.SceneGraph

Namespace ZenleNor.Animation.Lottie

    ''' <summary>
    ''' Internal runtime Lottie player used by DRAVOLIO.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOLottiePlayer
        Implements IDisposable

        Private _anim As SkiaSharp.Skottie.Animation
        Private _position As TimeSpan = TimeSpan.Zero
        Private _playing As Boolean
        Private _loop As Boolean

        ' ---- Properties ----

        Friend ReadOnly Property IsLoaded As Boolean
            Get
                Return _anim IsNot Nothing
            End Get
        End Property

        Friend ReadOnly Property IsPlaying As Boolean
            Get
                Return _playing
            End Get
        End Property

        Friend ReadOnly Property Duration As TimeSpan
            Get
                If _anim Is Nothing Then
                    Return TimeSpan.Zero
                End If

                Return _anim.Duration
            End Get
        End Property

        ' ---- Load ----

        Friend Sub LoadFromEmbeddedResource(resourceName As String)
            LoadFromEmbeddedResource(Assembly.GetExecutingAssembly(), resourceName)
        End Sub

        Friend Sub LoadFromEmbeddedResource(asm As Assembly, resourceName As String)
            If asm Is Nothing Then
                Throw New ArgumentNullException(NameOf(asm))
            End If

            If String.IsNullOrWhiteSpace(resourceName) Then
                Throw New ArgumentException("Resource name cannot be empty.", NameOf(resourceName))
            End If

            ' The old animation is released before the new one loads. If the resource is missing,
            ' the player is left with no animation rather than the previous one.
            DisposeAnimation()

            Using s As Stream = asm.GetManifestResourceStream(resourceName)
                If s Is Nothing Then
                    Throw New FileNotFoundException("Resource not found: " & resourceName)
                End If

                Using sr As New StreamReader(s)
                    Dim json As String = sr.ReadToEnd()
                    _anim = SkiaSharp.Skottie.Animation.Parse(json)
                End Using
            End Using

            ' A load always leaves the player stopped at time zero and not looping. Play must be
            ' called to start.
            _position = TimeSpan.Zero
            _playing = False
            _loop = False

            ' Seeks to the first frame so a Render before Play shows it.
            SeekCurrentFrame()
        End Sub

        ' ---- Playback (control) ----

        Friend Sub Play(Optional looped As Boolean = False)
            If _anim Is Nothing Then Return

            _loop = looped
            _playing = True
        End Sub

        Friend Sub StopPlay()
            _playing = False
        End Sub

        ''' <summary>
        ''' Does not change whether the player is playing.
        ''' </summary>
        Friend Sub Restart()
            ' Pipeline-safe: only moves time pointer, no rendering/dispose.
            _position = TimeSpan.Zero
            SeekCurrentFrame()
        End Sub

        ' ---- Update / Seek ----

        Friend Function Tick(deltaSeconds As Double) As Boolean
            ' Returns False when time did not move. True means the frame may have changed.
            If _anim Is Nothing OrElse Not _playing Then Return False

            ' Defensive clamp.
            If Double.IsNaN(deltaSeconds) OrElse Double.IsInfinity(deltaSeconds) OrElse deltaSeconds < 0 Then
                deltaSeconds = 0
            End If

            _position += TimeSpan.FromSeconds(deltaSeconds)

            Dim d As TimeSpan = _anim.Duration
            ' A zero-length animation stops at once and stays on its single frame.
            If d <= TimeSpan.Zero Then
                _playing = False
                SeekCurrentFrame()
                Return True
            End If

            If _position >= d Then
                If _loop Then
                    ' Wraps by remainder, so one large delta spanning several cycles still lands
                    ' inside. For example, duration 2s with position 5.5s gives 1.5s. Landing exactly on
                    ' the duration gives 0.
                    Dim r As Long = _position.Ticks Mod d.Ticks
                    _position = TimeSpan.FromTicks(r)
                Else
                    _position = d ' hold last frame
                    _playing = False
                End If
            End If

            SeekCurrentFrame()
            Return True
        End Function

        Friend Sub SeekNormalized(progress As Single)
            If _anim Is Nothing Then Return

            If Single.IsNaN(progress) OrElse Single.IsInfinity(progress) Then progress = 0.0F
            If progress < 0.0F Then progress = 0.0F
            If progress > 1.0F Then progress = 1.0F

            Dim d As TimeSpan = _anim.Duration
            If d <= TimeSpan.Zero Then
                _position = TimeSpan.Zero
                SeekCurrentFrame()
                Return
            End If

            ' For example, progress 0.5 on a 4s animation gives 2s. The clamps keep rounding
            ' inside 0 to duration.
            Dim ticks As Long = CLng(d.Ticks * CDbl(progress))
            If ticks < 0 Then ticks = 0
            If ticks > d.Ticks Then ticks = d.Ticks

            _position = TimeSpan.FromTicks(ticks)
            SeekCurrentFrame()
        End Sub

        ' ---- Render ----

        Friend Sub Render(canvas As SKCanvas, dest As SKRect)
            If _anim Is Nothing Then Return
            If canvas Is Nothing Then Return
            ' An empty or inverted destination draws nothing.
            If dest.Width <= 0.0F OrElse dest.Height <= 0.0F Then Return

            ' Seeks to the current time again so a Render always reflects the latest time, even
            ' without a Tick.
            SeekCurrentFrame()

            ' Use explicit flags (avoids ambiguity/API mismatch).
            Dim flags As AnimationRenderFlags = CType(0, AnimationRenderFlags)

            _anim.Render(canvas, dest, flags)
        End Sub

        ' ---- Private ----

        Private Sub SeekCurrentFrame()
            If _anim Is Nothing Then Return
            _anim.SeekFrameTime(_position, Nothing)
        End Sub

        Private Sub DisposeAnimation()
            If _anim Is Nothing Then Return

            Try
                _anim.Dispose()
            Finally
                _anim = Nothing
            End Try
        End Sub

        ' ---- IDisposable ----

        Public Sub Dispose() Implements IDisposable.Dispose
            DisposeAnimation()
        End Sub

    End Class

End Namespace
