Option Strict Off
Option Explicit On
Option Infer Off

Imports System
Imports System.IO
Imports System.Reflection
Imports SkiaSharp

Imports SkiaSharp.Skottie

Namespace JalriRex.Animation.Lottie

    ''' <summary>
    ''' Thin wrapper around Skottie.Animation for timeline control inside a DRAVOLIO control/app.
    ''' - No inline styles/colors (theme your control overlay).
    ''' - No GDI/WinForms types (pure SkiaSharp).
    ''' - Embedded-resource friendly.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOLottiePlayer
        Implements IDisposable

        Private _anim As SkiaSharp.Skottie.Animation
        ''' <summary>
        ''' _t is the timeline position. Each seek and each render pushes it into the animation.
        ''' </summary>
        Private _t As TimeSpan = TimeSpan.Zero
        Private _playing As Boolean
        Private _loop As Boolean

        ''' <summary> True if a Lottie JSON has been parsed and is ready to render. </summary>
        Public ReadOnly Property IsLoaded As Boolean
            Get
                Return _anim IsNot Nothing
            End Get
        End Property

        ''' <summary> Timeline playing state (does not imply drawing; caller still renders). </summary>
        Public ReadOnly Property IsPlaying As Boolean
            Get
                Return _playing
            End Get
        End Property

        ''' <summary> Total duration from the Lottie JSON; zero if not loaded. </summary>
        Public ReadOnly Property Duration As TimeSpan
            Get
                Return If(_anim Is Nothing, TimeSpan.Zero, _anim.Duration)
            End Get
        End Property

#Region "Parsing"

        ''' <summary> Loads from an embedded resource of the executing assembly. </summary>
        Public Sub LoadFromEmbeddedResource(resourceName As String)
            LoadFromEmbeddedResource(Assembly.GetExecutingAssembly(), resourceName)
        End Sub

        ''' <summary> Loads from embedded resource in a specific assembly. </summary>
        Public Sub LoadFromEmbeddedResource(asm As Assembly, resourceName As String)
            If asm Is Nothing Then Throw New ArgumentNullException(NameOf(asm))
            If String.IsNullOrWhiteSpace(resourceName) Then _
                Throw New ArgumentException("Resource name cannot be empty.", NameOf(resourceName))

            ' The old animation is disposed before the resource is opened. If the resource is
            ' missing or parsing throws, the player ends up unloaded rather than keeping the
            ' previous animation.
            DisposeAnimation() ' drop any previous animation

            Using s As Stream = asm.GetManifestResourceStream(resourceName)
                If s Is Nothing Then Throw New FileNotFoundException("Resource not found: " & resourceName)
                Using sr As StreamReader = New StreamReader(s)
                    Dim json As String = sr.ReadToEnd()
                    _anim = SkiaSharp.Skottie.Animation.Parse(json)
                End Using
            End Using

            ' A fresh load always starts stopped at zero and not looping, so Play must be called
            ' again after reloading.
            _t = TimeSpan.Zero
            _playing = False
            _loop = False

            ' Seeks frame zero so a Render before any Tick shows the first frame.
            SeekCurrentFrame()
        End Sub

#End Region

#Region "Timeline"

        ''' <summary> Start playback; optionally loop when reaching the end. No-op if not loaded. </summary>
        Public Sub Play(Optional looped As Boolean = False)
            If _anim Is Nothing Then Return
            ' The loop flag is replaced on every call, so Play() after Play(True) stops looping.
            _loop = looped
            _playing = True
        End Sub

        ''' <summary> Stop playback (timeline remains at current position and can be reseeked). </summary>
        Public Sub StopPlay()
            _playing = False
        End Sub

        ''' <summary> Rewind to start and seek to frame 0. </summary>
        Public Sub Restart()
            ' Playing state is left as it is. A running timeline continues from zero, and a
            ' stopped one stays stopped on the first frame.
            _t = TimeSpan.Zero
            SeekCurrentFrame()
        End Sub

        ''' <summary> Advance timeline by “deltaSeconds”. Handles loop/clamp. Does not render. </summary>
        Public Function Tick(deltaSeconds As Double) As Boolean
            ' False means nothing advanced. True means the frame was re-seeked and the caller has
            ' something new to draw.
            If _anim Is Nothing OrElse Not _playing Then Return False

            ' NaN, infinite or negative deltas count as zero, so the timeline never runs backward.
            If Double.IsNaN(deltaSeconds) OrElse Double.IsInfinity(deltaSeconds) OrElse deltaSeconds < 0 Then deltaSeconds = 0.0
            _t += TimeSpan.FromSeconds(deltaSeconds)

            Dim dur As TimeSpan = _anim.Duration
            ' A zero-length animation stops at once but still returns True so the caller draws it
            ' once.
            If dur <= TimeSpan.Zero Then
                _playing = False
                SeekCurrentFrame()
                Return True
            End If

            If _t >= dur Then
                If _loop Then
                    ' Wrapping keeps the overshoot: with a 2 s duration, 2.5 s becomes 0.5 s and
                    ' 5.5 s becomes 1.5 s. Exactly 2 s wraps to zero.
                    Dim ticks As Long = _t.Ticks Mod dur.Ticks
                    _t = TimeSpan.FromTicks(ticks)
                Else
                    ' Without looping the position clamps to the end and playback stops on the
                    ' last frame.
                    _t = dur
                    _playing = False
                End If
            End If

            SeekCurrentFrame()
            Return True
        End Function

        ''' <summary> Seek by normalized progress [0..1]. 0 = start, 1 = end. Clamped. </summary>
        Public Sub SeekNormalized(progress As Single)
            If _anim Is Nothing Then Return
            ' NaN and infinity seek to the start, not the end. Playing state is not changed.
            If Single.IsNaN(progress) OrElse Single.IsInfinity(progress) Then progress = 0.0F
            If progress < 0.0F Then progress = 0.0F
            If progress > 1.0F Then progress = 1.0F

            Dim dur As TimeSpan = _anim.Duration
            If dur <= TimeSpan.Zero Then
                _t = TimeSpan.Zero
                SeekCurrentFrame()
                Return
            End If

            ' Example: a 3 s duration is 30,000,000 ticks, and progress 0.5 gives 15,000,000
            ' ticks, which is 1.5 s. The clamps below guard against rounding in the double
            ' conversion.
            Dim ticks As Long = CLng(dur.Ticks * CDbl(progress))
            If ticks < 0 Then ticks = 0
            If ticks > dur.Ticks Then ticks = dur.Ticks
            _t = TimeSpan.FromTicks(ticks)
            SeekCurrentFrame()
        End Sub

#End Region

#Region "Render"

        ''' <summary>
        ''' Renders the current frame into “dest” (destination rect). Uses the current timeline position.
        ''' No inline colors/styles; theming is the caller’s overlay responsibility.
        ''' </summary>
        Public Sub Render(canvas As SKCanvas, dest As SKRect)
            If _anim Is Nothing OrElse canvas Is Nothing Then Return
            ' An empty or inverted destination draws nothing.
            If dest.Width <= 0F OrElse dest.Height <= 0F Then Return
            ' Re-seeks from _t before drawing so the drawn frame always matches the timeline
            ' position.
            SeekCurrentFrame()
            ' No render flags are requested.
            Dim flags As AnimationRenderFlags = CType(0, AnimationRenderFlags)

            _anim.Render(canvas, dest, flags)
        End Sub

#End Region

#Region "Helpers"

        Private Sub SeekCurrentFrame()
            If _anim Is Nothing Then Return
            _anim.SeekFrameTime(_t, Nothing)
        End Sub

        Private Sub DisposeAnimation()
            If _anim IsNot Nothing Then
                ' The field is cleared even if Dispose throws, so a half-disposed animation is
                ' never kept. The exception still propagates.
                Try
                    _anim.Dispose()
                Finally
                    _anim = Nothing
                End Try
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Repeated calls are no-ops. A disposed player can be loaded again.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            DisposeAnimation()
        End Sub

    End Class

End Namespace
