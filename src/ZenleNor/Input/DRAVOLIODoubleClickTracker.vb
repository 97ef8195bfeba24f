' Decides whether a click completes a double click. A click counts only when it hits the same key
' as the previous click, within the system double-click time and within the system double-click
' rectangle. Every call records the current click. After a successful double click, a further
' quick click at the same place also returns True.
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports SkiaSharp

Namespace ZenleNor.Input

    Friend NotInheritable Class DRAVOLIODoubleClickTracker(Of TKey)

        Private ReadOnly _comparer As IEqualityComparer(Of TKey)
        Private _lastKey As TKey
        Private _hasLastKey As Boolean
        Private _lastTick As Integer
        ''' <summary>
        ''' NaN marks that no click has been recorded yet, so the bounds test fails on the first
        ''' click after construction or Reset.
        ''' </summary>
        Private _lastPointPx As New SKPoint(Single.NaN, Single.NaN)

        Friend Sub New()
            Me.New(EqualityComparer(Of TKey).Default)
        End Sub

        Friend Sub New(comparer As IEqualityComparer(Of TKey))

            _comparer = If(comparer, EqualityComparer(Of TKey).Default)

        End Sub

        Friend Sub Reset()

            _lastKey = Nothing
            _hasLastKey = False
            _lastTick = 0
            _lastPointPx = New SKPoint(Single.NaN, Single.NaN)

        End Sub

        Friend Function IsDoubleClick(key As TKey, ptPx As SKPoint) As Boolean

            Dim nowTick = Environment.TickCount
            ' Widening to Long keeps the subtraction from overflowing. If TickCount wraps to a
            ' lower value, the delta goes negative and the time test fails.
            Dim deltaTime = CLng(nowTick) - CLng(_lastTick)
            Dim sameKey = _hasLastKey AndAlso _comparer.Equals(_lastKey, key)
            Dim withinTime = deltaTime >= 0 AndAlso deltaTime <= SystemInformation.DoubleClickTime

            Dim withinBounds = False
            If Not Single.IsNaN(_lastPointPx.X) AndAlso Not Single.IsNaN(_lastPointPx.Y) Then
                Dim deltaX = Math.Abs(ptPx.X - _lastPointPx.X)
                Dim deltaY = Math.Abs(ptPx.Y - _lastPointPx.Y)
                ' Each axis allows at least 4 px, even if the system reports a smaller size.
                Dim allowedX = CSng(Math.Max(4, SystemInformation.DoubleClickSize.Width))
                Dim allowedY = CSng(Math.Max(4, SystemInformation.DoubleClickSize.Height))
                withinBounds = deltaX <= allowedX AndAlso deltaY <= allowedY
            End If

            ' The click is recorded before returning, whether or not it matched.
            _lastKey = key
            _hasLastKey = True
            _lastTick = nowTick
            _lastPointPx = ptPx

            Return sameKey AndAlso withinTime AndAlso withinBounds

        End Function

    End Class

End Namespace
