' Decides whether a click completes a double click, where each click carries a key identifying its
' target and a pixel position. Every call compares the click with the previous one and then
' records the current one, so in a quick triple click both the second and third clicks report
' True. A click matches only if its key equals the last key under the comparer, it falls within
' the system double-click time, and it lies inside the system double-click rectangle, taken as at
' least 4 pixels in each direction.
Option Strict On
Option Explicit On
Imports System.Windows.Forms
Imports SkiaSharp

Namespace JalriRex.Input
    Friend NotInheritable Class DRAVOLIODoubleClickTracker(Of TKey)
        Private ReadOnly _comparer As IEqualityComparer(Of TKey)
        Private _lastKey As TKey = Nothing
        Private _hasLastKey As Boolean = False
        Private _lastTick As Integer = 0
        ''' <summary>
        ''' NaN marks that there is no previous point, so the first click after construction or
        ''' Reset never matches.
        ''' </summary>
        Private _lastPointPx As SKPoint = New SKPoint(Single.NaN, Single.NaN)
        Public Sub New()
            Me.New(EqualityComparer(Of TKey).Default)
        End Sub

        Public Sub New(comparer As IEqualityComparer(Of TKey))
            Me._comparer = If(comparer, EqualityComparer(Of TKey).Default)
        End Sub

        Public Sub Reset()
            _lastKey = Nothing
            _hasLastKey = False
            _lastTick = 0
            _lastPointPx = New SKPoint(Single.NaN, Single.NaN)
        End Sub
        Public Function IsDoubleClick(key As TKey, ptPx As SKPoint) As Boolean
            Dim nowTick As Integer = Environment.TickCount
            ' Computed as Long because TickCount can wrap; a negative elapsed time fails the time
            ' check instead of matching.
            Dim elapsed As Long = CLng(nowTick) - CLng(_lastTick)

            Dim sameKey As Boolean = _hasLastKey AndAlso _comparer.Equals(_lastKey, key)
            Dim inTime As Boolean = elapsed >= 0 AndAlso elapsed <= SystemInformation.DoubleClickTime

            Dim samePoint As Boolean = False
            If Not Single.IsNaN(_lastPointPx.X) AndAlso Not Single.IsNaN(_lastPointPx.Y) Then
                Dim dx As Single = Math.Abs(ptPx.X - _lastPointPx.X)
                Dim dy As Single = Math.Abs(ptPx.Y - _lastPointPx.Y)

                ' Example: with a 4x4 system size, a move of dx 3 and dy 4 still matches, while dx
                ' 5 does not.
                Dim thresholdX As Single = Math.Max(4.0F, CSng(SystemInformation.DoubleClickSize.Width))
                Dim thresholdY As Single = Math.Max(4.0F, CSng(SystemInformation.DoubleClickSize.Height))

                samePoint = (dx <= thresholdX AndAlso dy <= thresholdY)
            End If

            _lastKey = key
            _hasLastKey = True
            _lastTick = nowTick
            _lastPointPx = ptPx

            Return sameKey AndAlso inTime AndAlso samePoint
        End Function
    End Class
End Namespace
