' Static factory that returns a new, default-constructed MessageBoxMetrics on each call. The
' private constructor blocks instantiation.
Option Strict On
Option Explicit On

Namespace ZenleNor.Components

    Friend NotInheritable Class MessageBoxMetricsDefaults

        Private Sub New()
        End Sub

        Friend Shared Function Create() As MessageBoxMetrics
            Return New MessageBoxMetrics()
        End Function

    End Class

End Namespace
