' Holds one immutable contrast measurement: the theme and color pair it describes, the pair as hex
' strings, the measured and required ratios, and the pass flag the caller supplies. Strings are
' trimmed, and Nothing becomes empty. Both ratios are clamped at zero and rounded to three
' decimals, so the stored numbers can differ slightly from those that decided Passes.
Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.ThemeStudio

    Friend NotInheritable Class JalriRexStudioContrastCheck

        Private _ThemeId As String
        Private _Name As String
        Private _ForegroundHex As String
        Private _BackgroundHex As String
        Private _Ratio As Double
        Private _MinimumRatio As Double
        Private _Passes As Boolean

        Friend Sub New(themeId As String,
                       name As String,
                       foregroundHex As String,
                       backgroundHex As String,
                       ratio As Double,
                       minimumRatio As Double,
                       passes As Boolean)
            Me._ThemeId = Normalize(themeId)
            Me._Name = Normalize(name)
            Me._ForegroundHex = Normalize(foregroundHex)
            Me._BackgroundHex = Normalize(backgroundHex)
            ' Math.Round here uses round-half-to-even. A ratio of 4.49962 is stored as 4.5, while
            ' a Passes computed from it against 4.5 stays False.
            Me._Ratio = System.Math.Round(System.Math.Max(0.0R, ratio), 3)
            Me._MinimumRatio = System.Math.Round(System.Math.Max(0.0R, minimumRatio), 3)
            Me._Passes = passes
        End Sub

        Friend ReadOnly Property ThemeId As String
            Get
                Return Me._ThemeId
            End Get
        End Property

        Friend ReadOnly Property Name As String
            Get
                Return Me._Name
            End Get
        End Property

        Friend ReadOnly Property ForegroundHex As String
            Get
                Return Me._ForegroundHex
            End Get
        End Property

        Friend ReadOnly Property BackgroundHex As String
            Get
                Return Me._BackgroundHex
            End Get
        End Property

        Friend ReadOnly Property Ratio As Double
            Get
                Return Me._Ratio
            End Get
        End Property

        Friend ReadOnly Property MinimumRatio As Double
            Get
                Return Me._MinimumRatio
            End Get
        End Property

        Friend ReadOnly Property Passes As Boolean
            Get
                Return Me._Passes
            End Get
        End Property

        ''' <summary>
        ''' Whitespace-only input becomes empty, which fails the snapshot's Length &gt; 0 tests
        ''' instead of passing them.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return (If(value, String.Empty)).Trim()
        End Function

    End Class

End Namespace
