' Holds one resolved clock format: the 12- or 24-hour kind, the culture it came from and the AM/PM
' designators. The constructor substitutes the current culture for a null culture and "AM"/"PM"
' for a null, empty or whitespace designator, so readers never need to check these values.
Option Strict On
Option Explicit On

Imports System
Imports System.Globalization

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOTimePickerClockFormat
        Friend Sub New(kind As DRAVOLIOTimePickerClockFormatKind,
                       culture As CultureInfo,
                       amDesignator As String,
                       pmDesignator As String)
            Me.Kind = kind
            Me.Culture = If(culture, CultureInfo.CurrentCulture)
            Me.AMDesignator = NormalizeDesignator(amDesignator, "AM")
            Me.PMDesignator = NormalizeDesignator(pmDesignator, "PM")
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIOTimePickerClockFormatKind
        Friend ReadOnly Property Culture As CultureInfo
        Friend ReadOnly Property AMDesignator As String
        Friend ReadOnly Property PMDesignator As String

        Friend ReadOnly Property UsesTwelveHourClock As Boolean
            Get
                Return Kind = DRAVOLIOTimePickerClockFormatKind.TwelveHour
            End Get
        End Property

        Private Shared Function NormalizeDesignator(value As String, fallback As String) As String
            ' Trimming first makes a whitespace-only designator count as empty and fall back, and
            ' a non-empty designator is stored trimmed.
            Dim Result As String = (If(value, String.Empty)).Trim()
            If Result.Length = 0 Then Result = fallback
            Return Result
        End Function

    End Class

End Namespace
