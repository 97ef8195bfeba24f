' Describes one icon lookup: the item's path and display name, its object kind, and a requested
' size in DIPs together with a DPI value. Every input is cleaned in the constructor, so consumers
' never see null strings or unusable numbers. The extension is worked out once, from the path
' first and the display name second. The pixel size is derived on each read by multiplying the
' size by the DPI value and rounding up.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.ComponentModel
Imports System.IO

Namespace ZenleNor.Icons

    ''' <summary>
    ''' Instances are immutable, and only code in this assembly can create one.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public NotInheritable Class DRAVOLIOIconRequest

        Friend Sub New(
                ByVal path As String,
                ByVal displayName As String,
                ByVal kind As DRAVOLIOIconObjectKind,
                ByVal sizeDip As Single,
                ByVal dpi As Single
            )

            ' Null becomes an empty string, so ResolveExtension and all callers never meet
            ' Nothing.
            Me._Path = If(path, String.Empty)
            Me._DisplayName = If(displayName, String.Empty)
            Me._Kind = kind
            Me._SizeDip = NormalizeSizeDip(sizeDip)
            Me._Dpi = NormalizeDpi(dpi)
            ' Computed from the already-normalized Path and DisplayName.
            Me._Extension = ResolveExtension(Me.Path, Me.DisplayName)
        End Sub

        Public ReadOnly Property Path As String
            Get
                Return Me._Path
            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                Return Me._DisplayName
            End Get
        End Property

        Public ReadOnly Property Kind As DRAVOLIOIconObjectKind
            Get
                Return Me._Kind
            End Get
        End Property

        Public ReadOnly Property Extension As String
            Get
                Return Me._Extension
            End Get
        End Property

        Public ReadOnly Property SizeDip As Single
            Get
                Return Me._SizeDip
            End Get
        End Property

        Public ReadOnly Property Dpi As Single
            Get
                Return Me._Dpi
            End Get
        End Property

        ''' <summary>
        ''' The DPI value is used directly as a multiplier and the product is rounded up. For
        ''' example, 16 × 1.25 gives 20 px and 16 × 1.3 = 20.8 gives 21. The result is never below
        ''' 1.
        ''' </summary>
        Public ReadOnly Property SizePx As Integer
            Get
                Return Math.Max(
                    1,
                    CInt(Math.Ceiling(Me.SizeDip * Me.Dpi)))
            End Get
        End Property

        ''' <summary>
        ''' RequestedSizeDip and RequestedSizePx return the same values as SizeDip and SizePx.
        ''' </summary>
        Public ReadOnly Property RequestedSizeDip As Single
            Get
                Return Me.SizeDip
            End Get
        End Property

        Public ReadOnly Property RequestedSizePx As Integer
            Get
                Return Me.SizePx
            End Get
        End Property

        ''' <summary>
        ''' NaN, infinity, zero and negatives fall back to 16. Other values are clamped to 1–256, so
        ''' 0.5 becomes 1 and 300 becomes 256.
        ''' </summary>
        Private Shared Function NormalizeSizeDip(
                                  ByVal value As Single
                              ) As Single

            If Single.IsNaN(value) OrElse
               Single.IsInfinity(value) OrElse
               value <= 0.0F Then
                Return 16.0F
            End If

            Return Math.Max(1.0F, Math.Min(256.0F, value))
        End Function

        ''' <summary>
        ''' Unusable values fall back to 1, which leaves SizePx equal to the rounded-up DIP size.
        ''' Positive values pass through unclamped.
        ''' </summary>
        Private Shared Function NormalizeDpi(
                                  ByVal value As Single
                              ) As Single

            If Single.IsNaN(value) OrElse
               Single.IsInfinity(value) OrElse
               value <= 0.0F Then
                Return 1.0F
            End If

            Return value
        End Function

        ''' <summary>
        ''' The path wins whenever it yields a non-blank extension. For example, a path with no
        ''' extension and the display name "Report.PDF" gives ".pdf".
        ''' </summary>
        Private Shared Function ResolveExtension(
                                  ByVal path As String,
                                  ByVal displayName As String
                              ) As String

            Dim result As String

            result = ResolveExtensionCore(path)

            If Not String.IsNullOrWhiteSpace(result) Then
                Return result
            End If

            Return ResolveExtensionCore(displayName)
        End Function

        Private Shared Function ResolveExtensionCore(
                                  value As String
                              ) As String

            If String.IsNullOrWhiteSpace(value) Then
                Return String.Empty
            End If

            Try
                ' GetExtension returns the extension including its dot, or an empty string when
                ' there is none.
                Dim extension As String = System.IO.Path.GetExtension(value)

                If extension Is Nothing Then
                    Return String.Empty
                End If

                Return extension.Trim().ToLowerInvariant()

            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(
                    ex,
                    Nothing)

                Return String.Empty

            End Try
        End Function

        Private ReadOnly _Path As String
        Private ReadOnly _DisplayName As String
        Private ReadOnly _Kind As DRAVOLIOIconObjectKind
        Private ReadOnly _Extension As String
        Private ReadOnly _SizeDip As Single
        Private ReadOnly _Dpi As Single

    End Class

End Namespace
