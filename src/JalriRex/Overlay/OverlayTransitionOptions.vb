' Carries the animation settings for opening and closing an overlay: the style, open and close
' durations in milliseconds, a travel offset in device-independent units and a starting scale.
' DefaultValue and each factory build a new instance on every call, so a caller can change the
' result without affecting other callers. DefaultValue matches FadeScale except for OffsetDip,
' which is 10 rather than 8. The factories differ only in these five values, and the slide styles
' keep StartScale at 1.
Imports System.Windows.Forms

Namespace JalriRex.Overlay
Public NotInheritable Class OverlayTransitionOptions
    ''' <summary>
    ''' A plain New OverlayTransitionOptions() starts as this FadeScale setup with 120 ms open, 140
    ''' ms close, 10 offset and 0.965 scale.
    ''' </summary>
    Public Property Kind As OverlayTransitionKind = OverlayTransitionKind.FadeScale
    Public Property OpenDurationMs As Integer = 120
    Public Property CloseDurationMs As Integer = 140
    Public Property OffsetDip As Single = 10.0F
    Public Property StartScale As Single = 0.965F

    ''' <summary>
    ''' Being a property that builds a new object, each read returns a separate instance rather than
    ''' a shared one.
    ''' </summary>
    Public Shared ReadOnly Property DefaultValue As OverlayTransitionOptions
        Get
            Return New OverlayTransitionOptions()
        End Get
    End Property

    Public Shared Function Fade() As OverlayTransitionOptions
        Return New OverlayTransitionOptions() With {
            .Kind = OverlayTransitionKind.Fade,
            .OpenDurationMs = 90,
            .CloseDurationMs = 100,
            .OffsetDip = 0.0F,
            .StartScale = 1.0F
        }
    End Function

    Public Shared Function FadeScale() As OverlayTransitionOptions
        Return New OverlayTransitionOptions() With {
            .Kind = OverlayTransitionKind.FadeScale,
            .OpenDurationMs = 120,
            .CloseDurationMs = 140,
            .OffsetDip = 8.0F,
            .StartScale = 0.965F
        }
    End Function

    Public Shared Function SlideDown() As OverlayTransitionOptions
        Return New OverlayTransitionOptions() With {
            .Kind = OverlayTransitionKind.SlideDown,
            .OpenDurationMs = 120,
            .CloseDurationMs = 120,
            .OffsetDip = 12.0F,
            .StartScale = 1.0F
        }
    End Function

    Public Shared Function SlideUp() As OverlayTransitionOptions
        Return New OverlayTransitionOptions() With {
            .Kind = OverlayTransitionKind.SlideUp,
            .OpenDurationMs = 120,
            .CloseDurationMs = 120,
            .OffsetDip = 12.0F,
            .StartScale = 1.0F
        }
    End Function

    ''' <summary>
    ''' The horizontal slides use 130 ms and a 16 offset, while the vertical slides use 120 ms and
    ''' 12.
    ''' </summary>
    Public Shared Function SlideLeft() As OverlayTransitionOptions
        Return New OverlayTransitionOptions() With {
            .Kind = OverlayTransitionKind.SlideLeft,
            .OpenDurationMs = 130,
            .CloseDurationMs = 130,
            .OffsetDip = 16.0F,
            .StartScale = 1.0F
        }
    End Function

    Public Shared Function SlideRight() As OverlayTransitionOptions
        Return New OverlayTransitionOptions() With {
            .Kind = OverlayTransitionKind.SlideRight,
            .OpenDurationMs = 130,
            .CloseDurationMs = 130,
            .OffsetDip = 16.0F,
            .StartScale = 1.0F
        }
    End Function

    ''' <summary>
    ''' None keeps one-millisecond durations rather than zero, with no offset and full scale.
    ''' </summary>
    Public Shared Function None() As OverlayTransitionOptions
        Return New OverlayTransitionOptions() With {
            .Kind = OverlayTransitionKind.None,
            .OpenDurationMs = 1,
            .CloseDurationMs = 1,
            .OffsetDip = 0.0F,
            .StartScale = 1.0F
        }
    End Function
End Class


End Namespace
