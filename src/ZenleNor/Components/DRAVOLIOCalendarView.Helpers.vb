' Raises the calendar's SelectedDateChanged and DisplayMonthChanged events inside a Try block, so
' an exception thrown by a subscriber's handler is caught and passed to
' DRAVOLIOExceptionSilencer.SwallowInputBoundary with the qualified event name and the raising
' method's name.
Imports System.Windows.Forms
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp

Namespace ZenleNor.Components

    Partial Public NotInheritable Class DRAVOLIOCalendarView

        Private Sub RaiseSelectedDateChangedSafe()

            Try
                ' Callers update the stored state before raising, so a failing handler cannot
                ' leave the change half-applied.
                RaiseEvent SelectedDateChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOCalendarView) & "." & NameOf(SelectedDateChanged), NameOf(RaiseSelectedDateChangedSafe))
            End Try

        End Sub

        Private Sub RaiseDisplayMonthChangedSafe()

            Try
                RaiseEvent DisplayMonthChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOCalendarView) & "." & NameOf(DisplayMonthChanged), NameOf(RaiseDisplayMonthChangedSafe))
            End Try

        End Sub

    End Class

End Namespace
