' Builds and caches the SkiaSharp paints used to draw text, one per pair of text style and color,
' sized by a DPI scale fixed at construction. GetPaint is the central path. Under one lock it
' resolves the regular, semibold and bold Segoe typefaces on first use, then looks up the cache by
' style value and packed ARGB color, and otherwise creates and stores a new paint. CreatePaint
' clones a cached paint for callers that need to change it. BaselineY derives a vertically
' centered baseline from a paint's font metrics. Dispose releases the cached paints and
' non-default typefaces, after which Scale, GetPaint, CreatePaint and BaselineY throw
' ObjectDisposedException.
#Region "Imports region"
Imports System.ComponentModel
Imports SkiaSharp
Imports ZenleNor.Diagnostics
#End Region

Namespace ZenleNor.Values
    ''' <summary>
    ''' Canonical text rendering engine.
    ''' <para>
    ''' Disposable owner for canonical SKPaint objects.
    ''' </para>
    ''' <para>
    ''' Ensures consistent typography across the entire UI.
    ''' Handles font weights, semantic text styles, and paint caching to optimize performance.
    ''' </para>
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public NotInheritable Class DRAVOLIOTypography
        Implements IDisposable
        ''' <summary>
        ''' Canonical text style identifiers used for rendering.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Public Enum DRAVOLIOTextStyle
            ''' <summary>
            ''' Title is 0 and each following member is one more. GetPaint matches on the value, so
            ''' an alias below gets its target's typeface and size and shares its cache entry.
            ''' </summary>
            Title
            Body
            Small
            Micro
            Button
            TopBarTitle
            FieldText
            FieldPlaceholder
            SelectionText
            ' Aliases for the names some callers use; each shares the value, and so the paint, of
            ' the style it names.
            Caption = Small
            Caption1 = Small
            Caption2 = Micro
            CaptionStrong = Button
            Label = Body
            UIRegular = Body
            BodyStrong = Button
            Subtitle = Title
            CardTitle = Title
            SectionTitle = Title
            Section = Title
        End Enum

#Region "Layout constants"
        ''' <summary>
        ''' Not read inside this class. As a Const its value is compiled into each place that uses
        ''' it.
        ''' </summary>
        Public Const WrapLineHeightMul As Single = 1.25F
#End Region

#Region "State"
        ''' <summary>
        ''' Guards _paints, _typefaces and the three typeface fields. Methods ending in _NoLock
        ''' expect the caller to already hold it.
        ''' </summary>
        Private ReadOnly _gate As New Object()
        ''' <summary>
        ''' Normalized once in the constructor to a finite value of at least 1 and never changed
        ''' afterwards.
        ''' </summary>
        Private ReadOnly _scale As Single
        ''' <summary>
        ''' Holds every paint GetPaint has handed out. The paints are disposed here in Dispose,
        ''' which is why callers must not dispose them.
        ''' </summary>
        Private ReadOnly _paints As New Dictionary(Of PaintKey, SKPaint)()
        ''' <summary>
        ''' Resolved typefaces keyed by numeric font weight; only 400, 600 and 700 are requested.
        ''' </summary>
        Private ReadOnly _typefaces As New Dictionary(Of Integer, SKTypeface)()
        Private _tfReg As SKTypeface = Nothing
        Private _tfSemi As SKTypeface = Nothing
        Private _tfBold As SKTypeface = Nothing
        ''' <summary>
        ''' Reset by Dispose; while True, typeface resolution is skipped.
        ''' </summary>
        Private _tfInitDone As Boolean = False
        ''' <summary>
        ''' Read without the lock by ThrowIfDisposed, so GetPaint checks it a second time after
        ''' taking the lock.
        ''' </summary>
        Private _disposed As Boolean
#End Region

#Region "Structures"
        ''' <summary>
        ''' Cache key for _paints. Aliased styles with the same color produce equal keys and so
        ''' share one paint.
        ''' </summary>
        Private Structure PaintKey
            Implements IEquatable(Of PaintKey)

            Public ReadOnly Style As DRAVOLIOTextStyle
            Public ReadOnly Color As UInteger

            Friend Sub New(s As DRAVOLIOTextStyle, c As SKColor)
                Style = s
                ' Stores the color as one packed ARGB number so equality and hashing compare a
                ' single integer.
                Color = DRAVOLIOTypography.ColorToKey(c)
            End Sub

            Public Overloads Function Equals(other As PaintKey) As Boolean Implements IEquatable(Of PaintKey).Equals
                Return Style = other.Style AndAlso Color = other.Color
            End Function

            Public Overrides Function Equals(obj As Object) As Boolean
                Return TypeOf obj Is PaintKey AndAlso Equals(DirectCast(obj, PaintKey))
            End Function

            Public Overrides Function GetHashCode() As Integer
                ' The top bit of the color is masked off so CInt cannot overflow. For example,
                ' opaque white &HFFFFFFFF becomes &H7FFFFFFF before the Xor with Style × 397.
                ' Colors differing only in that bit hash alike, but Equals still tells them apart.
                Return CInt(Style) * 397 Xor CInt(Color And &H7FFFFFFFUI)
            End Function
        End Structure
#End Region

#Region "Constructor"
        ''' <summary>
        ''' Initializes a new instance of <see cref="DRAVOLIOTypography"/>.
        ''' </summary>
        ''' <param name="scale">The DPI scale factor for text sizing.</param>
        Public Sub New(scale As Single)
            ' NaN, infinite and sub-1 scales all become 1, so text is never smaller than its base
            ' size. For example, 0.75 gives 1 and 1.5 stays 1.5.
            _scale = DRAVOLIOTypography.NormalizeScale(scale)
        End Sub
#End Region

#Region "Scale"
        ''' <summary>
        ''' Gets the scale factor applied to text sizing.
        ''' </summary>
        Public ReadOnly Property Scale As Single
            Get
                ThrowIfDisposed()
                Return _scale
            End Get
        End Property
#End Region

#Region "Paints"
        ''' <summary>
        ''' Gets a cached canonical <see cref="SKPaint"/> for the specified style and color.
        ''' </summary>
        ''' <param name="style">The text style.</param>
        ''' <param name="color">The text color to apply.</param>
        ''' <returns>A cached SKPaint object. Caller must not dispose the object.</returns>
        Public Function GetPaint(style As DRAVOLIOTextStyle, color As SKColor) As SKPaint
            ThrowIfDisposed()

            SyncLock _gate
                ' Dispose sets _disposed before taking the lock, so this second check stops a
                ' paint being added to a cache that Dispose is clearing.
                ThrowIfDisposed()
                ' Typefaces are looked up on the first paint request rather than in the
                ' constructor.
                EnsureTypefaces_NoLock()

                Dim key As PaintKey = New PaintKey(style, color)
                Dim existing As SKPaint = Nothing
                ' Equal style and color always return the same instance, so a caller that changes
                ' it changes it for everyone else too.
                If _paints.TryGetValue(key, existing) Then
                    Return existing
                End If

                Dim tf As SKTypeface
                Dim size As Single

                ' Each size is a base value times _scale; for example, Body at scale 1.5 is 13 ×
                ' 1.5 = 19.5. A value matching no named case falls to Else and gets the regular
                ' typeface at 12 × scale.
                Select Case style
                    Case DRAVOLIOTextStyle.Title
                        tf = _tfSemi
                        size = 16.3F * _scale
                    Case DRAVOLIOTextStyle.TopBarTitle
                        tf = _tfBold
                        size = 16.2F * _scale
                    Case DRAVOLIOTextStyle.Body
                        tf = _tfReg
                        size = 13.0F * _scale
                    Case DRAVOLIOTextStyle.Small
                        tf = _tfReg
                        size = 11.2F * _scale
                    Case DRAVOLIOTextStyle.Micro
                        tf = _tfReg
                        size = 10.6F * _scale
                    Case DRAVOLIOTextStyle.Button
                        tf = _tfSemi
                        size = 12.2F * _scale
                    Case DRAVOLIOTextStyle.FieldText
                        tf = _tfReg
                        size = 14.3F * _scale
                    Case DRAVOLIOTextStyle.FieldPlaceholder
                        tf = _tfReg
                        size = 14.3F * _scale
                    Case DRAVOLIOTextStyle.SelectionText
                        tf = _tfReg
                        size = 13.0F * _scale
                    Case Else
                        tf = _tfReg
                        size = 12.0F * _scale
                End Select

                ' Fallback for a Nothing typeface field.
                If tf Is Nothing Then tf = SKTypeface.[Default]

                ' Built once per key. CreatePaint clones this paint, so the clones start from
                ' these settings.
                existing = New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .SubpixelText = True,
                    .LcdRenderText = True,
                    .Typeface = tf,
                    .TextSize = size,
                    .Color = color,
                    .FakeBoldText = False
                }

                _paints(key) = existing
                Return existing
            End SyncLock
        End Function

        ''' <summary>
        ''' Creates an isolated canonical <see cref="SKPaint"/> for caller-owned mutation.
        ''' </summary>
        ''' <param name="style">The text style.</param>
        ''' <param name="color">The text color to apply to the cloned paint.</param>
        ''' <returns>A caller-owned SKPaint object.</returns>
        ''' <remarks>
        ''' The clone is not registered in the paint cache.
        ''' Caller is responsible for disposing the cloned paint.
        ''' </remarks>
        Public Function CreatePaint(style As DRAVOLIOTextStyle, color As SKColor) As SKPaint
            ThrowIfDisposed()

            ' Going through GetPaint means a first request also caches the shared paint. Only the
            ' clone belongs to the caller.
            Dim canonicalPaint As SKPaint = GetPaint(style, color)
            If canonicalPaint Is Nothing Then
                Return Nothing
            End If

            Return canonicalPaint.Clone()
        End Function
#End Region

#Region "Baseline"
        ''' <summary>
        ''' Calculates the optimal baseline Y-coordinate to visually center text within a rectangle.
        ''' </summary>
        ''' <param name="r">The bounding rectangle.</param>
        ''' <param name="p">The SKPaint used for drawing the text.</param>
        ''' <returns>The absolute baseline Y-coordinate.</returns>
        Public Function BaselineY(r As SKRect, p As SKPaint) As Single
            ThrowIfDisposed()

            ' Without a paint there are no font metrics, so the rectangle's center is returned
            ' unchanged.
            If p Is Nothing Then
                Return r.MidY
            End If

            Dim typeface As SKTypeface = If(p.Typeface, SKTypeface.[Default])

            Using f As SKFont = New SKFont(typeface, p.TextSize)
                Dim m As SKFontMetrics = f.Metrics
                ' Skia's ascent is negative and its descent positive, so subtracting their mean
                ' from MidY centers the glyph box. Doubling, rounding away from zero and halving
                ' snaps the baseline to the nearest half pixel. For example, MidY 20.3 with Ascent
                ' -12 and Descent 3 gives 20.3 + 4.5 = 24.8, doubled to 49.6, rounded to 50 and
                ' halved to 25.
                Return CSng(Math.Round(CDbl((r.MidY - (m.Ascent + m.Descent) / 2.0F) * 2.0F), MidpointRounding.AwayFromZero) / 2.0)
            End Using
        End Function
#End Region

#Region "Internals"
        Private Sub EnsureTypefaces_NoLock()
            If _tfInitDone Then
                Return
            End If

            ' The flag is set before any lookup, so an exception during resolution is not retried
            ' until Dispose resets it.
            _tfInitDone = True

            _tfReg = GetSegoeCached_NoLock(400)
            _tfSemi = GetSegoeCached_NoLock(600)
            _tfBold = GetSegoeCached_NoLock(700)

            ' Missing semibold falls back to regular, and missing bold to semibold, so all three
            ' fields end non-null.
            If _tfReg Is Nothing Then _tfReg = SKTypeface.[Default]
            If _tfSemi Is Nothing Then _tfSemi = _tfReg
            If _tfBold Is Nothing Then _tfBold = _tfSemi
        End Sub

        Private Function GetSegoeCached_NoLock(weight As Integer) As SKTypeface
            Dim tf As SKTypeface = Nothing
            If _typefaces.TryGetValue(weight, tf) Then
                Return tf
            End If

            ' Width 5 is SKFontStyleWidth.Normal, with an upright slant. Only the weight varies
            ' between calls.
            Dim style As SKFontStyle = New SKFontStyle(weight, 5, SKFontStyleSlant.Upright)
            ' Tries Segoe UI Variable, then Segoe UI, then the default typeface. Whatever is found
            ' is cached under the weight, including the default.
            tf = SKTypeface.FromFamilyName("Segoe UI Variable", style)
            If tf Is Nothing Then
                tf = SKTypeface.FromFamilyName("Segoe UI", style)
            End If
            If tf Is Nothing Then
                tf = SKTypeface.[Default]
            End If

            _typefaces(weight) = tf
            Return tf
        End Function

        Private Shared Function NormalizeScale(scale As Single) As Single
            Dim value As Single = scale
            ' Invalid values reset to 1 and finite values below 1 are raised to 1. The result is
            ' always finite and at least 1.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                value = 1.0F
            End If
            If value < 1.0F Then
                value = 1.0F
            End If
            Return value
        End Function

        Private Shared Function ColorToKey(c As SKColor) As UInteger
            ' Packs the channels as ARGB. For example, alpha 255, red 16, green 32 and blue 48
            ' give &HFF102030.
            Return CUInt(c.Alpha) << 24 Or CUInt(c.Red) << 16 Or CUInt(c.Green) << 8 Or CUInt(c.Blue)
        End Function

        Private Sub ThrowIfDisposed()
            If _disposed Then
                Throw New ObjectDisposedException(NameOf(DRAVOLIOTypography))
            End If
        End Sub
#End Region

#Region "Dispose"
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Later calls return at once. _disposed is set before the lock so that new calls start
            ' failing straight away.
            If _disposed Then
                Return
            End If
            _disposed = True

            SyncLock _gate
                For Each kv As KeyValuePair(Of PaintKey, SKPaint) In _paints
                    Try
                        ' Each dispose is wrapped separately, so one failure is handed to the
                        ' silencer and the loop goes on.
                        kv.Value.Dispose()
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex)
                    End Try
                Next
                _paints.Clear()

                For Each kv As KeyValuePair(Of Integer, SKTypeface) In _typefaces
                    Dim typeface As SKTypeface = kv.Value
                    ' SKTypeface.Default is a shared process-wide instance, so it is left
                    ' undisposed even when the lookup chain cached it.
                    If typeface IsNot Nothing AndAlso
                       Not Object.ReferenceEquals(typeface, SKTypeface.[Default]) Then
                        Try
                            typeface.Dispose()
                        Catch ex As Exception
                            DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex)
                        End Try
                    End If
                Next
                _typefaces.Clear()

                ' The fields are cleared, but the instance stays unusable because _disposed
                ' remains True.
                _tfReg = Nothing
                _tfSemi = Nothing
                _tfBold = Nothing
                _tfInitDone = False
            End SyncLock
        End Sub
#End Region
    End Class

End Namespace
